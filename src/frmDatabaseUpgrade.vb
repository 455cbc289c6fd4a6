''' <summary>
''' Upgrades every profile's databases off the screen's thread and shows each UpgradeStatus.
''' </summary>
Public Class frmDatabaseUpgrade

    ''' <summary>
    ''' Async Sub lets the click return while the upgrade runs; disabling both buttons first stops a
    ''' second run, or closing the form, mid-upgrade.
    ''' </summary>
    Private Async Sub butStart_Click(sender As Object, e As EventArgs) Handles butStart.Click
        Dim duUpgrade As New DatabaseUpgrade() With {.RecordSql = cbRecordSql.Checked}

        AddHandler duUpgrade.UpgradeStatus, AddressOf DatabaseUpgrade_UpgradeStatus

        butStart.Enabled = False
        butClose.Enabled = False
        Try
            ' After the Await, the code resumes on the screen's thread, so the message boxes and
            ' button changes below run there.
            Await Task.Run(Sub() duUpgrade.UpgradeDatabases(Settings.Profiles))
            MessageBox.Show(Me, "The databases were upgraded.", "Database Upgrade", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As ApplicationException
            ' ApplicationException messages are shown as they are, while any other exception is
            ' prefixed with its type name; this catch must stay before the general one.
            MessageBox.Show(Me, ex.Message, "Database Upgrade", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Catch ex As Exception
            MessageBox.Show(Me, $"{ex.GetType().Name}: {ex.Message}", "Database Upgrade", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            butStart.Enabled = True
            butClose.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Raised on the upgrade's thread, so the controls are updated through BeginInvoke.
    ''' </summary>
    Private Sub DatabaseUpgrade_UpgradeStatus(sender As Object, e As DatabaseUpgrade.UpgradeStatusEventArgs)
        Me.BeginInvoke(Sub()
                           lblStatus.Text = e.Status
                           lblAction.Text = e.Action
                           ' Maximum is set before Value, so a value above the old maximum is
                           ' already in range when assigned.
                           pbProfile.Maximum = e.ProfileProgressMax
                           pbProfile.Value = e.ProfileProgress
                           pbAction.Maximum = e.ActionProgressMax
                           pbAction.Value = e.ActionProgress
                       End Sub)
    End Sub

    Private Sub butClose_Click(sender As Object, e As EventArgs) Handles butClose.Click
        Me.Close()
    End Sub

End Class
