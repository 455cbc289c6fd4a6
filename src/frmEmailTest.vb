Imports System.Net.Mail
Imports Valtatia.OAuth2.Core

''' <summary>
''' Sends a test message with the e-mail settings being edited, before they are saved.
''' </summary>
Public Class frmEmailTest
    Inherits System.Windows.Forms.Form

    Public Property ConnectionString As String
    ''' <summary>
    ''' The unsaved settings to send with.
    ''' </summary>
    Public Property Config As ConfigContainerSmtp
    Public Property KeyStore As OAuth2KeyStore

    Private Async Sub butSend_Click(sender As Object, e As EventArgs) Handles butSend.Click
        Dim lstRecipients = EmailProcessor.ParseEmailAddresses(txtRecipients.Text)
        If lstRecipients Is Nothing OrElse lstRecipients.Count = 0 Then
            MessageBox.Show(Me, "Please enter one or more valid e-mail addresses.", "Send Test Email", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Me.Enabled = False
        lblResult.ForeColor = Color.Black
        lblResult.Text = "Sending..."
        Try
            Using mmMessage As New MailMessage()
                lstRecipients.ForEach(AddressOf mmMessage.To.Add)
                mmMessage.Subject = "Test email"
                mmMessage.Body = $"This is a test email sent with the {Config.SMTPAuthMethod} method at {DateTime.Now}."
                Await EmailProcessor.SendAsync(ConnectionString, mmMessage, Config, KeyStore)
            End Using
            lblResult.ForeColor = Color.Green
            lblResult.Text = $"The test email was sent to {String.Join("; ", lstRecipients)}."
        Catch ex As Exception
            ' Shows the innermost cause too, e.g. the refused connection behind "Failure sending mail".
            lblResult.ForeColor = Color.Red
            lblResult.Text = $"Sending failed.{vbNewLine}{ex.GetType().Name}: {ex.Message}" & If(ex.GetBaseException() Is ex, String.Empty, $"{vbNewLine}{ex.GetBaseException().Message}")
        Finally
            Me.Enabled = True
        End Try
    End Sub

End Class
