' Shows a Windows form where the user picks a service profile from the application settings, then
' views and edits that profile's task types and scheduled tasks, which are stored in the profile's
' SQL database. On load, and again after the settings dialog closes, plugins are loaded and
' installed into each profile's database. The profile list is then rebound, and selecting a
' profile fills both grids. Each grid edit, add or delete first writes through a new connection
' and only then changes the in-memory list. Failures are reported through one message-box helper
' and are not rethrown.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Text

Public Class frmServiceConfig
    ''' <summary>
    ''' A new list replaces this on every load rather than being cleared, so the grid's DataSource
    ''' has to be assigned again each time.
    ''' </summary>
    Private m_blTaskTypes As BindingList(Of DbPcsServiceTasksType)
    Private m_blTaskSchedules As BindingList(Of DbPcsServiceTask)
    ''' <summary>
    ''' Holds the selected profile, or Nothing when none is selected. Every database call in the
    ''' form uses its SQLConnectionPCS.
    ''' </summary>
    Private m_seCurrentProfile As SettingsEntry

    Private Sub frmServiceConfig_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        LoadPlugins()
        LoadProfiles()
    End Sub

    Private Sub mnuFileExit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFileExit.Click
        Me.Close()
    End Sub

    Private Sub mnuConfigSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuConfigSettings.Click
        Using frmSettings As New frmSettings
            frmSettings.ShowDialog(Me)
        End Using
        ' The settings dialog may have changed the profiles, so plugins are reinstalled and the
        ' combo box is rebound from scratch.
        LoadPlugins()
        LoadProfiles()
    End Sub

    Private Sub mnuConfigEmail_Click(sender As Object, e As EventArgs) Handles mnuConfigEmail.Click
        Using frmConfig As New frmConfigEmail
            ' The menu item is disabled when no profile is selected, so the dialog only opens with
            ' a real profile.
            frmConfig.SettingsEntry = m_seCurrentProfile
            frmConfig.ShowDialog(Me)
        End Using
    End Sub

    Private Sub mnuToolsDatabaseUpgrade_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuToolsDatabaseUpgrade.Click
        Using frmDatabaseUpgrade As New frmDatabaseUpgrade
            frmDatabaseUpgrade.ShowDialog(Me)
        End Using
    End Sub

    Private Sub mnuHelpAbout_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHelpAbout.Click
        Using frmAbout As New frmAbout
            frmAbout.ShowDialog(Me)
        End Using
    End Sub

    Private Sub cmbProfile_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbProfile.SelectedIndexChanged
        ' TryCast yields Nothing when the selection is cleared, for example when LoadProfiles sets
        ' the index to -1. Both loaders then bind empty lists and the editing controls are
        ' disabled.
        m_seCurrentProfile = TryCast(cmbProfile.SelectedItem, SettingsEntry)
        LoadTaskTypes(m_seCurrentProfile)
        LoadTaskSchedules(m_seCurrentProfile)
        mnuConfigEmail.Enabled = Not m_seCurrentProfile Is Nothing
        tcContainer.Enabled = Not m_seCurrentProfile Is Nothing
    End Sub

    Private Sub dgvTaskTypes_SelectionChanged(sender As Object, e As EventArgs) Handles dgvTaskTypes.SelectionChanged
        If dgvTaskTypes.SelectedRows.Count > 0 Then
            ShowTaskUsage(TryCast(dgvTaskTypes.SelectedRows(0).DataBoundItem, DbPcsServiceTasksType))
        Else
            ShowTaskUsage(Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Committing while the cell is still dirty makes CellValueChanged fire at once rather than
    ''' when the cell loses focus, so each change is saved immediately.
    ''' </summary>
    Private Sub dgvTaskTypes_CurrentCellDirtyStateChanged(sender As Object, e As EventArgs) Handles dgvTaskTypes.CurrentCellDirtyStateChanged
        dgvTaskTypes.CommitEdit(DataGridViewDataErrorContexts.Commit)
    End Sub

    Private Sub dgvTaskTypes_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles dgvTaskTypes.CellValueChanged
        ' Header cells report a RowIndex of -1, so they are skipped. Each value change saves the
        ' whole task type through its own connection.
        If e.RowIndex >= 0 Then
            Dim tt As DbPcsServiceTasksType = TryCast(dgvTaskTypes.Rows(e.RowIndex).DataBoundItem, DbPcsServiceTasksType)
            If Not tt Is Nothing Then
                Try
                    Using cn As New SqlConnection(m_seCurrentProfile.SQLConnectionPCS)
                        cn.Open()
                        tt.Save(cn)
                        cn.Close()
                    End Using
                Catch ex As Exception
                    ShowError("There was an error saving the selected task type.", ex)
                End Try
            End If
        End If
    End Sub

    Private Sub tsbTaskAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbTaskAdd.Click
        Try
            If Not m_seCurrentProfile Is Nothing Then
                Using frmServiceTask As New frmServiceTaskEditor
                    frmServiceTask.Profile = m_seCurrentProfile
                    If frmServiceTask.ShowDialog(Me) = DialogResult.OK Then
                        Using cn As New SqlConnection(m_seCurrentProfile.SQLConnectionPCS)
                            cn.Open()
                            ' Saving happens before the task is added to the list, so if Save
                            ' throws, the catch below reports the error and the task does not
                            ' appear.
                            frmServiceTask.PcsServiceTask.Save(cn)
                            cn.Close()
                        End Using
                        ' Listed only once it is stored.
                        m_blTaskSchedules.Add(frmServiceTask.PcsServiceTask)
                    End If
                End Using
            End If
        Catch ex As Exception
            ShowError("There was an error editing the selected task.", ex)
        End Try
    End Sub

    Private Sub tsbTaskEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbTaskEdit.Click
        Try
            If dgvTaskSchedules.SelectedRows.Count > 0 AndAlso Not dgvTaskSchedules.SelectedRows(0).DataBoundItem Is Nothing AndAlso Not m_seCurrentProfile Is Nothing Then
                Dim pcsServiceTask As DbPcsServiceTask = TryCast(dgvTaskSchedules.SelectedRows(0).DataBoundItem, DbPcsServiceTask)
                If Not pcsServiceTask Is Nothing Then
                    Using frmServiceTask As New frmServiceTaskEditor
                        frmServiceTask.Profile = m_seCurrentProfile
                        ' The editor receives the same object that the grid row is bound to, and
                        ' that object is saved only when the dialog returns OK.
                        frmServiceTask.PcsServiceTask = pcsServiceTask
                        If frmServiceTask.ShowDialog(Me) = DialogResult.OK Then
                            Using cn As New SqlConnection(m_seCurrentProfile.SQLConnectionPCS)
                                cn.Open()
                                frmServiceTask.PcsServiceTask.Save(cn)
                                cn.Close()
                            End Using
                        End If
                    End Using
                End If
            End If
        Catch ex As Exception
            ShowError("There was an error editing the selected task.", ex)
        End Try
    End Sub

    Private Sub tsbTaskDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbTaskDelete.Click
        Try
            If dgvTaskSchedules.SelectedRows.Count > 0 AndAlso Not dgvTaskSchedules.SelectedRows(0).DataBoundItem Is Nothing AndAlso Not m_seCurrentProfile Is Nothing Then
                Dim pcsServiceTask As DbPcsServiceTask = TryCast(dgvTaskSchedules.SelectedRows(0).DataBoundItem, DbPcsServiceTask)
                ' The delete goes ahead only when the user answers Yes. The prompt quotes the
                ' task's description.
                If Not pcsServiceTask Is Nothing AndAlso MessageBox.Show(Me, "Are you sure you want to delete the scheduled task """ & pcsServiceTask.ServiceTasksDescription & """? This action cannot be undone.", "Delete Task", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                    Using cn As New SqlConnection(m_seCurrentProfile.SQLConnectionPCS)
                        cn.Open()
                        pcsServiceTask.Delete(cn)
                        cn.Close()
                    End Using
                    ' The row is removed only after Delete succeeds; if Delete throws, the task
                    ' stays listed.
                    m_blTaskSchedules.Remove(pcsServiceTask)
                End If
            End If
        Catch ex As Exception
            ShowError("There was an error trying delete the selected task.", ex)
        End Try
    End Sub

    Private Sub dgvTaskSchedules_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dgvTaskSchedules.SelectionChanged
        ' Both buttons need a selected row that has a bound item, which excludes the grid's
        ' new-row placeholder.
        tsbTaskEdit.Enabled = dgvTaskSchedules.SelectedRows.Count > 0 AndAlso Not dgvTaskSchedules.SelectedRows(0).DataBoundItem Is Nothing
        tsbTaskDelete.Enabled = dgvTaskSchedules.SelectedRows.Count > 0 AndAlso Not dgvTaskSchedules.SelectedRows(0).DataBoundItem Is Nothing
    End Sub

    Private Sub LoadPlugins()
        Try
            ' Plugins are loaded once and then installed into every profile's database. Because
            ' the Try wraps the whole loop, one failing profile stops installation for the
            ' profiles after it.
            PcsServicePlugins.Plugins.LoadPlugins()
            For Each pe As SettingsEntry In Settings.Profiles
                ServiceTask.InstallPlugins(pe.SQLConnectionPCS)
            Next
        Catch ex As Exception
            ShowError("There was an error trying to load/install plugins.", ex)
        End Try
    End Sub

    Private Sub LoadProfiles()
        Try
            ' The grids are emptied first, so a failure further down leaves no data from the
            ' previous profile on screen.
            LoadTaskTypes(Nothing)
            LoadTaskSchedules(Nothing)
            cmbProfile.SelectedIndex = -1
            cmbProfile.DataSource = Nothing
            ' DisplayMember is set before DataSource so the bound items show their Name. Choosing
            ' index 0 when any profile exists makes the selection handler load that profile's
            ' grids.
            cmbProfile.DisplayMember = "Name"
            cmbProfile.DataSource = Settings.Profiles
            If cmbProfile.Items.Count > 0 Then
                cmbProfile.SelectedIndex = 0
            End If
        Catch ex As Exception
            ShowError("There was an error trying to load service profiles.", ex)
        End Try
    End Sub

    Private Sub LoadTaskTypes(ByVal seProfile As SettingsEntry)
        ' The usage panel is cleared because any previously selected task type belongs to the list
        ' being replaced.
        ShowTaskUsage(Nothing)
        If seProfile Is Nothing Then
            m_blTaskTypes = New BindingList(Of DbPcsServiceTasksType)
        Else
            Using cn As New SqlConnection(seProfile.SQLConnectionPCS)
                cn.Open()
                ' Wrapping the loaded rows in a BindingList lets the grid follow later list
                ' changes. AutoGenerateColumns is False so only the designer-defined columns
                ' appear.
                m_blTaskTypes = New BindingList(Of DbPcsServiceTasksType)(DbPcsServiceTasksType.Load(cn))
                cn.Close()
            End Using
        End If
        dgvTaskTypes.AutoGenerateColumns = False
        dgvTaskTypes.DataSource = m_blTaskTypes
    End Sub

    Private Sub LoadTaskSchedules(ByVal seProfile As SettingsEntry)
        If seProfile Is Nothing Then
            m_blTaskSchedules = New BindingList(Of DbPcsServiceTask)
        Else
            Using cn As New SqlConnection(seProfile.SQLConnectionPCS)
                cn.Open()
                ' A connection failure here propagates to the caller. LoadProfiles catches it, but
                ' the selection handler does not.
                m_blTaskSchedules = New BindingList(Of DbPcsServiceTask)(DbPcsServiceTask.Load(cn))
                cn.Close()
            End Using
        End If
        dgvTaskSchedules.AutoGenerateColumns = False
        dgvTaskSchedules.DataSource = m_blTaskSchedules
    End Sub

    Private Sub ShowTaskUsage(ByVal stTask As DbPcsServiceTasksType)
        ' The null-conditional operator plus If gives empty text when no task type is selected or
        ' a property is Nothing.
        lblTaskTypeName.Text = If(stTask?.Description, String.Empty)
        txtTaskTypeUsage.Text = If(stTask?.Usage, String.Empty)
    End Sub

    ''' <summary>
    ''' Builds the message as the caller's text, a blank line, and "TypeName:Message" for the
    ''' exception. It then adds each loader exception when the error is a
    ''' ReflectionTypeLoadException, as can come from plugin loading, and finally one level of inner
    ''' exception.
    ''' </summary>
    Private Sub ShowError(ByVal strMessage As String, ByVal ex As Exception)
        Dim sb As New StringBuilder
        sb.AppendLine(strMessage)
        sb.AppendLine()
        sb.AppendLine(String.Format("{0}:{1}", ex.GetType().Name, ex.Message))
        Dim rtlex As ReflectionTypeLoadException = TryCast(ex, ReflectionTypeLoadException)
        If Not rtlex Is Nothing Then
            For Each exRtl As Exception In rtlex.LoaderExceptions
                sb.AppendLine()
                sb.AppendLine("Reflection exception:")
                sb.AppendLine(String.Format("{0}:{1}", exRtl.GetType().Name, exRtl.Message))
            Next
        End If
        If Not ex.InnerException Is Nothing Then
            sb.AppendLine()
            sb.AppendLine("Inner exception:")
            sb.AppendLine(String.Format("{0}:{1}", ex.InnerException.GetType().Name, ex.InnerException.Message))
        End If
        ' The trim strips leading and trailing carriage returns and line feeds, so the box ends
        ' without an empty line.
        MessageBox.Show(Me, sb.ToString.Trim(ControlChars.Cr, ControlChars.Lf), "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

End Class
