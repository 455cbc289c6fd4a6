' Edits one scheduled service task in a dialog. On load it reads the task types from the PCS
' database into the type combo and copies any given PcsServiceTask into the controls. It then
' builds a property grid from the parameters of the plugin task whose description matches the
' chosen type, and sets whether OK is enabled. The grid and the parameter text box stay in step:
' each grid edit rewrites the text, and a type change rebuilds the grid from the text. On OK,
' SaveData writes every control back into PcsServiceTask, creating the object when none was given,
' for the caller to read after the dialog closes.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports PlantControlSystem.Service.DataContracts

Public Class frmServiceTaskEditor

    #Region "Member Variables"

    ''' <summary>
    ''' Task types sorted by description; the type combo's data source and the list GetTaskType
    ''' searches.
    ''' </summary>
    Private m_blTaskTypes As BindingList(Of DbPcsServiceTasksType)
    ''' <summary>
    ''' Grid properties built by PopulateParameters; SetParameters reads their edited values back.
    ''' </summary>
    Private m_lstTaskParameters As List(Of CustomPropertyGrid.CustomProperty)
    ''' <summary>
    ''' Plugin task matched to the selected type by description, or Nothing when none matches, in
    ''' which case SetParameters does nothing.
    ''' </summary>
    Private m_pstSelectedTask As PluginScheduledTask = Nothing

    #End Region

    #Region "Properties"

    Public Property Profile As SettingsEntry

    ''' <summary>
    ''' Nothing means a new task; SaveData then creates the object, so callers read the result here
    ''' after OK.
    ''' </summary>
    Public Property PcsServiceTask As DbPcsServiceTask

    Public Property PluginTask As PluginScheduledTask

    #End Region

    #Region "Form Events"

    ''' <summary>
    ''' Types must be bound before PopulateData selects one. Selecting the type there can already
    ''' fire PopulateParameters, but before the parameter text is filled in, so the grid is rebuilt
    ''' here from the loaded text.
    ''' </summary>
    Private Sub frmServiceTaskEditor_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        LoadTaskTypes()
        PopulateData()
        PopulateParameters()
        ValidateForm()
    End Sub

    Private Sub txtServiceTasksDescription_TextChanged(sender As System.Object, e As System.EventArgs) Handles txtServiceTasksDescription.TextChanged
        ValidateForm()
    End Sub

    ''' <summary>
    ''' A new type discards the grid and rebuilds it for that type, reusing matching values already
    ''' in the parameter text.
    ''' </summary>
    Private Sub cmbServiceTasksTypeID_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cmbServiceTasksTypeID.SelectedIndexChanged
        PopulateParameters()
        ValidateForm()
    End Sub

    Private Sub cmbScheduleType_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cmbScheduleType.SelectedIndexChanged
        ' SelectedIndex is cast straight to the enum, so the combo's item order must match the
        ' enum values. Hidden controls keep their values, and SaveData still stores them.
        Select Case CType(cmbScheduleType.SelectedIndex, ScheduleTypeEnum)
            Case ScheduleTypeEnum.Timed
                nudScheduleTimeMinutes.Visible = True
                dtpScheduleTime.Visible = False
                clbScheduleDays.Visible = False
                lblScheduleTimeMinutes.Visible = True
                lblScheduleTime.Visible = False
                lblScheduleDays.Visible = False

            Case ScheduleTypeEnum.AutoPicking
                nudScheduleTimeMinutes.Visible = True
                dtpScheduleTime.Visible = False
                clbScheduleDays.Visible = False
                lblScheduleTimeMinutes.Visible = True
                lblScheduleTime.Visible = False
                lblScheduleDays.Visible = False

            Case ScheduleTypeEnum.Daily
                nudScheduleTimeMinutes.Visible = False
                dtpScheduleTime.Visible = True
                clbScheduleDays.Visible = True
                lblScheduleTimeMinutes.Visible = False
                lblScheduleTime.Visible = True
                lblScheduleDays.Visible = True

            Case ScheduleTypeEnum.Weekly
                nudScheduleTimeMinutes.Visible = False
                dtpScheduleTime.Visible = True
                clbScheduleDays.Visible = False
                lblScheduleTimeMinutes.Visible = False
                lblScheduleTime.Visible = True
                lblScheduleDays.Visible = False

            Case ScheduleTypeEnum.Monthly
                nudScheduleTimeMinutes.Visible = False
                dtpScheduleTime.Visible = True
                clbScheduleDays.Visible = False
                lblScheduleTimeMinutes.Visible = False
                lblScheduleTime.Visible = True
                lblScheduleDays.Visible = False

        End Select
        ValidateForm()
    End Sub

    Private Sub nudScheduleTimeMinutes_ValueChanged(sender As System.Object, e As System.EventArgs) Handles nudScheduleTimeMinutes.ValueChanged
        ValidateForm()
    End Sub

    ''' <summary>
    ''' The text box is what SaveData stores, so each grid edit is written into it at once.
    ''' </summary>
    Private Sub cpgParams_CustomPropertyChanged(sender As System.Object, e As CustomPropertyGrid.CustomPropertyChangedEventArgs) Handles cpgParams.CustomPropertyChanged
        SetParameters()
    End Sub

    ''' <summary>
    ''' OK is only enabled once ValidateForm has seen a task type, which SaveData casts without a
    ''' check.
    ''' </summary>
    Private Sub butOk_Click(sender As System.Object, e As System.EventArgs) Handles butOk.Click
        SaveData()
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub butCancel_Click(sender As System.Object, e As System.EventArgs) Handles butCancel.Click
        DialogResult = DialogResult.Cancel
        Close()
    End Sub

    #End Region

    #Region "Form Methods"

    Private Function GetTaskType(ByVal lngServiceTasksTypeID As Long) As DbPcsServiceTasksType
        ' Nothing when no loaded type has that ID.
        Return (From stt In m_blTaskTypes Where stt.TypeID = lngServiceTasksTypeID).FirstOrDefault
    End Function

    Private Sub LoadTaskTypes()
        ' Profile must be set before Load. The connection is held only while the types are read.
        Using myConn As New SqlConnection(Profile.SQLConnectionPCS)
            myConn.Open()
            m_blTaskTypes = New BindingList(Of DbPcsServiceTasksType)((From stt In DbPcsServiceTasksType.Load(myConn) Order By stt.Description Select stt).ToList)
            myConn.Close()
        End Using

        ' With ValueMember set to TypeID, SelectedValue yields the ID that SaveData stores.
        cmbServiceTasksTypeID.DisplayMember = "Description"
        cmbServiceTasksTypeID.ValueMember = "TypeID"
        cmbServiceTasksTypeID.DataSource = m_blTaskTypes
    End Sub

    Private Sub PopulateData()
        ' For a new task only the schedule type is defaulted, to Timed; other controls keep their
        ' designer values.
        If PcsServiceTask Is Nothing Then
            cmbScheduleType.SelectedIndex = ScheduleTypeEnum.Timed
            Return
        End If
        txtServiceTasksDescription.Text = PcsServiceTask.ServiceTasksDescription
        cmbServiceTasksTypeID.SelectedItem = GetTaskType(PcsServiceTask.ServiceTasksTypeID)
        cmbScheduleType.SelectedIndex = PcsServiceTask.ScheduleType
        nudScheduleTimeMinutes.Value = PcsServiceTask.ScheduleTimeMinutes
        ' ScheduleTime is a time of day, so it is added to today's date for the picker; SaveData
        ' reads back only TimeOfDay.
        dtpScheduleTime.Value = Date.Now.Date + PcsServiceTask.ScheduleTime
        Dim index As Integer
        ' Stored days of 0 are shown as all seven rows checked, so saving writes 127 (1+2+...+64)
        ' rather than 0.
        If PcsServiceTask.ScheduleDays = 0 Then
            index = 0
            Do
                clbScheduleDays.SetItemChecked(index, True)
                index += 1
            Loop Until index > 6
        Else
            ' GetValues yields ascending values; each nonzero flag fills the next row. SaveData
            ' treats row i as 2^i, so the two agree only if the flags are 1, 2, 4 and so on, in
            ' row order.
            For Each dof As ScheduleDayOfWeekFlags In [Enum].GetValues(GetType(ScheduleDayOfWeekFlags))
                If dof <> 0 Then
                    clbScheduleDays.SetItemChecked(index, PcsServiceTask.ScheduleDays.HasFlag(dof))
                    index += 1
                End If
            Next
        End If
        ' The schedule moment is split across two pickers; SaveData joins the date of one with the
        ' time of the other.
        dtpServiceTasksScheduleDate.Value = PcsServiceTask.ServiceTasksSchedule.Date
        dtpServiceTasksScheduleTime.Value = PcsServiceTask.ServiceTasksSchedule
        nudServiceTasksPriority.Value = PcsServiceTask.ServiceTasksPriority
        txtServiceTasksParameters.Text = PcsServiceTask.ServiceTasksParameters
        chkServiceTasksActive.Checked = PcsServiceTask.ServiceTasksActive
    End Sub

    Private Sub ValidateForm()
        Select Case CType(cmbScheduleType.SelectedIndex, ScheduleTypeEnum)
            ' A SelectedIndex of -1 matches no case and leaves butOk as it was. OK also needs a
            ' task type, which SaveData reads.
            Case ScheduleTypeEnum.Timed, ScheduleTypeEnum.AutoPicking
                ' Timed and AutoPicking also need a positive minute interval, so a value of 0
                ' keeps OK disabled.
                butOk.Enabled = txtServiceTasksDescription.Text.Length > 0 AndAlso _
                                cmbServiceTasksTypeID.SelectedItem IsNot Nothing AndAlso _
                                cmbScheduleType.SelectedIndex >= 0 AndAlso _
                                nudScheduleTimeMinutes.Value > 0

            Case ScheduleTypeEnum.Daily, ScheduleTypeEnum.Weekly, ScheduleTypeEnum.Monthly
                butOk.Enabled = txtServiceTasksDescription.Text.Length > 0 AndAlso _
                                cmbServiceTasksTypeID.SelectedItem IsNot Nothing AndAlso _
                                cmbScheduleType.SelectedIndex >= 0

        End Select
    End Sub

    Private Sub PopulateParameters()
        Dim strTaskType As String
        If cmbServiceTasksTypeID.SelectedItem IsNot Nothing Then
            strTaskType = CType(cmbServiceTasksTypeID.SelectedItem, DbPcsServiceTasksType).Description
        Else
            strTaskType = Nothing
        End If
        m_pstSelectedTask = Nothing
        ' The first plugin task whose description equals the type's, ignoring case, is used; with
        ' no match the grid ends up empty.
        If strTaskType IsNot Nothing Then
            For Each stTask As PluginScheduledTask In Plugins.GetTasks
                If stTask.Description.Equals(strTaskType, StringComparison.OrdinalIgnoreCase) Then
                    m_pstSelectedTask = stTask
                    Exit For
                End If
            Next
        End If
        m_lstTaskParameters = New List(Of CustomPropertyGrid.CustomProperty)
        If m_pstSelectedTask IsNot Nothing AndAlso m_pstSelectedTask.Parameters IsNot Nothing Then
            ' A lookup tolerates repeated names in the text; the first value is taken, and a
            ' missing name gives an empty sequence, so strValue is Nothing.
            Dim objParams As Lookup(Of String, String) = ServiceTask.ParseParameters(txtServiceTasksParameters.Text).ToLookup(Function(t) t.Item1, Function(t) t.Item2)
            For Each stp As ScheduledTask2ParamAttribute In m_pstSelectedTask.Parameters
                Dim strValue As String = objParams(stp.Name).FirstOrDefault
                Dim objValue As Object
                If strValue IsNot Nothing Then
                    ' A value that fails to parse shows as empty in the grid instead of stopping
                    ' the form.
                    Try
                        objValue = ValueSerialization.ParseValue(stp.Type, strValue, Nothing)
                    Catch
                        objValue = Nothing
                    End Try
                Else
                    objValue = Nothing
                End If
                m_lstTaskParameters.Add(New CustomPropertyGrid.CustomProperty(stp.Name, stp.Type, stp.Required, stp.Category, stp.Description, objValue))
            Next
        End If
        ' The grid is replaced even when the list is empty, clearing the previous type's
        ' properties.
        cpgParams.SetCustomProperties(m_lstTaskParameters)
    End Sub

    Private Sub SetParameters()
        If m_pstSelectedTask IsNot Nothing Then
            ' Starting from the current text keeps entries that are not among the plugin's
            ' parameters; for a repeated name the last value wins.
            Dim objParams As New Dictionary(Of String, String)
            For Each stp As Tuple(Of String, String) In ServiceTask.ParseParameters(txtServiceTasksParameters.Text)
                objParams(stp.Item1) = stp.Item2
            Next
            For Each cp As CustomPropertyGrid.CustomProperty In m_lstTaskParameters
                ' An empty list is treated like no value and its name is removed, so empty lists
                ' are never written to the text.
                If cp.Value IsNot Nothing AndAlso cp.Type.IsGenericType AndAlso cp.Type.GetGenericTypeDefinition = GetType(List(Of )) AndAlso cp.Value.Count = 0 Then
                    objParams.Remove(cp.Name)
                ElseIf cp.Value IsNot Nothing Then
                    objParams(cp.Name) = ValueSerialization.SerializeValue(cp.Type, cp.Value)
                ElseIf objParams.ContainsKey(cp.Name) Then
                    objParams.Remove(cp.Name)
                End If
            Next
            Dim lstParams As New List(Of Tuple(Of String, String))
            For Each kvp As KeyValuePair(Of String, String) In objParams
                lstParams.Add(New Tuple(Of String, String)(kvp.Key, kvp.Value))
            Next
            txtServiceTasksParameters.Text = ServiceTask.SerializeParameters(lstParams)
        End If
    End Sub

    Private Sub SaveData()
        If PcsServiceTask Is Nothing Then
            PcsServiceTask = New DbPcsServiceTask
        End If
        PcsServiceTask.ServiceTasksDescription = txtServiceTasksDescription.Text
        ' SelectedValue is the TypeID through ValueMember; the description is copied as well.
        PcsServiceTask.ServiceTasksTypeID = cmbServiceTasksTypeID.SelectedValue
        PcsServiceTask.ServiceTasksTypeDescription = CType(cmbServiceTasksTypeID.SelectedItem, DbPcsServiceTasksType).Description
        ' Stored as the combo index, the same mapping PopulateData uses when reading it back.
        PcsServiceTask.ScheduleType = cmbScheduleType.SelectedIndex
        PcsServiceTask.ScheduleTimeMinutes = nudScheduleTimeMinutes.Value
        PcsServiceTask.ScheduleTime = dtpScheduleTime.Value.TimeOfDay
        Dim index As Integer
        Dim sdowf As ScheduleDayOfWeekFlags
        ' Row i sets bit 2^i; for example rows 0 and 2 checked give 1 Or 4 = 5.
        Do
            If clbScheduleDays.GetItemChecked(index) Then
                sdowf = sdowf Or 2 ^ index
            End If
            index += 1
        Loop Until index > 6
        PcsServiceTask.ScheduleDays = sdowf
        ' Date part from the date picker plus time of day from the time picker, for example 3
        ' March plus 14:30 gives 3 March 14:30.
        PcsServiceTask.ServiceTasksSchedule = dtpServiceTasksScheduleDate.Value.Date + dtpServiceTasksScheduleTime.Value.TimeOfDay
        PcsServiceTask.ServiceTasksPriority = nudServiceTasksPriority.Value
        PcsServiceTask.ServiceTasksParameters = txtServiceTasksParameters.Text
        PcsServiceTask.ServiceTasksActive = chkServiceTasksActive.Checked
    End Sub

    #End Region

End Class
