''' <summary>
''' Edits a copy of Profile.Config. OK copies the values back and saves them to the profile's PCS
''' Config table; Cancel leaves Profile.Config as it was.
''' </summary>
Public Class frmConfig

    Private m_ccConfig As New ConfigContainer

    Public Property Profile As ServiceProfile

    Private Sub frmConfig_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Text = "Global Config - " & Profile.Name
        CopyValues(Profile.Config, m_ccConfig)
        pgConfig.SelectedObject = m_ccConfig
    End Sub

    Private Sub butOk_Click(sender As System.Object, e As System.EventArgs) Handles butOk.Click
        CopyValues(m_ccConfig, Profile.Config)
        Try
            Profile.Config.Save(Profile.Settings.SQLConnectionPCS)
        Catch ex As Exception
            ' The dialog stays open so the values are not lost.
            MessageBox.Show(Me, $"There was an error saving the config.{vbNewLine}{vbNewLine}{ex.GetType().Name}: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub butCancel_Click(sender As System.Object, e As System.EventArgs) Handles butCancel.Click
        DialogResult = DialogResult.Cancel
        Close()
    End Sub

    Private Shared Sub CopyValues(ByVal ccFrom As ConfigContainer, ByVal ccTo As ConfigContainer)
        For Each piProperty In GetType(ConfigContainer).GetProperties().Where(Function(pi) pi.CanWrite)
            piProperty.SetValue(ccTo, piProperty.GetValue(ccFrom))
        Next
    End Sub

End Class
