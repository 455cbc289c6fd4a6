' Loads service profiles and plugins, then lets the user pick a profile and either run one of its
' service tasks by hand or start a task daemon. LoadForm drives startup: it rebuilds the profile
' list from settings, loads and installs plugins for each profile, and binds the profiles to the
' combo box. The combo box selection sets the current profile, which the task list and the test
' and config dialogs share. A chosen task runs on a BackgroundWorker, and the run controls stay
' disabled until it completes. While the daemon runs, profile selection and manual runs are
' locked.
Imports System.ComponentModel
Imports Valtatia.Logging
Imports Existco.PlantControlSystem.DataContracts
Imports Existco.Plugins.GeneralTasks

Public Class frmDebug
    ''' <summary>
    ''' Bundles the task with the date read from the picker on the UI thread, so the worker lambda
    ''' touches no controls.
    ''' </summary>
    Private Class TaskParams
        Public ReadOnly Task As ServiceTask
        Public ReadOnly Now As Date
        Public Sub New(stTask As ServiceTask, dtNow As Date)
            Task = stTask
            Me.Now = dtNow
        End Sub
    End Class

    Private m_lstProfiles As New List(Of ServiceProfile)
    Private m_spCurrentProfile As ServiceProfile
    ''' <summary>
    ''' One worker is reused for every run, so a second RunWorkerAsync while busy would throw;
    ''' disabling the list and run button during a run prevents that.
    ''' </summary>
    Private WithEvents m_bwTaskRunner As New BackgroundWorker
    ''' <summary>
    ''' Nothing means the daemon is stopped, and the start/stop button toggles on this.
    ''' </summary>
    Private m_tsTaskDaemon As TaskDaemon

    Private Sub frmDebug_Load(sender As Object, e As EventArgs) Handles Me.Load
        If LoadForm() Then
            Log.LogDebug("Debug form open")
        End If
    End Sub

    Private Sub mnuFileExit_Click(sender As Object, e As EventArgs) Handles mnuFileExit.Click
        Me.Close()
    End Sub

    Private Sub mnuTestScheduler_Click(sender As Object, e As EventArgs) Handles mnuTestScheduler.Click
        Using tsForm As New frmTestSchedule
            tsForm.Profile = m_spCurrentProfile
            tsForm.ShowDialog(Me)
        End Using
    End Sub

    Private Sub mnuTestTestPlugins_Click(sender As Object, e As EventArgs) Handles mnuTestTestPlugins.Click
        Using tpForm As New My.frmTestPlugins
            tpForm.Profile = m_spCurrentProfile
            tpForm.ShowDialog(Me)
        End Using
    End Sub

    Private Sub mnuConfigSettings_Click(sender As Object, e As EventArgs) Handles mnuConfigSettings.Click
        Using scForm As New frmServiceConfig
            scForm.ShowDialog(Me)
            ' Reloading picks up any profiles changed in the settings dialog; the selection resets
            ' to the first profile.
            LoadForm()
        End Using
    End Sub

    Private Sub mnuConfigGlobalConfig_Click(sender As Object, e As EventArgs) Handles mnuConfigGlobalConfig.Click
        Using cfForm As New frmConfig
            cfForm.Profile = m_spCurrentProfile
            cfForm.ShowDialog(Me)
        End Using
    End Sub

    Private Sub butStartStopDaemon_Click(sender As Object, e As EventArgs) Handles butStartStopDaemon.Click
        If m_tsTaskDaemon Is Nothing Then
            m_tsTaskDaemon = New TaskDaemon
            butStartStopDaemon.Text = "Stop Daemon"
            cmbProfile.Enabled = False
            scContainer.Enabled = False
            butRun.Enabled = False
        Else
            ' Disposing is what stops the daemon; clearing the field lets the next click create a
            ' fresh one.
            m_tsTaskDaemon.Dispose()
            m_tsTaskDaemon = Nothing
            butStartStopDaemon.Text = "Start Daemon"
            cmbProfile.Enabled = True
            scContainer.Enabled = True
            butRun.Enabled = True
        End If
    End Sub

    Private Sub cmbProfile_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbProfile.SelectedIndexChanged
        ' TryCast gives Nothing when nothing is selected, which disables the profile-dependent
        ' menus and, through the null-conditional, clears the task list.
        m_spCurrentProfile = TryCast(cmbProfile.SelectedItem, ServiceProfile)
        mnuConfigGlobalConfig.Enabled = (m_spCurrentProfile IsNot Nothing)
        mnuTestTestPlugins.Enabled = (m_spCurrentProfile IsNot Nothing)
        lbTasks.DataSource = m_spCurrentProfile?.ServiceTasks
    End Sub

    Private Sub lbTasks_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lbTasks.SelectedIndexChanged
        butRun.Enabled = (lbTasks.SelectedIndex >= 0)
    End Sub

    Private Sub butRun_Click(sender As Object, e As EventArgs) Handles butRun.Click
        Dim stTask As ServiceTask
        If lbTasks.SelectedItem IsNot Nothing Then
            stTask = DirectCast(lbTasks.SelectedItem, ServiceTask)
            lbTasks.Enabled = False
            butRun.Enabled = False
            tsslStatus.Text = "Running task """ & stTask.ServiceTasksID & " - " & stTask.ServiceTasksDescription & """..."
            ' The action runs on the worker thread through DoWork. It blocks until the async task
            ' ends, so RunWorkerCompleted fires only after the task is done and its exceptions
            ' reach e.Error. The date is read here, on the UI thread.
            Dim tpParams As New TaskParams(stTask, dtpDate.Value)
            m_bwTaskRunner.RunWorkerAsync(New Action(
                Sub()
                    tpParams.Task.ExecuteTaskAsync(tpParams.Now).ConfigureAwait(False).GetAwaiter.GetResult()
                End Sub))
        End If
    End Sub

    Private Sub m_bwTaskRunner_DoWork(sender As Object, e As DoWorkEventArgs) Handles m_bwTaskRunner.DoWork
        DirectCast(e.Argument, Action).Invoke()
    End Sub
    Private Sub m_bwTaskRunner_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles m_bwTaskRunner.RunWorkerCompleted
        ' Both outcomes re-enable the list and run button, so a failed task never leaves the form
        ' locked.
        If e.Error IsNot Nothing Then
            Log.LogError("Error running task", e.Error)
            tsslStatus.Text = "Task failed!"
            lbTasks.Enabled = True
            butRun.Enabled = True
        Else
            tsslStatus.Text = "Task completed successfully"
            lbTasks.Enabled = True
            butRun.Enabled = True
        End If
    End Sub

    Private Function LoadForm() As Boolean
        Try
            LoadProfiles()
            LoadPlugins()

            ' Clearing DataSource first forces a rebind, because the same list instance is
            ' assigned again after LoadProfiles refilled it.
            cmbProfile.DataSource = Nothing
            cmbProfile.DisplayMember = "Name"
            cmbProfile.DataSource = m_lstProfiles
            ' Setting index 0 raises SelectedIndexChanged, which fills the current profile and
            ' task list; with no profiles, nothing is selected and those stay empty.
            If m_lstProfiles.Count > 0 Then cmbProfile.SelectedIndex = 0
            Return True

        Catch ex As Exception
            Log.LogError("Failed to load tasks in debug form", ex)
            MessageBox.Show(Me, "Failed to load debug form:" & ControlChars.NewLine & ex.GetType.Name & ": " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' Any load failure ends the whole application. False is returned only on this path, so
            ' the Load handler skips its debug log line.
            Me.Close()
            Application.Exit()
        End Try
        Return False

    End Function

    Private Sub LoadProfiles()
        m_lstProfiles.Clear()
        For Each seEntry In Settings.Profiles
            ' A failure here stops the loop and reaches LoadForm's handler, leaving the list only
            ' partly filled.
            Dim cfConfig = ConfigContainer.Load(seEntry.SQLConnectionPCS)
            m_lstProfiles.Add(New ServiceProfile(seEntry, cfConfig))
        Next
    End Sub

    Private Sub LoadPlugins()
        Dim lstErrors = PcsServicePlugins.Plugins.LoadPlugins()
        ' Plugin errors are only reported; profile setup still continues.
        If lstErrors.Count > 0 Then
            MessageBox.Show(Me, String.Format("Some errors wre enountered loading plugins.{0}{1}{2}", vbNewLine, vbNewLine, String.Join(vbNewLine, lstErrors)), "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If

        'install plugins in key tables
        For Each spProfile In m_lstProfiles
            ' This depends on LoadProfiles having filled m_lstProfiles first, which is why
            ' LoadForm calls it before LoadPlugins.
            ServiceTask.InstallPlugins(spProfile.Settings.SQLConnectionPCS)
            ServiceTask.GetServiceTasks(spProfile)
        Next
    End Sub

End Class
