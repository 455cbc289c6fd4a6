' Holds one service task's schedule: a pipe-delimited days string plus next-run and last-run dates
' read from a data row or reader. It raises PropertyChanged only when a value actually changes,
' since every property setter goes through SetValue. Update parses the string and
' CompileServiceTaskDays writes the same format back. After a run, UpdateTaskLastExecuted stamps
' the time and UpdateTaskNextSchedule advances NextSchedule by schedule type. The profile is read
' only for the auto-picking interval.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices

Public Class TaskSchedule
  Implements INotifyPropertyChanged

  Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

  ''' <summary>
  ''' Used only by the AutoPicking branch of UpdateTaskNextSchedule, which needs it to be
  ''' non-Nothing.
  ''' </summary>
  Private m_spProfile As ServiceProfile

  Public Property NextSchedule As Date
    Get
      Return m_dtSchedule
    End Get
    Private Set(value As Date)
      SetValue(m_dtSchedule, value)
    End Set
  End Property
  Private m_dtSchedule As Date

  Public Property ScheduleType As ScheduleTypeEnum
    Get
      Return m_stScheduleType
    End Get
    Private Set(value As ScheduleTypeEnum)
      SetValue(m_stScheduleType, value)
    End Set
  End Property
  Private m_stScheduleType As ScheduleTypeEnum

  Public Property ScheduleTime As TimeSpan
    Get
      Return m_tsScheduleTime
    End Get
    Private Set(value As TimeSpan)
      SetValue(m_tsScheduleTime, value)
    End Set
  End Property
  Private m_tsScheduleTime As TimeSpan

  ''' <summary>
  ''' The only property with a public setter; the rest change only through Update, the UpdateTask
  ''' methods or Debug_Reset.
  ''' </summary>
  Public Property ScheduleIntervalMinutes As Double
    Get
      Return m_dblScheduleIntervalMinutes
    End Get
    Set(value As Double)
      SetValue(m_dblScheduleIntervalMinutes, value)
    End Set
  End Property
  Private m_dblScheduleIntervalMinutes As Double

  Public Property ScheduleDays As ScheduleDayOfWeekFlags
    Get
      Return m_sdowfScheduleDays
    End Get
    Private Set(value As ScheduleDayOfWeekFlags)
      SetValue(m_sdowfScheduleDays, value)
    End Set
  End Property
  Private m_sdowfScheduleDays As ScheduleDayOfWeekFlags

  Public Property LastExecuted As Date
    Get
      Return m_dtLastExecuted
    End Get
    Private Set(value As Date)
      SetValue(m_dtLastExecuted, value)
    End Set
  End Property
  Private m_dtLastExecuted As Date

  Public Sub New(spProfile As ServiceProfile, drRow As DataRow)
    ' All three columns must hold values; a DBNull fails the CDate or CStr conversion.
    Me.New(spProfile, CDate(drRow("fldServiceTasksSchedule")), CDate(drRow("fldServiceTasksExecuted")), CStr(drRow("fldServiceTasksDays")))
  End Sub

  Public Sub New(spProfile As ServiceProfile, drReader As SqlClient.SqlDataReader)
    Me.New(spProfile, CDate(drReader("fldServiceTasksSchedule")), CDate(drReader("fldServiceTasksExecuted")), CStr(drReader("fldServiceTasksDays")))
  End Sub

  ''' <summary>
  ''' Both other constructors funnel here; the profile is stored before Update runs.
  ''' </summary>
  Public Sub New(spProfile As ServiceProfile, dSchedule As Date, dExecuted As Date, strDays As String)
    m_spProfile = spProfile
    Update(dSchedule, dExecuted, strDays)
  End Sub

  ''' <summary>
  ''' Format is a type letter, "|", a value, and for Daily an optional day-digit field. E.g.
  ''' "D|08:30:00|246" means Daily at 08:30 on Monday, Wednesday and Friday; "T|15" means every 15
  ''' minutes.
  ''' </summary>
  Public Sub Update(dSchedule As Date, dExecuted As Date, strDays As String)
    NextSchedule = dSchedule
    LastExecuted = dExecuted

    ' A recognised letter without a second field throws on astrDays(1). An unknown letter leaves
    ' every schedule property as it was.
    Dim astrDays As String() = strDays.Split("|")
    Select Case astrDays(0)
      Case "T"
        ScheduleType = ScheduleTypeEnum.Timed
        ScheduleIntervalMinutes = Double.Parse(astrDays(1))
        ' Timed ignores dSchedule: last run 10:00 with interval 15 gives NextSchedule 10:15.
        ' Double.Parse and CStr both use the current culture, so the value round-trips within one
        ' culture.
        NextSchedule = LastExecuted.Add(TimeSpan.FromMinutes(ScheduleIntervalMinutes))

      Case "N"
        ScheduleType = ScheduleTypeEnum.AutoPicking
        ScheduleTime = TimeSpan.Parse(astrDays(1))
      Case "D"
        ScheduleType = ScheduleTypeEnum.Daily
        ScheduleTime = TimeSpan.Parse(astrDays(1))
      Case "W"
        ScheduleType = ScheduleTypeEnum.Weekly
        ScheduleTime = TimeSpan.Parse(astrDays(1))
      Case "M"
        ScheduleType = ScheduleTypeEnum.Monthly
        ScheduleTime = TimeSpan.Parse(astrDays(1))
    End Select

    ' Days are parsed only for Daily with a third field; otherwise ScheduleDays keeps its previous
    ' value rather than being cleared.
    If (ScheduleType = ScheduleTypeEnum.Daily) AndAlso (astrDays.Length >= 3) Then
      Dim sdowfFlags As ScheduleDayOfWeekFlags
      Dim strFlags As String = astrDays(2)
      ' Digits 1 to 7 map Sunday to Saturday; other characters are ignored and repeats are
      ' harmless under Or.
      For intCharacter As Integer = 0 To strFlags.Length - 1
        Select Case strFlags(intCharacter)
          Case "1"c
            sdowfFlags = sdowfFlags Or ScheduleDayOfWeekFlags.Sunday
          Case "2"c
            sdowfFlags = sdowfFlags Or ScheduleDayOfWeekFlags.Monday
          Case "3"c
            sdowfFlags = sdowfFlags Or ScheduleDayOfWeekFlags.Tuesday
          Case "4"c
            sdowfFlags = sdowfFlags Or ScheduleDayOfWeekFlags.Wednesday
          Case "5"c
            sdowfFlags = sdowfFlags Or ScheduleDayOfWeekFlags.Thursday
          Case "6"c
            sdowfFlags = sdowfFlags Or ScheduleDayOfWeekFlags.Friday
          Case "7"c
            sdowfFlags = sdowfFlags Or ScheduleDayOfWeekFlags.Saturday
        End Select
      Next
      ScheduleDays = sdowfFlags
    End If
  End Sub

  ''' <summary>
  ''' Inverse of Update; returns Nothing if ScheduleType matches none of the cases.
  ''' </summary>
  Public Function CompileServiceTaskDays() As String
    Dim strServiceTaskDays As String = Nothing

    Select Case ScheduleType
      Case ScheduleTypeEnum.Timed
        strServiceTaskDays = "T|" & CStr(ScheduleIntervalMinutes)
      Case ScheduleTypeEnum.AutoPicking
        ' The format drops the TimeSpan's days and fractions, so 1.02:00:00 is written as
        ' 02:00:00.
        strServiceTaskDays = "N|" & ScheduleTime.ToString("hh\:mm\:ss")
      Case ScheduleTypeEnum.Daily
        ' With no days set, the two-field form is written, which Update reads back without
        ' touching ScheduleDays; otherwise digits go out in Sunday-to-Saturday order.
        If CInt(ScheduleDays) = 0 Then
          strServiceTaskDays = "D|" & ScheduleTime.ToString("hh\:mm\:ss")
        Else
          strServiceTaskDays = "D|" & ScheduleTime.ToString("hh\:mm\:ss") & "|"
          If ScheduleDays.HasFlag(ScheduleDayOfWeekFlags.Sunday) Then strServiceTaskDays &= "1"
          If ScheduleDays.HasFlag(ScheduleDayOfWeekFlags.Monday) Then strServiceTaskDays &= "2"
          If ScheduleDays.HasFlag(ScheduleDayOfWeekFlags.Tuesday) Then strServiceTaskDays &= "3"
          If ScheduleDays.HasFlag(ScheduleDayOfWeekFlags.Wednesday) Then strServiceTaskDays &= "4"
          If ScheduleDays.HasFlag(ScheduleDayOfWeekFlags.Thursday) Then strServiceTaskDays &= "5"
          If ScheduleDays.HasFlag(ScheduleDayOfWeekFlags.Friday) Then strServiceTaskDays &= "6"
          If ScheduleDays.HasFlag(ScheduleDayOfWeekFlags.Saturday) Then strServiceTaskDays &= "7"
        End If
      Case ScheduleTypeEnum.Weekly
        strServiceTaskDays = "W|" & ScheduleTime.ToString("hh\:mm\:ss")
      Case ScheduleTypeEnum.Monthly
        strServiceTaskDays = "M|" & ScheduleTime.ToString("hh\:mm\:ss")
    End Select

    Return strServiceTaskDays
  End Function

  Public Sub UpdateTaskLastExecuted()
    LastExecuted = Date.Now
  End Sub

  ''' <summary>
  ''' On failure the retry is five minutes from now for every type; the result is also stored in
  ''' NextSchedule.
  ''' </summary>
  Public Function UpdateTaskNextSchedule(blnSuccess As Boolean) As Date
    Dim dtNextSchedule As Date

    If blnSuccess = True Then
      Select Case ScheduleType
        Case ScheduleTypeEnum.Timed
          ' Counts from the current time, not from the previous NextSchedule.
          dtNextSchedule = Date.Now + TimeSpan.FromMinutes(ScheduleIntervalMinutes)

        Case ScheduleTypeEnum.AutoPicking
          ' Adds to the previous NextSchedule, so after a delay the result can still be earlier
          ' than Date.Now.
          dtNextSchedule = NextSchedule.AddMinutes(m_spProfile.Config.DefaultServiceAutoPickingInterval)

        Case ScheduleTypeEnum.Daily
          Dim dtNextScheduledDay As Date
          ' Steps one day at a time until a weekday whose flag is set. E.g. from Friday with
          ' Monday and Wednesday set: Saturday, Sunday, Monday, which stops. If nothing matches
          ' past eight days, it falls back to the next day.
          If CInt(ScheduleDays) > 0 Then
            dtNextScheduledDay = NextSchedule
            Dim dtLimit As Date = NextSchedule.AddDays(8)
            Do
              dtNextScheduledDay = dtNextScheduledDay.AddDays(1)
              If (((ScheduleDays And ScheduleDayOfWeekFlags.Sunday) <> 0) AndAlso (dtNextScheduledDay.DayOfWeek = DayOfWeek.Sunday)) OrElse
                 (((ScheduleDays And ScheduleDayOfWeekFlags.Monday) <> 0) AndAlso (dtNextScheduledDay.DayOfWeek = DayOfWeek.Monday)) OrElse
                 (((ScheduleDays And ScheduleDayOfWeekFlags.Tuesday) <> 0) AndAlso (dtNextScheduledDay.DayOfWeek = DayOfWeek.Tuesday)) OrElse
                 (((ScheduleDays And ScheduleDayOfWeekFlags.Wednesday) <> 0) AndAlso (dtNextScheduledDay.DayOfWeek = DayOfWeek.Wednesday)) OrElse
                 (((ScheduleDays And ScheduleDayOfWeekFlags.Thursday) <> 0) AndAlso (dtNextScheduledDay.DayOfWeek = DayOfWeek.Thursday)) OrElse
                 (((ScheduleDays And ScheduleDayOfWeekFlags.Friday) <> 0) AndAlso (dtNextScheduledDay.DayOfWeek = DayOfWeek.Friday)) OrElse
                 (((ScheduleDays And ScheduleDayOfWeekFlags.Saturday) <> 0) AndAlso (dtNextScheduledDay.DayOfWeek = DayOfWeek.Saturday)) Then
                Exit Do
              End If
              If dtNextScheduledDay > dtLimit Then
                dtNextScheduledDay = NextSchedule.AddDays(1)
                Exit Do
              End If
            Loop
          Else
            dtNextScheduledDay = NextSchedule.AddDays(1)
          End If
          ' Keeps only the date of the chosen day and takes the time of day from ScheduleTime's
          ' hours, minutes and seconds.
          dtNextSchedule = New Date(dtNextScheduledDay.Year, dtNextScheduledDay.Month, dtNextScheduledDay.Day, ScheduleTime.Hours, ScheduleTime.Minutes, ScheduleTime.Seconds)

        Case ScheduleTypeEnum.Weekly
          ' Ignores ScheduleDays; lands on the same weekday one week on.
          Dim dtNextScheduledDay As Date = NextSchedule.AddDays(7)
          dtNextSchedule = New Date(dtNextScheduledDay.Year, dtNextScheduledDay.Month, dtNextScheduledDay.Day, ScheduleTime.Hours, ScheduleTime.Minutes, ScheduleTime.Seconds)

        Case ScheduleTypeEnum.Monthly
          ' AddMonths clamps to the month's last day, so Jan 31 becomes Feb 28, and later runs
          ' then stay on the 28th.
          Dim dtNextScheduledDay As Date = NextSchedule.AddMonths(1)
          dtNextSchedule = New Date(dtNextScheduledDay.Year, dtNextScheduledDay.Month, dtNextScheduledDay.Day, ScheduleTime.Hours, ScheduleTime.Minutes, ScheduleTime.Seconds)

      End Select
    Else
      dtNextSchedule = Date.Now.AddMinutes(5)
    End If

    ' If no case matched, the default Date value is what gets stored and returned.
    NextSchedule = dtNextSchedule
    Return dtNextSchedule
  End Function

  ''' <summary>
  ''' Sets both dates to the given time without recomputing a Timed interval, so the task is due
  ''' immediately.
  ''' </summary>
  Public Sub Debug_Reset(dtNow As Date)
    LastExecuted = dtNow
    NextSchedule = dtNow
  End Sub

  ''' <summary>
  ''' Compares with Object.Equals, stores the value before raising the event so handlers see it, and
  ''' gets the property name from the calling setter via CallerMemberName. Returns whether anything
  ''' changed.
  ''' </summary>
  Private Function SetValue(Of T)(ByRef tStore As T, tValue As T, <CallerMemberName> Optional strPropertyName As String = Nothing) As Boolean
    If Object.Equals(tStore, tValue) = False Then
      tStore = tValue
      RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))
      Return True
    Else
      Return False
    End If
  End Function
End Class
