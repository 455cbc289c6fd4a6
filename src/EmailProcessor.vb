Imports Valtatia.OAuth2.Core
Imports Valtatia.OAuth2.Desktop
Imports Valtatia.OAuth2.Smtp
Imports Valtatia.Logging
Imports System.Net.Mail
Imports System.Threading.Tasks
Imports System.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.Text.RegularExpressions
Imports System.Windows.Forms

''' <summary>
''' Processes email sending with support for multiple authentication methods including OAuth2.
''' </summary>
Public NotInheritable Class EmailProcessor
    ''' <summary>
    ''' Tag passed to the logger by CertificateBypassValidator, so bypassed certificate warnings can
    ''' be told apart from other log entries.
    ''' </summary>
    Private Const LOG_TAG As String = "EmailProcessor"

    ''' <summary>
    ''' Settings for the SMTP-based Microsoft OAuth2 method. Server, port and encryption are fixed
    ''' here, so GetMailSender ignores the SMTP server, port and encryption stored in the
    ''' configuration for this method.
    ''' </summary>
    Private Const MICROSOFT_SMTP_OAUTH2_CLIENT_ID As String = "YOUR_MICROSOFT_CLIENT_ID"
    Private Const MICROSOFT_SMTP_OAUTH2_CLIENT_SECRET As String = Nothing
    Private Const MICROSOFT_SMTP_OAUTH2_REDIRECT_URI As String = "myapp://plantcontrolsystem"
    Private Const MICROSOFT_SMTP_OAUTH2_SCOPE As String = "https://outlook.office.com/SMTP.Send offline_access openid profile email"
    Private Const MICROSOFT_SMTP_OAUTH2_TENANT_ID As String = "common"
    Private Const MICROSOFT_SMTP_OAUTH2_SERVER As String = "smtp.office365.com"
    Private Const MICROSOFT_SMTP_OAUTH2_PORT As Integer = 587
    Private Const MICROSOFT_SMTP_OAUTH2_ENCRYPTION As EncryptionMethod = EncryptionMethod.STARTTLS

    ''' <summary>
    ''' Settings for the Graph API Microsoft method. There is no server, port or encryption here
    ''' because GetMailSender gives that sender none.
    ''' </summary>
    Private Const MICROSOFT_GRAPHAPI_OAUTH2_CLIENT_ID As String = "YOUR_MICROSOFT_CLIENT_ID"
    Private Const MICROSOFT_GRAPHAPI_OAUTH2_CLIENT_SECRET As String = Nothing
    Private Const MICROSOFT_GRAPHAPI_OAUTH2_REDIRECT_URI As String = "myapp://plantcontrolsystem"
    Private Const MICROSOFT_GRAPHAPI_OAUTH2_SCOPE As String = "Mail.Send Mail.ReadWrite offline_access openid profile email"
    Private Const MICROSOFT_GRAPHAPI_OAUTH2_TENANT_ID As String = "common"

    ''' <summary>
    ''' Settings for the Google OAuth2 method. GetOAuthApi uses all four of these, but GetMailSender
    ''' copies only the client ID and secret into the sender.
    ''' </summary>
    Private Const GOOGLE_OAUTH2_CLIENT_ID As String = "YOUR_GOOGLE_CLIENT_ID"
    Private Const GOOGLE_OAUTH2_CLIENT_SECRET As String = "YOUR_GOOGLE_CLIENT_SECRET"
    Private Const GOOGLE_OAUTH2_REDIRECT_URI As String = "http://127.0.0.1/"
    Private Const GOOGLE_OAUTH2_SCOPE As String = "https://www.googleapis.com/auth/gmail.compose openid profile email"

    ''' <summary>
    ''' Accepts either a bare address or an optional display name followed by an address, with
    ''' optional angle brackets around the address. The domain must end in a dot and at least two
    ''' letters. The brackets are not required to pair up, so GetEmailIfValid still passes every
    ''' match through the MailAddress constructor.
    ''' </summary>
    Private Shared ReadOnly _emailRegex As New Regex("^(?:([^<]*?)\s*<?)?([a-zA-Z0-9._%+-]+@[a-zA-Z0-9.-]+\.[a-zA-Z]{2,})>?$", RegexOptions.Compiled)

    ''' <summary>
    ''' The private constructor blocks instantiation, so the class is used only through its shared
    ''' members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Sends an email using the configured SMTP authentication method.
    ''' </summary>
    ''' <param name="connectionString">Database connection string for loading config and token storage.</param>
    ''' <param name="message">The composed email message to send.</param>
    ''' <param name="config">Optional SMTP config override. If Nothing, loads from 'Config' table.</param>
    ''' <param name="keyStore">Optional key store override. If Nothing, uses database-backed key store.</param>
    Public Shared Sub Send(connectionString As String, message As MailMessage, Optional config As ConfigContainerSmtp = Nothing, Optional keyStore As OAuth2KeyStore = Nothing)
        ' The configuration is read from the database only when the caller gives none. The
        ' connection string is still needed afterwards to build the default key store.
        config = If(config, ConfigContainerSmtp.Load(connectionString))

        ' This is Nothing for Anonymous and Standard. GetMailSender reads the api object only in
        ' the three OAuth2 cases, so those methods never touch it.
        Dim authApi = GetOAuthApi(config.SMTPAuthMethod)
        ' For Anonymous and Standard, GetKeyStore returns Nothing, and the token check below is
        ' skipped.
        keyStore = If(keyStore, GetKeyStore(config.SMTPAuthMethod, connectionString))

        ' This check must run before GetMailSender, because the OAuth2Microsoft case dereferences
        ' keyStore.Token to find the SMTP username. A key store passed in by the caller is checked
        ' the same way, whatever the auth method.
        If keyStore IsNot Nothing AndAlso keyStore.Token Is Nothing Then
            Throw New ApplicationException("No token found in key store. Please authorize first.")
        End If

        Dim mailSender = GetMailSender(config, authApi, keyStore)
        ' Sender and From are always overwritten with the configured address, replacing any value
        ' the caller set. If the configured address is malformed, the MailAddress constructor
        ' throws here, before anything is sent.
        message.Sender = New MailAddress(config.SMTPEmailFrom)
        message.From = New MailAddress(config.SMTPEmailFrom)

        ' When bypass is on, the callback accepts every server certificate and only logs the
        ' errors it skips.
        If (config.SMTPBypassSslErrors) Then
            mailSender.SendMail(message, False, AddressOf CertificateBypassValidator)
        Else
            mailSender.SendMail(message, False, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Claims are tried in a fixed order: preferred_username from the identity token, then upn from
    ''' the access token, then email from the identity token. The first non-empty value wins. If all
    ''' three are empty, the empty or Nothing result is returned as is.
    ''' </summary>
    Public Shared Function TryGetUsernameFromToken(token As OAuth2Token) As String
        Dim username = JwtParser.GetClaimField(token.IdentityToken, "preferred_username")
        If String.IsNullOrEmpty(username) Then
            username = JwtParser.GetClaimField(token.AccessToken, "upn") ' Azure AD v1-style token
        End If
        If String.IsNullOrEmpty(username) Then
            username = JwtParser.GetClaimField(token.IdentityToken, "email")
        End If
        Return username
    End Function

    ''' <summary>
    ''' Both Microsoft methods map to the same key, so they read and write one shared token row. The
    ''' token is kept in the Config table, in the row whose fldConfigKey matches the chosen key,
    ''' with the value in fldConfigValue. Any other method gets Nothing, which Send treats as "no
    ''' token needed".
    ''' </summary>
    Public Shared Function GetKeyStore(authMethod As SmtpAuthMethod, connectionString As String) As OAuth2KeyStore
        Dim oauth2Key As String
        Select Case authMethod
            Case SmtpAuthMethod.OAuth2Microsoft
                oauth2Key = "SMTPMicrosoftOAuth2Token"
            Case SmtpAuthMethod.OAuth2MicrosoftGraphApi
                oauth2Key = "SMTPMicrosoftOAuth2Token"
            Case SmtpAuthMethod.OAuth2Google
                oauth2Key = "SMTPGoogleOAuth2Token"
            Case Else
                Return Nothing
        End Select
        Return New OAuth2KeyStoreDatabase(connectionString, "Config", "fldConfigKey", oauth2Key, "fldConfigValue")
    End Function

    ''' <summary>
    ''' Splits on delimiters that sit outside double quotes, so a quoted display name may contain a
    ''' comma or semicolon. For example, a quoted "Last, First" name with a bracketed address, then
    ''' a semicolon and a second address, yields two entries. If any one entry is invalid, the
    ''' result is Nothing rather than a partial list. Empty or whitespace input gives an empty list,
    ''' and Nothing input throws on Length.
    ''' </summary>
    Public Shared Function ParseEmailAddresses(addresses As String, Optional delimiterChars() As Char = Nothing) As List(Of MailAddress)
        Dim emailAddresses As New List(Of MailAddress)
        Dim currentAddress As New Text.StringBuilder()
        Dim insideQuotes As Boolean = False

        ' An empty delimiter array is treated like Nothing, so splitting falls back to semicolon
        ' and comma.
        If delimiterChars Is Nothing OrElse delimiterChars.Length = 0 Then
            delimiterChars = {";"c, ","c}
        End If

        For i As Integer = 0 To addresses.Length - 1
            Dim c As Char = addresses(i)

            ' The quote is kept in the text so MailAddress still sees a quoted display name. An
            ' unbalanced quote makes the rest of the string one entry.
            If c = ControlChars.Quote Then
                insideQuotes = Not insideQuotes
                currentAddress.Append(c)

            ElseIf delimiterChars.Contains(c) AndAlso Not insideQuotes Then
                Dim trimmedAddress As String = currentAddress.ToString.Trim()

                ' An empty entry, as between two delimiters, is skipped like a trailing one.
                If Not String.IsNullOrEmpty(trimmedAddress) Then
                    Dim validEmail As MailAddress = GetEmailIfValid(trimmedAddress)
                    ' A single invalid entry rejects the whole input, so callers can tell a bad
                    ' list apart from an empty one.
                    If validEmail Is Nothing Then Return Nothing

                    emailAddresses.Add(validEmail)
                End If
                ' The buffer is cleared even for a skipped empty entry, so the next entry starts
                ' clean.
                currentAddress.Clear()


            Else
                currentAddress.Append(c)
            End If
        Next

        ' Add the final address if any
        If Not String.IsNullOrEmpty(currentAddress.ToString.Trim()) Then
            ' The last entry has no trailing delimiter and is validated here with the same
            ' all-or-nothing rule.
            Dim validEmail As MailAddress = GetEmailIfValid(currentAddress.ToString.Trim())
            If validEmail Is Nothing Then Return Nothing

            emailAddresses.Add(validEmail)
        End If

        Return emailAddresses
    End Function


    ''' <summary>
    ''' Builds a fresh api object from the constants for each call. Non-OAuth2 methods get Nothing.
    ''' </summary>
    Private Shared Function GetOAuthApi(authMethod As SmtpAuthMethod) As OAuth2ApiBase
        Select Case authMethod
            Case SmtpAuthMethod.OAuth2Microsoft
                Return New OAuth2Microsoft With {.ClientID = MICROSOFT_SMTP_OAUTH2_CLIENT_ID, .ClientSecret = MICROSOFT_SMTP_OAUTH2_CLIENT_SECRET, .RedirectUri = MICROSOFT_SMTP_OAUTH2_REDIRECT_URI, .Scope = MICROSOFT_SMTP_OAUTH2_SCOPE, .Tenant = MICROSOFT_SMTP_OAUTH2_TENANT_ID}
            Case SmtpAuthMethod.OAuth2MicrosoftGraphApi
                Return New OAuth2Microsoft With {.ClientID = MICROSOFT_GRAPHAPI_OAUTH2_CLIENT_ID, .ClientSecret = MICROSOFT_GRAPHAPI_OAUTH2_CLIENT_SECRET, .RedirectUri = MICROSOFT_GRAPHAPI_OAUTH2_REDIRECT_URI, .Scope = MICROSOFT_GRAPHAPI_OAUTH2_SCOPE, .Tenant = MICROSOFT_GRAPHAPI_OAUTH2_TENANT_ID}
            Case SmtpAuthMethod.OAuth2Google
                Return New OAuth2Google With {.ClientID = GOOGLE_OAUTH2_CLIENT_ID, .ClientSecret = GOOGLE_OAUTH2_CLIENT_SECRET, .RedirectUri = GOOGLE_OAUTH2_REDIRECT_URI, .Scope = GOOGLE_OAUTH2_SCOPE}
            Case Else
                Return Nothing
        End Select
    End Function


    ''' <summary>
    ''' Anonymous and Standard take their server, port and encryption from the configuration.
    ''' OAuth2Microsoft uses the fixed constants and takes its username from the stored token. The
    ''' Graph API and Google cases set no server, port or username. A method outside these five
    ''' raises an ApplicationException.
    ''' </summary>
    Private Shared Function GetMailSender(config As ConfigContainerSmtp, api As OAuth2ApiBase, keyStore As OAuth2KeyStore) As MailSender
        Select Case config.SMTPAuthMethod
            Case SmtpAuthMethod.Anonymous
                Return New MailSender With {
                    .SmtpAuthMethod = SmtpAuthMethod.Anonymous,
                    .SmtpServer = config.SMTPServer,
                    .SmtpPort = config.SMTPPort,
                    .SmtpEncryption = config.SMTPEncryptionMethod
                }

            Case SmtpAuthMethod.Standard
                Return New MailSender With {
                    .SmtpAuthMethod = SmtpAuthMethod.Standard,
                    .SmtpServer = config.SMTPServer,
                    .SmtpPort = config.SMTPPort,
                    .SmtpEncryption = config.SMTPEncryptionMethod,
                    .SmtpUsername = config.SMTPUser,
                    .SmtpPassword = config.SMTPPassword
                }

            Case SmtpAuthMethod.OAuth2Microsoft
                Return New MailSender With {
                    .OAuth2ClientID = api.ClientID,
                    .OAuth2ClientSecret = api.ClientSecret,
                    .OAuth2TenantID = TryCast(api, OAuth2Microsoft)?.Tenant,
                    .OAuth2Scope = api.Scope,
                    .OAuth2KeyStore = keyStore,
                    .SmtpAuthMethod = SmtpAuthMethod.OAuth2Microsoft,
                    .SmtpServer = MICROSOFT_SMTP_OAUTH2_SERVER,
                    .SmtpPort = MICROSOFT_SMTP_OAUTH2_PORT,
                    .SmtpEncryption = MICROSOFT_SMTP_OAUTH2_ENCRYPTION,
                    .SmtpUsername = TryGetUsernameFromToken(keyStore.Token)
                }
            Case SmtpAuthMethod.OAuth2MicrosoftGraphApi
                Return New MailSender With {
                    .OAuth2ClientID = api.ClientID,
                    .OAuth2ClientSecret = api.ClientSecret,
                    .OAuth2TenantID = TryCast(api, OAuth2Microsoft)?.Tenant,
                    .OAuth2Scope = api.Scope,
                    .OAuth2KeyStore = keyStore,
                    .SmtpAuthMethod = SmtpAuthMethod.OAuth2MicrosoftGraphApi
                }

            Case SmtpAuthMethod.OAuth2Google
                Return New MailSender With {
                    .OAuth2ClientID = api.ClientID,
                    .OAuth2ClientSecret = api.ClientSecret,
                    .OAuth2KeyStore = keyStore,
                    .SmtpAuthMethod = SmtpAuthMethod.OAuth2Google
                }

            Case Else
                Throw New ApplicationException("Selected SMTP auth method is not supported. Check your EmailAuthMethod setting.")
        End Select
    End Function

    ''' <summary>
    ''' Returns True for every certificate, so validation never fails. A warning with the policy
    ''' errors, subject and issuer is logged only when errors were present, and a missing
    ''' certificate is logged as "&lt;null&gt;".
    ''' </summary>
    Private Shared Function CertificateBypassValidator(sender As Object, certificate As X509Certificate, chain As X509Chain, sslPolicyErrors As SslPolicyErrors) As Boolean
        If sslPolicyErrors <> SslPolicyErrors.None Then
            Log.LogWarning(LOG_TAG, $"Bypassed SSL error(s) ""{sslPolicyErrors}"" for certificate subject {If(certificate?.Subject, "<null>")}, issuer {If(certificate?.Issuer, "<null>")}")
        End If
        Return True
    End Function

    ''' <summary>
    ''' Validation runs in two stages: the regex is a quick filter, and the MailAddress constructor
    ''' does the final parse. Any exception from that constructor becomes Nothing instead of
    ''' reaching ParseEmailAddresses.
    ''' </summary>
    Private Shared Function GetEmailIfValid(address As String) As MailAddress

        If Not _emailRegex.IsMatch(address) Then
            Return Nothing
        End If

        Dim addressObj As MailAddress
        Try
            addressObj = New MailAddress(address)
        Catch
            Return Nothing
        End Try

        Return addressObj
    End Function

    ''' <summary>
    ''' Async version of Send.
    ''' </summary>
    Public Shared Async Function SendAsync(connectionString As String, message As MailMessage, Optional config As ConfigContainerSmtp = Nothing, Optional keyStore As OAuth2KeyStore = Nothing) As Task
        ' Follows the same order as Send: load the config, pick the api object and key store,
        ' check the token, then build the sender.
        config = If(config, ConfigContainerSmtp.Load(connectionString))

        Dim authApi = GetOAuthApi(config.SMTPAuthMethod)
        keyStore = If(keyStore, GetKeyStore(config.SMTPAuthMethod, connectionString))

        If keyStore IsNot Nothing AndAlso keyStore.Token Is Nothing Then
            Throw New ApplicationException("No token found in key store. Please authorize first.")
        End If

        Dim mailSender = GetMailSender(config, authApi, keyStore)
        message.Sender = New MailAddress(config.SMTPEmailFrom)
        message.From = New MailAddress(config.SMTPEmailFrom)

        If config.SMTPBypassSslErrors Then
            Await mailSender.SendMailAsync(message, False, AddressOf CertificateBypassValidator)
        Else
            Await mailSender.SendMailAsync(message, False, Nothing)
        End If
    End Function

    ''' <summary>
    ''' Launches the interactive OAuth2 browser flow and saves the resulting token.
    ''' </summary>
    Public Shared Async Function AuthorizeAsync(connectionString As String, authMethod As SmtpAuthMethod, Optional owner As IWin32Window = Nothing, Optional keyStore As OAuth2KeyStore = Nothing) As Task(Of String)
        ' Only the three OAuth2 methods have a browser flow. The others show an error box and
        ' return Nothing without touching the key store.
        If authMethod <> SmtpAuthMethod.OAuth2Microsoft AndAlso authMethod <> SmtpAuthMethod.OAuth2MicrosoftGraphApi AndAlso authMethod <> SmtpAuthMethod.OAuth2Google Then
            MessageBox.Show(owner, "Selected auth method does not require authorization.", "Authorize", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return Nothing
        End If

        Dim authApi = GetOAuthApi(authMethod)
        keyStore = If(keyStore, GetKeyStore(authMethod, connectionString))

        ' The flow goes on only if WebView2 is found or the download prompt returns True.
        ' Otherwise an error is shown and Nothing is returned.
        If Not OAuth2DesktopAuth.IsWebView2Installed() AndAlso Not OAuth2DesktopAuth.ShowWebView2Download(owner) Then
            MessageBox.Show(owner, "WebView2 is required for authentication. Please install WebView2 and try again.", "WebView2 Required", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return Nothing
        End If

        ' The browser flow returns an object holding the authorization code, or Nothing when the
        ' user cancels or it fails.
        Dim response = (New OAuth2DesktopAuth).Authorize(authApi, owner, False)

        If response Is Nothing Then
            MessageBox.Show(owner, "Authorization failed or was cancelled.", "Authorization Failed", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return Nothing
        End If

        ' The code from the browser is exchanged for a token through the same api object, so the
        ' client ID, scope and redirect URI match the request.
        Dim token = Await authApi.GetTokenAsync(response.Code)
        If token Is Nothing Then
            MessageBox.Show(owner, "Token exchange failed.", "Authorization Failed", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return Nothing
        End If

        ' Assigning the token here is where a new token enters the key store. Send and SendAsync
        ' later read keyStore.Token from it. The username is returned so the caller can show which
        ' account was authorized.
        keyStore.Token = token
        Return TryGetUsernameFromToken(token)
    End Function

End Class
