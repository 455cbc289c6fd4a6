' Stand-in for the maker's Valtatia.OAuth2.Desktop library: the desktop sign-in that the real one
' runs in a WebView2 browser window against the Microsoft or Google sign-in page. Those pages are
' not reachable here, so a small dialog asks for the account to sign in as and hands back an
' authorization code for it, which the stand-in APIs in Core exchange for locally issued tokens.

Imports System.Drawing
Imports System.Windows.Forms
Imports Valtatia.OAuth2.Core

Namespace Desktop

    Public Class OAuth2AuthorizeResponse
        Public Property Code As String
    End Class

    Public Class OAuth2DesktopAuth

        ''' <summary>
        ''' The stand-in's sign-in dialog needs no WebView2, so it is always available.
        ''' </summary>
        Public Shared Function IsWebView2Installed() As Boolean
            Return True
        End Function

        Public Shared Function ShowWebView2Download(owner As IWin32Window) As Boolean
            Return IsWebView2Installed()
        End Function

        ''' <summary>
        ''' Asks for the account to sign in as; Nothing when cancelled or left empty. The dialog
        ''' always asks, so blnForceLogin needs no handling.
        ''' </summary>
        Public Function Authorize(api As OAuth2ApiBase, owner As IWin32Window, blnForceLogin As Boolean) As OAuth2AuthorizeResponse
            Using frm As New Form With {.Text = $"Sign in ({api.GetType().Name})", .FormBorderStyle = FormBorderStyle.FixedDialog, .StartPosition = FormStartPosition.CenterParent,
                                        .ClientSize = New Size(330, 80), .MinimizeBox = False, .MaximizeBox = False, .ShowInTaskbar = False},
                  txtUser As New TextBox With {.Name = "txtUser", .Location = New Point(100, 12), .Width = 218},
                  butOk As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(162, 45)},
                  butCancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Location = New Point(243, 45)}
                frm.Controls.AddRange({New Label With {.Text = "E-mail address:", .Location = New Point(10, 15), .AutoSize = True}, txtUser, butOk, butCancel})
                frm.AcceptButton = butOk
                frm.CancelButton = butCancel
                If frm.ShowDialog(owner) <> DialogResult.OK OrElse txtUser.Text.Trim() = String.Empty Then Return Nothing
                Return New OAuth2AuthorizeResponse With {.Code = JwtParser.Base64UrlEncode(Encoding.UTF8.GetBytes(txtUser.Text.Trim()))}
            End Using
        End Function
    End Class

End Namespace
