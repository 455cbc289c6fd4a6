Imports System.Net
Imports System.Net.Mail
Imports System.Threading.Tasks
Imports System.Windows.Forms
Imports Valtatia.OAuth2.Core
Imports Valtatia.OAuth2.Desktop
Imports Valtatia.OAuth2.Smtp

''' <summary>
''' Keeps the Google OAuth2 token for the key store in the Config table under one fixed key. The two
''' overrides fill or persist the inherited m_oatToken field, turning the token into JSON text that
''' is stored through DESEncryptString and read back through DESDecryptString.
''' </summary>
Public Class GoogleEmailOAuth2KeyStore
    Inherits OAuth2KeyStore

    ''' <summary>
    ''' Connection string for every read and write; each call opens its own SqlConnection and
    ''' disposes it, so no connection stays open between calls.
    ''' </summary>
    Private m_strConnectionString As String

    Public Sub New(ByVal strConnectionString As String)
        Me.m_strConnectionString = strConnectionString
    End Sub

    ''' <summary>
    ''' An empty stored value sets the token to Nothing instead of trying to deserialize it, so a
    ''' profile that was never authorized or was cleared loads as having no token.
    ''' FileNotFoundException is also treated as no token; SQL, decryption and JSON exceptions
    ''' propagate to the caller.
    ''' </summary>
    Protected Overrides Sub LoadToken()
        Try
            Dim strToken As String = Me.ReadToken()
            If Not String.IsNullOrEmpty(strToken) Then
                Me.m_oatToken = Newtonsoft.Json.JsonConvert.DeserializeObject(Of OAuth2Token)(strToken)
            Else
                Me.m_oatToken = Nothing
            End If
        Catch ex As IO.FileNotFoundException
            Me.m_oatToken = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' A Nothing token is written as an empty string rather than skipping the write, so clearing
    ''' the token overwrites any older value in the database.
    ''' </summary>
    Protected Overrides Sub SaveToken()
        If Me.m_oatToken Is Nothing Then
            Me.WriteToken(String.Empty)
        Else
            Me.WriteToken(Newtonsoft.Json.JsonConvert.SerializeObject(Me.m_oatToken))
        End If
    End Sub

    ''' <summary>
    ''' Returns the decrypted JSON, or an empty string when nothing is stored. When no row has the
    ''' key, ExecuteScalar returns Nothing and CStr keeps it Nothing; the empty check then skips
    ''' decryption.
    ''' </summary>
    Private Function ReadToken() As String
        Dim strTokenBase64 As String

        Using scnLocal As New Data.SqlClient.SqlConnection(Me.m_strConnectionString)
            scnLocal.Open()

            Dim strSQL As String = "SELECT [fldConfigValue] FROM [Config] WHERE [fldConfigKey] = 'SMTPGoogleOAuth2Token'"
            Using cmdLocal As New Data.SqlClient.SqlCommand(strSQL, scnLocal)
                strTokenBase64 = CStr(cmdLocal.ExecuteScalar())
            End Using

            scnLocal.Close()
        End Using

        Dim strTokenPlain As String
        ' Decryption runs only on a non-empty value, so a missing row and an empty column both end
        ' as String.Empty, which LoadToken reads as no token.
        If String.IsNullOrEmpty(strTokenBase64) Then
            strTokenPlain = String.Empty
        Else
            strTokenPlain = Crypto.DESDecryptString(strTokenBase64)
        End If

        Return strTokenPlain
    End Function

    ''' <summary>
    ''' Works as an upsert: it runs the UPDATE first and inserts only when no row was changed. Even
    ''' an empty string goes through DESEncryptString, so a cleared token is stored as whatever that
    ''' call returns for empty input.
    ''' </summary>
    Private Sub WriteToken(ByVal strContent As String)
        Dim strBase64 As String = Crypto.DESEncryptString(strContent)

        Using scnLocal As New Data.SqlClient.SqlConnection(Me.m_strConnectionString)
            scnLocal.Open()

            Dim intRowCount As Integer
            Dim strSQL As String = "UPDATE [Config] SET [fldConfigValue] = @Token WHERE [fldConfigKey] = 'SMTPGoogleOAuth2Token'"
            Using cmdLocal As New Data.SqlClient.SqlCommand(strSQL, scnLocal)
                cmdLocal.Parameters.Add("@Token", Data.SqlDbType.NVarChar).Value = strBase64
                intRowCount = cmdLocal.ExecuteNonQuery()
            End Using

            ' Zero affected rows means the key row does not exist yet. The insert also fills the
            ' description column, which the UPDATE leaves untouched.
            If intRowCount = 0 Then
                strSQL = "INSERT INTO [Config] ([fldConfigKey], [fldConfigValue], [ConfigDescription]) VALUES ('SMTPGoogleOAuth2Token', @Token, '(String) SMTP Google OAuth2 token blob used for sending e-mails')"
                Using cmdLocal As New Data.SqlClient.SqlCommand(strSQL, scnLocal)
                    cmdLocal.Parameters.Add("@Token", Data.SqlDbType.NVarChar).Value = strBase64
                    cmdLocal.ExecuteNonQuery()
                End Using
            End If

            scnLocal.Close()
        End Using
    End Sub
End Class

''' <summary>
''' Sends a message with the auth method set in a profile's configuration, and runs the interactive
''' OAuth2 sign-in that stores a token for later sends. The Microsoft and Google provider objects
''' are created once and shared by every profile and call.
''' </summary>
Public Class Mail

    Private Const MICROSOFT_OAUTH2_CLIENT_ID As String = "YOUR_MICROSOFT_CLIENT_ID"
    Private Const MICROSOFT_OAUTH2_REDIRECT_URI As String = "myapp://pcsserviceauth"
    Private Const MICROSOFT_OAUTH2_SCOPE As String = "https://outlook.office.com/SMTP.Send offline_access"
    Private Const MICROSOFT_OAUTH2_TENANT_ID As String = "common"

    Private Const GOOGLE_OAUTH2_CLIENT_ID As String = "YOUR_GOOGLE_CLIENT_ID"
    Private Const GOOGLE_OAUTH2_CLIENT_SECRET As String = "YOUR_GOOGLE_CLIENT_SECRET"
    Private Const GOOGLE_OAUTH2_REDIRECT_URI As String = "http://127.0.0.1/"
    Private Const GOOGLE_OAUTH2_SCOPE As String = "https://www.googleapis.com/auth/gmail.send openid profile email"

    Private Shared _MicrosoftOAuth2 As OAuth2Microsoft
    Private Shared ReadOnly Property MicrosoftOAuth2 As OAuth2Microsoft
        Get
            Return _MicrosoftOAuth2
        End Get
    End Property

    Private Shared _GoogleOAuth2 As OAuth2Google
    Private Shared ReadOnly Property GoogleOAuth2 As OAuth2Google
        Get
            Return _GoogleOAuth2
        End Get
    End Property

    ''' <summary>
    ''' The shared constructor runs once, before Mail is first used, so both provider objects exist
    ''' before SendAsync or AuthorizeInteractiveAsync reads them.
    ''' </summary>
    Shared Sub New()
        Mail._MicrosoftOAuth2 = New OAuth2Microsoft With {
            .ClientID = Mail.MICROSOFT_OAUTH2_CLIENT_ID,
            .RedirectUri = Mail.MICROSOFT_OAUTH2_REDIRECT_URI,
            .Scope = Mail.MICROSOFT_OAUTH2_SCOPE,
            .Tenant = Mail.MICROSOFT_OAUTH2_TENANT_ID
        }
        Mail._GoogleOAuth2 = New OAuth2Google With {
            .ClientID = Mail.GOOGLE_OAUTH2_CLIENT_ID,
            .ClientSecret = Mail.GOOGLE_OAUTH2_CLIENT_SECRET,
            .RedirectUri = Mail.GOOGLE_OAUTH2_REDIRECT_URI,
            .Scope = Mail.GOOGLE_OAUTH2_SCOPE
        }
    End Sub

    ''' <summary>
    ''' The From address is always replaced with the configured sender, whatever the caller set. The
    ''' method name is lower-cased before matching, so case does not matter. For example, "MsOAuth2"
    ''' becomes "msoauth2" and takes the XOAuth2 branch, while an empty setting is treated as
    ''' "plain".
    ''' </summary>
    Public Shared Async Function SendAsync(ByVal spProfile As ServiceProfile, ByVal mmMessage As System.Net.Mail.MailMessage) As Task
        mmMessage.From = New System.Net.Mail.MailAddress(spProfile.Config.SMTPEmailFrom)

        Dim strAccessToken As String

        Select Case spProfile.Config.SMTPAuthMethod.ToLower
            Case String.Empty, "plain"
                ' A true StartTLS flag forces StartTls; otherwise Auto is passed. The stored
                ' password is encrypted and is decrypted only when it is non-empty, so an empty
                ' setting is sent as an empty password.
                Dim scSmtp As New ExtendedSmtpClient(spProfile.Config.SMTPServer, spProfile.Config.SMTPPort) With {
                    .Encryption = If(spProfile.Config.SMTPStartTLS, EncryptionMethod.StartTls, EncryptionMethod.Auto),
                    .AuthProvider = New SmtpAuthProviderUserPass(spProfile.Config.SMTPUser, If(Not String.IsNullOrEmpty(spProfile.Config.SMTPPassword), Crypto.DESDecryptString(spProfile.Config.SMTPPassword), String.Empty))
                }
                Await scSmtp.SendAsync(mmMessage)
                ' Exit Function ends the send here. The OAuth2 branches reach End Select instead,
                ' which has the same effect.
                Exit Function

            Case "noauth"
                Dim scSmtp As New ExtendedSmtpClient(spProfile.Config.SMTPServer, spProfile.Config.SMTPPort) With {
                    .Encryption = If(spProfile.Config.SMTPStartTLS, EncryptionMethod.StartTls, EncryptionMethod.Auto),
                    .AuthProvider = New SmtpAuthProviderNoAuth()
                }
                Await scSmtp.SendAsync(mmMessage)
                Exit Function

            Case "msoauth2"
                ' The access token is obtained, and refreshed if it has expired, before the client
                ' is built. Any failure to get a token therefore throws before a connection is
                ' attempted.
                strAccessToken = Await Mail.OAuth2GetAccessToken(Mail.MicrosoftOAuth2, spProfile.MsOAuthKeyStore)

                Dim scSmtpXOAuth2 As New ExtendedSmtpClient(spProfile.Config.SMTPServer, spProfile.Config.SMTPPort) With {
                    .Encryption = If(spProfile.Config.SMTPStartTLS, EncryptionMethod.StartTls, EncryptionMethod.Auto),
                    .AuthProvider = New SmtpAuthProviderXOAuth2(spProfile.Config.SMTPUser, strAccessToken)
                }
                Await scSmtpXOAuth2.SendAsync(mmMessage)

            Case "googleoauth2"
                strAccessToken = Await Mail.OAuth2GetAccessToken(Mail.GoogleOAuth2, spProfile.GoogleOAuthKeyStore)

                ' The Google path does not use the server, port or StartTLS settings. The message
                ' and bearer token go to MailServiceGoogle instead.
                Await MailServiceGoogle.SendMailAsync(mmMessage, strAccessToken)

            ' An unknown method throws before anything is sent.
            Case Else
                Throw New ApplicationException("Invalid value for config 'SMTPAuthMethod' in PCS database.")
        End Select
    End Function

    ''' <summary>
    ''' Development variant: the sender, host and port come from application settings instead of the
    ''' profile. Only the StartTLS flag is read from the profile, and no AuthProvider is assigned.
    ''' </summary>
    Public Shared Async Function DevSendAsync(ByVal spProfile As ServiceProfile, ByVal mmMessage As MailMessage) As Task
        mmMessage.From = New MailAddress(My.Settings.DefaultSmtpUserDev)

        Dim scSmtp As New ExtendedSmtpClient(My.Settings.DefaultSmtpHostDev, My.Settings.DefaultSmtpPortDev) With {
                .Encryption = If(spProfile.Config.SMTPStartTLS, EncryptionMethod.StartTls, EncryptionMethod.Auto)
            }
        Await scSmtp.SendAsync(mmMessage)
    End Function

    ''' <summary>
    ''' Reloads the profile configuration from the settings entry's PCS connection, so the choice of
    ''' method reflects the current database value. It matches the same method names as SendAsync,
    ''' runs the browser sign-in, exchanges the returned code for a token and assigns it to the
    ''' chosen key store. Exceptions from the code exchange are not caught here.
    ''' </summary>
    Public Shared Async Function AuthorizeInteractiveAsync(seCurrentProfile As SettingsEntry, fOwner As Form) As Task

        Dim cncProfile As ConfigContainer = ConfigContainer.LoadShared(seCurrentProfile.SQLConnectionPCS)
        Dim spProfile As New ServiceProfile(seCurrentProfile, cncProfile)

        Dim oabOAuth As OAuth2ApiBase
        Dim oksKeyStore As OAuth2KeyStore
        Select Case spProfile.Config.SMTPAuthMethod.ToLower
            ' Methods without OAuth2 need no sign-in, so the user is only warned.
            Case String.Empty, "plain", "noauth"
                MessageBox.Show(fOwner, "OAuth2 authorization is not required for the current SMTP auth method.", "OAuth2 Authorize", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Function
            Case "msoauth2"
                oabOAuth = Mail.MicrosoftOAuth2
                oksKeyStore = spProfile.MsOAuthKeyStore
            Case "googleoauth2"
                oabOAuth = Mail.GoogleOAuth2
                oksKeyStore = spProfile.GoogleOAuthKeyStore
            Case Else
                MessageBox.Show(fOwner, "Selected SMTP auth method is not known. Check your PCS SMTPAuthMethod setting.", "OAuth2 Authorize", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Function
        End Select

        ' AndAlso evaluates the right side only when WebView2 is missing. The download prompt
        ' therefore appears only then, and the flow stops if the prompt returns False.
        If (Not OAuth2DesktopAuth.IsWebView2Installed) AndAlso (Not OAuth2DesktopAuth.ShowWebView2Download(fOwner)) Then
            MessageBox.Show(fOwner, "OAuth2 authorization cancelled", "OAuth2 Authorize", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Function
        End If

        ' Create a new OAuth2DesktopAuth object
        Dim oa2Authorize As OAuth2AuthorizeResponse = (New OAuth2DesktopAuth).Authorize(oabOAuth, fOwner, False)
        ' A Nothing response ends the flow before the key store is touched, so a previously stored
        ' token stays in place.
        If oa2Authorize Is Nothing Then
            MessageBox.Show(fOwner, "OAuth2 authorization failed.", "OAuth2 Authorize", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Function
        End If

        ' If we get a token result, save it in the OAuth keystore
        oksKeyStore.Token = Await oabOAuth.GetTokenAsync(oa2Authorize.Code)

        ' Reaching this line means the exchanged token has already been assigned to the key
        ' store's Token property.
        MessageBox.Show(fOwner, "OAuth2 authorization succeeded. You can now send emails.", "OAuth2 Authorize", MessageBoxButtons.OK, MessageBoxIcon.Information)

    End Function

    ''' <summary>
    ''' Returns an access token for sending. A missing token throws. An expired token with no
    ''' refresh token also throws. An expired token with a refresh token is refreshed, and the new
    ''' token is assigned back to the store, so the next call finds it current. A token that has not
    ''' expired is returned as is.
    ''' </summary>
    Private Shared Async Function OAuth2GetAccessToken(ByVal oabOAuth As OAuth2ApiBase, ByVal oksKeyStore As OAuth2KeyStore) As Task(Of String)
        ' If there's no token, throw an exception
        If oksKeyStore.Token Is Nothing Then
            Throw New Exception("OAuth2 token is not available in the database. Please perform an OAuth2 authorization before trying to send e-mails.")
        End If

        ' Check if the token has expired
        If oksKeyStore.IsExpired Then
            ' No refresh token to refresh with - throw an exception
            If String.IsNullOrEmpty(oksKeyStore.Token.RefreshToken) Then
                Throw New Exception("OAuth2 token has expired and token refreshing is not possible. Please perform another OAuth2 authorization before trying to send e-mails.")
            Else
                ' The refresh response replaces the whole stored token, not only its access token.
                oksKeyStore.Token = Await oabOAuth.RefreshTokenAsync(oksKeyStore.Token.RefreshToken)
            End If
        End If

        ' This reads the token held in the store at this point, which is the refreshed one
        ' whenever a refresh ran above.
        Return oksKeyStore.Token.AccessToken
    End Function

End Class
