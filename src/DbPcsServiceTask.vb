' Maps one row of the ServiceTasks table to an object that raises PropertyChanged for binding and
' tracks whether it is new or changed. The schedule is held twice: as packed text in
' ServiceTasksDays, and as the parts ScheduleType, ScheduleTime, ScheduleTimeMinutes and
' ScheduleDays. Setting the text parses it into the parts. Changing a part clears the text, and
' the next read of ServiceTasksDays rebuilds it. Load builds tasks from a join with
' ServiceTasksType, and Save chooses INSERT, UPDATE or nothing.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Data.SqlClient

Public Class DbPcsServiceTask
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private m_lngServiceTasksID As Long
    ''' <summary>
    ''' Only Save sets this, from the identity the INSERT returns; a task built with New() keeps 0
    ''' until then.
    ''' </summary>
    Public Property ServiceTasksID As Long
        Get
            Return m_lngServiceTasksID
        End Get
        Private Set(value As Long)
            SetValue(m_lngServiceTasksID, value)
        End Set
    End Property

    Private m_strServiceTasksDescription As String = String.Empty
    Public Property ServiceTasksDescription As String
        Get
            Return m_strServiceTasksDescription
        End Get
        Set(value As String)
            SetValue(m_strServiceTasksDescription, value)
        End Set
    End Property

    ''' <summary>
    ''' Both dates default to the moment the object is built, so a new task saved without setting
    ''' them stores its creation time in both columns.
    ''' </summary>
    Private m_dServiceTasksSchedule As Date = Date.Now
    Public Property ServiceTasksSchedule As Date
        Get
            Return m_dServiceTasksSchedule
        End Get
        Set(value As Date)
            SetValue(m_dServiceTasksSchedule, value)
        End Set
    End Property

    Private m_dServiceTasksExecuted As Date = Date.Now
    Public Property ServiceTasksExecuted As Date
        Get
            Return m_dServiceTasksExecuted
        End Get
        Set(value As Date)
            SetValue(m_dServiceTasksExecuted, value)
        End Set
    End Property

    Private m_blnServiceTasksActive As Boolean = True
    Public Property ServiceTasksActive As Boolean
        Get
            Return m_blnServiceTasksActive
        End Get
        Set(value As Boolean)
            SetValue(m_blnServiceTasksActive, value)
        End Set
    End Property

    ''' <summary>
    ''' Packed schedule text has three segments separated by bars. The first is a type letter. The
    ''' second is minutes for T, or an hh:mm:ss time for N, D, W and M. An optional third segment
    ''' holds day digits from 1 (Sunday) to 7 (Saturday) and is read only for D. The default parses
    ''' to a daily schedule at midnight.
    ''' </summary>
    Private m_strServiceTasksDays As String = "D|00:00:00"
    Public Property ServiceTasksDays As String
        Get
            ' Empty text means a part changed since the text was last set, so it is rebuilt from
            ' the parts and kept. If the rebuild gives Nothing, it runs again on the next read.
            If (String.IsNullOrEmpty(m_strServiceTasksDays)) Then
                m_strServiceTasksDays = CompileServiceTasksDays()
            End If
            Return m_strServiceTasksDays
        End Get
        Set(value As String)
            ' Only changed text is parsed. Any part that actually changes during parsing clears
            ' the text just stored, so reads return the rebuilt form. For example, on a daily
            ' midnight task, setting D|8:00:00 changes ScheduleTime and reads back as D|08:00:00.
            ' If no part changes, the text stays exactly as given.
            If (SetValue(m_strServiceTasksDays, value)) Then
                ParseServiceTasksDays(value)
            End If
        End Set
    End Property

    Private m_lngServiceTasksTypeID As Long
    Public Property ServiceTasksTypeID As Long
        Get
            Return m_lngServiceTasksTypeID
        End Get
        Set(value As Long)
            SetValue(m_lngServiceTasksTypeID, value)
        End Set
    End Property

    ''' <summary>
    ''' Filled only by the join in Load and never written by Save, so it does not follow a change of
    ''' ServiceTasksTypeID until the tasks are loaded again.
    ''' </summary>
    Private m_strServiceTasksTypeDescription As String
    Public Property ServiceTasksTypeDescription As String
        Get
            Return m_strServiceTasksTypeDescription
        End Get
        Set(value As String)
            SetValue(m_strServiceTasksTypeDescription, value)
        End Set
    End Property

    Private m_intServiceTasksPriority As Integer
    Public Property ServiceTasksPriority As Integer
        Get
            Return m_intServiceTasksPriority
        End Get
        Set(value As Integer)
            SetValue(m_intServiceTasksPriority, value)
        End Set
    End Property

    ''' <summary>
    ''' Nothing is written as NULL by Save, and a NULL column loads back as Nothing.
    ''' </summary>
    Private m_strServiceTasksParameters As String
    Public Property ServiceTasksParameters As String
        Get
            Return m_strServiceTasksParameters
        End Get
        Set(value As String)
            SetValue(m_strServiceTasksParameters, value)
        End Set
    End Property

    ''' <summary>
    ''' Each of the four schedule part setters clears the packed text only when its value actually
    ''' changes. It also raises PropertyChanged for ServiceTasksDays, so bound views re-read the
    ''' rebuilt text.
    ''' </summary>
    Private m_stScheduleType As ScheduleTypeEnum
    Public Property ScheduleType As ScheduleTypeEnum
        Get
            Return m_stScheduleType
        End Get
        Set(value As ScheduleTypeEnum)
            If SetValue(m_stScheduleType, value) Then
                m_strServiceTasksDays = Nothing
                NotifyPropertyChanged("ServiceTasksDays")
            End If
        End Set
    End Property

    Private m_tsScheduleTime As TimeSpan
    Public Property ScheduleTime As TimeSpan
        Get
            Return m_tsScheduleTime
        End Get
        Set(value As TimeSpan)
            If SetValue(m_tsScheduleTime, value) Then
                m_strServiceTasksDays = Nothing
                NotifyPropertyChanged("ServiceTasksDays")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Read only for the Timed type; the other types use ScheduleTime.
    ''' </summary>
    Private m_dblScheduleTimeMinutes As Double
    Public Property ScheduleTimeMinutes As Double
        Get
            Return m_dblScheduleTimeMinutes
        End Get
        Set(value As Double)
            If (SetValue(m_dblScheduleTimeMinutes, value)) Then
                m_strServiceTasksDays = Nothing
                NotifyPropertyChanged("ServiceTasksDays")
            End If
        End Set
    End Property

    Private m_sdowfScheduleDays As ScheduleDayOfWeekFlags
    Public Property ScheduleDays As ScheduleDayOfWeekFlags
        Get
            Return m_sdowfScheduleDays
        End Get
        Set(value As ScheduleDayOfWeekFlags)
            If SetValue(m_sdowfScheduleDays, value) Then
                m_strServiceTasksDays = Nothing
                NotifyPropertyChanged("ServiceTasksDays")
            End If
        End Set
    End Property

    ''' <summary>
    ''' m_blnIsNew makes Save insert rather than update. m_blnIsDirty is set by SetValue and cleared
    ''' after a save or a load.
    ''' </summary>
    Private m_blnIsNew As Boolean
    Private m_blnIsDirty As Boolean

    Public Sub New()
        ' Parsing the default text brings the parts into line with it. It goes through the setters
        ' and may set the dirty flag, which Save ignores for a new task.
        ParseServiceTasksDays(m_strServiceTasksDays)
        m_blnIsNew = True
    End Sub

    ''' <summary>
    ''' Every column except fldServiceTasksParameters is cast directly, so a NULL in any of them
    ''' makes the cast throw.
    ''' </summary>
    Private Sub New(ByVal drReader As SqlDataReader)
        m_lngServiceTasksID = CType(drReader("fldServiceTasksID"), Long)
        m_strServiceTasksDescription = CType(drReader("fldServiceTasksDescription"), String)
        m_dServiceTasksSchedule = CType(drReader("fldServiceTasksSchedule"), Date)
        m_dServiceTasksExecuted = CType(drReader("fldServiceTasksExecuted"), Date)
        m_blnServiceTasksActive = CType(drReader("fldServiceTasksActive"), Boolean)
        m_strServiceTasksDays = CType(drReader("fldServiceTasksDays"), String)
        m_lngServiceTasksTypeID = CType(drReader("fldServiceTasksTypeID"), Long)
        m_intServiceTasksPriority = CType(drReader("fldServiceTasksPriority"), Integer)
        m_strServiceTasksParameters = CType(If(drReader.IsDBNull(drReader.GetOrdinal("fldServiceTasksParameters")), Nothing, drReader("fldServiceTasksParameters")), String)
        m_strServiceTasksTypeDescription = CType(drReader("fldServiceTasksTypeDescription"), String)
        ' Parsing goes through the public setters, so it raises PropertyChanged and may clear the
        ' text just read, leaving it to be rebuilt from the parts. The task stays clean, so an
        ' unchanged Save makes no database call.
        ParseServiceTasksDays(m_strServiceTasksDays)
        m_blnIsDirty = False
    End Sub

    ''' <summary>
    ''' Only when Object.Equals says the value differs does this store it, mark the task dirty,
    ''' raise PropertyChanged with the calling property's name and return True. An equal value
    ''' returns False with no flag or event.
    ''' </summary>
    Private Function SetValue(Of T)(ByRef tStore As T, ByVal tValue As T, <CallerMemberName> Optional ByVal strPropertyName As String = Nothing) As Boolean
        If Not Object.Equals(tStore, tValue) Then
            tStore = tValue
            m_blnIsDirty = True
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Raises the event for another property's name without touching the dirty flag.
    ''' </summary>
    Private Sub NotifyPropertyChanged(<CallerMemberName> Optional ByVal strPropertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))
    End Sub

    ''' <summary>
    ''' Returns one task per joined row. A task whose type ID has no ServiceTasksType row is left
    ''' out, and an empty table gives an empty list. The connection must already be open, as
    ''' ExecuteReader requires.
    ''' </summary>
    Public Shared Function Load(ByVal scConnection As SqlConnection) As List(Of DbPcsServiceTask)
        Dim lstResult As List(Of DbPcsServiceTask) = New List(Of DbPcsServiceTask)

        Dim strSelectTasks As String = "SELECT st.[fldServiceTasksID], st.[fldServiceTasksDescription], st.[fldServiceTasksSchedule], st.[fldServiceTasksExecuted], st.[fldServiceTasksActive], st.[fldServiceTasksDays], st.[fldServiceTasksTypeID], st.[fldServiceTasksPriority], st.[fldServiceTasksNote], st.[fldServiceTasksParameters], stt.[fldServiceTasksTypeDescription]
FROM [ServiceTasks] st
INNER JOIN [ServiceTasksType] stt ON stt.[fldServiceTasksTypeID] = st.[fldServiceTasksTypeID]"

        Using cmdSelect As SqlCommand = New SqlCommand(strSelectTasks, scConnection)
            Using drReader As SqlDataReader = cmdSelect.ExecuteReader()
                Try
                    While (drReader.Read())
                        lstResult.Add(New DbPcsServiceTask(drReader))
                    End While
                Finally
                    drReader.Close()
                End Try
            End Using
        End Using

        Return lstResult
    End Function

    ''' <summary>
    ''' Makes no database call for a task that is neither new nor changed. Both paths write the note
    ''' column as an empty string.
    ''' </summary>
    Public Sub Save(ByVal scConnection As SqlConnection)
        If (m_blnIsNew) Then
            Dim strInsertTasks As String = "INSERT INTO [ServiceTasks] ([fldServiceTasksDescription], [fldServiceTasksSchedule], [fldServiceTasksExecuted], [fldServiceTasksActive], [fldServiceTasksDays], [fldServiceTasksTypeID], [fldServiceTasksPriority], [fldServiceTasksNote], [fldServiceTasksParameters])
OUTPUT inserted.[fldServiceTasksID]
VALUES (@fldServiceTasksDescription, @fldServiceTasksSchedule, @fldServiceTasksExecuted, @fldServiceTasksActive, @fldServiceTasksDays, @fldServiceTasksTypeID, @fldServiceTasksPriority, @fldServiceTasksNote, @fldServiceTasksParameters)"

            Using cmdInsert As SqlCommand = New SqlCommand(strInsertTasks, scConnection)
                cmdInsert.Parameters.Add("@fldServiceTasksDescription", SqlDbType.NVarChar).Value = m_strServiceTasksDescription
                cmdInsert.Parameters.Add("@fldServiceTasksSchedule", SqlDbType.DateTime).Value = m_dServiceTasksSchedule
                cmdInsert.Parameters.Add("@fldServiceTasksExecuted", SqlDbType.DateTime).Value = m_dServiceTasksExecuted
                cmdInsert.Parameters.Add("@fldServiceTasksActive", SqlDbType.Bit).Value = m_blnServiceTasksActive
                ' Read through the property rather than the field, so text cleared by a part
                ' change is rebuilt before it is written.
                cmdInsert.Parameters.Add("@fldServiceTasksDays", SqlDbType.NVarChar).Value = ServiceTasksDays
                cmdInsert.Parameters.Add("@fldServiceTasksTypeID", SqlDbType.BigInt).Value = m_lngServiceTasksTypeID
                cmdInsert.Parameters.Add("@fldServiceTasksPriority", SqlDbType.Int).Value = m_intServiceTasksPriority
                cmdInsert.Parameters.Add("@fldServiceTasksNote", SqlDbType.NVarChar).Value = String.Empty
                cmdInsert.Parameters.Add("@fldServiceTasksParameters", SqlDbType.NVarChar).Value = If(m_strServiceTasksParameters, CType(DBNull.Value, Object))

                ServiceTasksID = CLng(cmdInsert.ExecuteScalar())
            End Using

            ' Reset after the ID is stored, because that setter marks the task dirty; the next
            ' Save then updates rather than inserts.
            m_blnIsNew = False
            m_blnIsDirty = False
        ElseIf (m_blnIsDirty) Then
            Dim strUpdateTasks As String = "UPDATE [ServiceTasks]
SET [fldServiceTasksDescription] = @fldServiceTasksDescription, [fldServiceTasksSchedule] = @fldServiceTasksSchedule, [fldServiceTasksExecuted] = @fldServiceTasksExecuted, [fldServiceTasksActive] = @fldServiceTasksActive, [fldServiceTasksDays] = @fldServiceTasksDays, [fldServiceTasksTypeID] = @fldServiceTasksTypeID, [fldServiceTasksPriority] = @fldServiceTasksPriority, [fldServiceTasksNote] = @fldServiceTasksNote, [fldServiceTasksParameters] = @fldServiceTasksParameters
WHERE [fldServiceTasksID] = @fldServiceTasksID"

            Using cmdUpdate As SqlCommand = New SqlCommand(strUpdateTasks, scConnection)
                cmdUpdate.Parameters.Add("@fldServiceTasksID", SqlDbType.BigInt).Value = m_lngServiceTasksID
                cmdUpdate.Parameters.Add("@fldServiceTasksDescription", SqlDbType.NVarChar).Value = m_strServiceTasksDescription
                cmdUpdate.Parameters.Add("@fldServiceTasksSchedule", SqlDbType.DateTime).Value = m_dServiceTasksSchedule
                cmdUpdate.Parameters.Add("@fldServiceTasksExecuted", SqlDbType.DateTime).Value = m_dServiceTasksExecuted
                cmdUpdate.Parameters.Add("@fldServiceTasksActive", SqlDbType.Bit).Value = m_blnServiceTasksActive
                cmdUpdate.Parameters.Add("@fldServiceTasksDays", SqlDbType.NVarChar).Value = ServiceTasksDays
                cmdUpdate.Parameters.Add("@fldServiceTasksTypeID", SqlDbType.BigInt).Value = m_lngServiceTasksTypeID
                cmdUpdate.Parameters.Add("@fldServiceTasksPriority", SqlDbType.Int).Value = m_intServiceTasksPriority
                cmdUpdate.Parameters.Add("@fldServiceTasksNote", SqlDbType.NVarChar).Value = String.Empty
                cmdUpdate.Parameters.Add("@fldServiceTasksParameters", SqlDbType.NVarChar).Value = If(m_strServiceTasksParameters, CType(DBNull.Value, Object))

                cmdUpdate.ExecuteNonQuery()
            End Using

            m_blnIsDirty = False
        End If
    End Sub

    ''' <summary>
    ''' Removes the row with this task's ID and leaves both flags unchanged.
    ''' </summary>
    Public Sub Delete(ByVal scConnection As SqlConnection)
        Dim strDeleteTask As String = "DELETE FROM [ServiceTasks]
WHERE [fldServiceTasksID] = @fldServiceTasksID"

        Using cmdDelete As SqlCommand = New SqlCommand(strDeleteTask, scConnection)
            cmdDelete.Parameters.Add("@fldServiceTasksID", SqlDbType.BigInt).Value = m_lngServiceTasksID
            cmdDelete.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' The text must have a second segment, or indexing it throws. That segment must parse as a
    ''' Double for T or as a TimeSpan for the other types. A first segment with no matching case
    ''' leaves the type and time parts unchanged.
    ''' </summary>
    Private Sub ParseServiceTasksDays(ByVal strDays As String)
        Dim arrData() As String = strDays.Split("|"c)

        Select Case arrData(0)
            Case "T"
                ScheduleType = ScheduleTypeEnum.Timed
                ScheduleTimeMinutes = Double.Parse(arrData(1))

            Case "N"
                ScheduleType = ScheduleTypeEnum.AutoPicking
                ScheduleTime = TimeSpan.Parse(arrData(1))

            Case "D"
                ScheduleType = ScheduleTypeEnum.Daily
                ScheduleTime = TimeSpan.Parse(arrData(1))

            Case "W"
                ScheduleType = ScheduleTypeEnum.Weekly
                ScheduleTime = TimeSpan.Parse(arrData(1))

            Case "M"
                ScheduleType = ScheduleTypeEnum.Monthly
                ScheduleTime = TimeSpan.Parse(arrData(1))

        End Select

        ' Days are read only for Daily with a third segment; otherwise ScheduleDays keeps its
        ' previous value. Digits are ORed into flags and other characters are skipped, so
        ' D|06:30:00|246 gives Monday, Wednesday and Friday.
        If (ScheduleType = ScheduleTypeEnum.Daily AndAlso arrData.Length >= 3) Then
            Dim sdowfScheduleDays As ScheduleDayOfWeekFlags = 0

            For Each chrDay As Char In arrData(2)
                Select Case chrDay
                    Case "1"c : sdowfScheduleDays = sdowfScheduleDays Or ScheduleDayOfWeekFlags.Sunday
                    Case "2"c : sdowfScheduleDays = sdowfScheduleDays Or ScheduleDayOfWeekFlags.Monday
                    Case "3"c : sdowfScheduleDays = sdowfScheduleDays Or ScheduleDayOfWeekFlags.Tuesday
                    Case "4"c : sdowfScheduleDays = sdowfScheduleDays Or ScheduleDayOfWeekFlags.Wednesday
                    Case "5"c : sdowfScheduleDays = sdowfScheduleDays Or ScheduleDayOfWeekFlags.Thursday
                    Case "6"c : sdowfScheduleDays = sdowfScheduleDays Or ScheduleDayOfWeekFlags.Friday
                    Case "7"c : sdowfScheduleDays = sdowfScheduleDays Or ScheduleDayOfWeekFlags.Saturday
                End Select
            Next

            ScheduleDays = sdowfScheduleDays
        End If
    End Sub

    ''' <summary>
    ''' Inverse of ParseServiceTasksDays. A ScheduleType with no case here gives Nothing.
    ''' </summary>
    Private Function CompileServiceTasksDays() As String
        Dim strResult As String = Nothing

        Select Case ScheduleType
            Case ScheduleTypeEnum.Timed
                strResult = "T|" & ScheduleTimeMinutes
            Case ScheduleTypeEnum.AutoPicking
                ' hh writes only the hours component from 0 to 23, so whole days are dropped: 25
                ' hours gives N|01:00:00.
                strResult = "N|" & ScheduleTime.ToString("hh\:mm\:ss")
            Case ScheduleTypeEnum.Daily
                If (ScheduleDays = 0) Then
                    strResult = "D|" & ScheduleTime.ToString("hh\:mm\:ss")
                Else
                    ' Digits are appended in the fixed order 1 to 7, so any order read in comes
                    ' back sorted. Friday and Sunday give D|hh:mm:ss|16.
                    strResult = "D|" & ScheduleTime.ToString("hh\:mm\:ss") & "|"

                    If ScheduleDays.HasFlag(ScheduleDayOfWeekFlags.Sunday) Then strResult += "1"
                    If ScheduleDays.HasFlag(ScheduleDayOfWeekFlags.Monday) Then strResult += "2"
                    If ScheduleDays.HasFlag(ScheduleDayOfWeekFlags.Tuesday) Then strResult += "3"
                    If ScheduleDays.HasFlag(ScheduleDayOfWeekFlags.Wednesday) Then strResult += "4"
                    If ScheduleDays.HasFlag(ScheduleDayOfWeekFlags.Thursday) Then strResult += "5"
                    If ScheduleDays.HasFlag(ScheduleDayOfWeekFlags.Friday) Then strResult += "6"
                    If ScheduleDays.HasFlag(ScheduleDayOfWeekFlags.Saturday) Then strResult += "7"
                End If
            Case ScheduleTypeEnum.Weekly
                strResult = "W|" & ScheduleTime.ToString("hh\:mm\:ss")
            Case ScheduleTypeEnum.Monthly
                strResult = "M|" & ScheduleTime.ToString("hh\:mm\:ss")
        End Select

        Return strResult
    End Function
End Class
