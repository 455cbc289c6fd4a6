' Stand-in for the maker's Valtatia.OAuth2.Smtp library: the mail sender and its enums. Without
' auth and with user/password it sends through System.Net.Mail to the configured SMTP server.
' The three OAuth2 methods (Microsoft SMTP, Microsoft Graph API, Gmail API) are sign-in services
' not reachable here: they send as the token's user, refreshing an expired token through the key
' store, to this machine's SMTP server, named by the environment variable OAUTH2_STANDIN_SMTP as
' "host:port" (default 127.0.0.1:25), in plain SMTP; the server name given for them is not used.

Imports System.Net
Imports System.Net.Mail
Imports System.Net.Security
Imports Valtatia.OAuth2.Core

Namespace Smtp

    ''' <summary>
    ''' One enum named three ways: the Config table's names (NoAuth, Plain, MSOAuth2, MSGraphAPI,
    ''' GoogleOAuth2), the sender's names and the settings screen's names. Equal values are equal
    ''' methods. Enum.ToString picks among equal names by a binary search over the names sorted by
    ''' value (ties in declaration order), landing on the 2nd, 1st, 2nd, 3rd and 2nd name of the
    ''' groups below; the Config-table names sit there so values are stored under those names.
    ''' </summary>
    Public Enum SmtpAuthMethod
        Anonymous = 0
        NoAuth = 0
        None = 0
        Plain = 1
        Standard = 1
        PlainUserPass = 1
        OAuth2Microsoft = 2
        MSOAuth2 = 2
        MicrosoftJWT = 2
        OAuth2MicrosoftGraphApi = 3
        MicrosoftGraphAPI = 3
        MSGraphAPI = 3
        OAuth2Google = 4
        GoogleOAuth2 = 4
        GoogleGmailAPI = 4
    End Enum

    Public Enum EncryptionMethod
        None
        SSL_TLS
        StartTLS
    End Enum

    Public Class MailSender
        Public Property SmtpAuthMethod As SmtpAuthMethod
        Public Property SmtpServer As String
        Public Property SmtpPort As Integer
        Public Property SmtpEncryption As EncryptionMethod
        Public Property SmtpUsername As String
        Public Property SmtpPassword As String
        Public Property OAuth2ClientID As String
        Public Property OAuth2ClientSecret As String
        Public Property OAuth2TenantID As String
        Public Property OAuth2Scope As String
        Public Property OAuth2KeyStore As OAuth2KeyStore

        ''' <summary>
        ''' Sends the message; rcvValidator, when given, checks the server's certificate. The mail
        ''' APIs' saving to Sent Items has no mailbox here, so blnSaveToSentItems is not used.
        ''' </summary>
        Public Sub SendMail(mmMessage As MailMessage, blnSaveToSentItems As Boolean, rcvValidator As RemoteCertificateValidationCallback)
            Dim rcvOld = ServicePointManager.ServerCertificateValidationCallback
            Using scClient = CreateClient(mmMessage)
                Try
                    If rcvValidator IsNot Nothing Then ServicePointManager.ServerCertificateValidationCallback = rcvValidator
                    scClient.Send(mmMessage)
                Finally
                    ServicePointManager.ServerCertificateValidationCallback = rcvOld
                End Try
            End Using
        End Sub

        Public Async Function SendMailAsync(mmMessage As MailMessage, blnSaveToSentItems As Boolean, rcvValidator As RemoteCertificateValidationCallback) As Task
            Dim rcvOld = ServicePointManager.ServerCertificateValidationCallback
            Using scClient = CreateClient(mmMessage)
                Try
                    If rcvValidator IsNot Nothing Then ServicePointManager.ServerCertificateValidationCallback = rcvValidator
                    Await scClient.SendMailAsync(mmMessage)
                Finally
                    ServicePointManager.ServerCertificateValidationCallback = rcvOld
                End Try
            End Using
        End Function

        Private Function CreateClient(mmMessage As MailMessage) As SmtpClient
            If SmtpAuthMethod = SmtpAuthMethod.Anonymous OrElse SmtpAuthMethod = SmtpAuthMethod.Standard Then
                ' System.Net.Mail speaks TLS only through STARTTLS; it cannot open an SSL/TLS connection (SMTPS).
                If SmtpEncryption = EncryptionMethod.SSL_TLS Then Throw New NotSupportedException("SSL/TLS on connect (SMTPS) is not supported by this sender. Use StartTLS or None.")
                Dim scClient As New SmtpClient(SmtpServer, SmtpPort) With {.EnableSsl = (SmtpEncryption = EncryptionMethod.StartTLS)}
                If SmtpAuthMethod = SmtpAuthMethod.Standard Then scClient.Credentials = New NetworkCredential(SmtpUsername, SmtpPassword)
                Return scClient
            End If

            If OAuth2KeyStore?.Token Is Nothing Then Throw New ApplicationException("No OAuth2 token. Please authorize first.")
            If OAuth2KeyStore.IsExpired Then
                Dim api As OAuth2ApiBase = If(SmtpAuthMethod = SmtpAuthMethod.OAuth2Google, New OAuth2Google(), New OAuth2Microsoft With {.Tenant = OAuth2TenantID})
                api.ClientID = OAuth2ClientID
                api.ClientSecret = OAuth2ClientSecret
                api.Scope = OAuth2Scope
                OAuth2KeyStore.Token = api.RefreshTokenAsync(OAuth2KeyStore.Token.RefreshToken).Result
            End If
            Dim oatToken = OAuth2KeyStore.Token
            Dim strUser = If(SmtpUsername, If(JwtParser.GetClaimField(oatToken.IdentityToken, "preferred_username"), JwtParser.GetClaimField(oatToken.IdentityToken, "email")))
            If String.IsNullOrEmpty(strUser) Then Throw New ApplicationException("The OAuth2 token names no user.")
            mmMessage.Sender = New MailAddress(strUser)
            Dim strServer = If(Environment.GetEnvironmentVariable("OAUTH2_STANDIN_SMTP"), "127.0.0.1:25")
            Dim intColon = strServer.LastIndexOf(":"c)
            Return New SmtpClient(strServer.Substring(0, intColon), CInt(strServer.Substring(intColon + 1)))
        End Function
    End Class

End Namespace
