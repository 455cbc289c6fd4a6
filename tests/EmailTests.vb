Imports System.IO
Imports System.Net
Imports System.Net.Mail
Imports System.Net.Sockets
Imports System.Text
Imports Valtatia.OAuth2.Core
Imports Valtatia.OAuth2.Smtp

''' <summary>
''' Uses the shared SQL server collection; only the token and auth-method tests touch a database.
''' </summary>
<Collection("SqlServer")>
Public Class EmailTests
    Private ReadOnly m_ssf As SqlServerFixture

    Public Sub New(ssf As SqlServerFixture)
        m_ssf = ssf
    End Sub

    ''' <summary>
    ''' A one-connection SMTP server on 127.0.0.1 that asks for AUTH LOGIN and returns what the client sent.
    ''' </summary>
    Private Shared Function ReceiveOneSession(tlListener As TcpListener) As Task(Of String)
        ' Runs on a pool thread so the test can send mail while this side answers. The task
        ' completes once the client sends QUIT or closes the connection.
        Return Task.Run(Function()
                            Dim sbReceived As New StringBuilder()
                            ' AutoFlush sends each reply at once, and the CRLF newline matches
                            ' SMTP line endings. Without flushing, the client would keep waiting
                            ' for the greeting.
                            Using tcClient = tlListener.AcceptTcpClient(), srIn As New StreamReader(tcClient.GetStream()), swOut As New StreamWriter(tcClient.GetStream()) With {.AutoFlush = True, .NewLine = vbCrLf}
                                swOut.WriteLine("220 localhost")
                                Dim strLine = srIn.ReadLine()
                                ' Each client line is recorded before it is answered, so the
                                ' returned text holds the commands in the order sent.
                                Do Until strLine Is Nothing OrElse strLine = "QUIT"
                                    sbReceived.AppendLine(strLine)
                                    If strLine.StartsWith("EHLO") Then
                                        ' This is a two-line EHLO reply: the dash marks a
                                        ' continuation line, and the last line offers AUTH LOGIN,
                                        ' the only method the client can choose here.
                                        swOut.WriteLine("250-localhost" & vbCrLf & "250 AUTH LOGIN")
                                    ElseIf strLine = "AUTH LOGIN" Then
                                        ' The username and password lines that follow the two
                                        ' challenges are recorded exactly as sent, still encoded.
                                        swOut.WriteLine("334 VXNlcm5hbWU6")
                                        sbReceived.AppendLine(srIn.ReadLine())
                                        swOut.WriteLine("334 UGFzc3dvcmQ6")
                                        sbReceived.AppendLine(srIn.ReadLine())
                                        swOut.WriteLine("235 Authenticated")
                                    ElseIf strLine = "DATA" Then
                                        swOut.WriteLine("354 Go ahead")
                                        ' Message lines are recorded up to and including the lone
                                        ' dot that ends DATA.
                                        Do
                                            strLine = srIn.ReadLine()
                                            sbReceived.AppendLine(strLine)
                                        Loop Until strLine = "."
                                        swOut.WriteLine("250 OK")
                                    Else
                                        ' Any other command, such as MAIL FROM or RCPT TO, is
                                        ' simply accepted.
                                        swOut.WriteLine("250 OK")
                                    End If
                                    strLine = srIn.ReadLine()
                                Loop
                                swOut.WriteLine("221 Bye")
                            End Using
                            Return sbReceived.ToString()
                        End Function)
    End Function

    <Fact>
    Public Async Function PlainSendLogsInAndDeliversToTheServer() As Task
        ' Port 0 lets the OS choose a free port, which is read back from LocalEndpoint for the
        ' SMTP settings.
        Dim tlListener As New TcpListener(IPAddress.Loopback, 0)
        tlListener.Start()
        Try
            ' The listener is already started, so the client's connection queues until the accept
            ' on the pool thread takes it.
            Dim tReceived = ReceiveOneSession(tlListener)
            Dim cfgSmtp As New ConfigContainerSmtp With {.SMTPAuthMethod = SmtpAuthMethod.PlainUserPass, .SMTPServer = "127.0.0.1", .SMTPPort = CType(tlListener.LocalEndpoint, IPEndPoint).Port,
                .SMTPEncryptionMethod = EncryptionMethod.None, .SMTPUser = "user", .SMTPPassword = "secret", .SMTPEmailFrom = "from@example.com"}
            Using mmMessage As New MailMessage()
                mmMessage.To.Add("to@example.com")
                mmMessage.Subject = "Test email"
                mmMessage.Body = "Body"
                ' The message is sent and disposed before the server's record is awaited. The
                ' server task only ends after the client quits.
                Await EmailProcessor.SendAsync(Nothing, mmMessage, cfgSmtp, Nothing)
            End Using
            Dim strReceived = Await tReceived
            ' AUTH LOGIN sends the user and password Base64-encoded, so the record is matched
            ' against their encodings.
            Assert.Contains(Convert.ToBase64String(Encoding.UTF8.GetBytes("user")), strReceived)
            Assert.Contains(Convert.ToBase64String(Encoding.UTF8.GetBytes("secret")), strReceived)
            Assert.Contains("MAIL FROM:<from@example.com>", strReceived)
            Assert.Contains("RCPT TO:<to@example.com>", strReceived)
            Assert.Contains("Subject: Test email", strReceived)
        Finally
            tlListener.Stop()
        End Try
    End Function

    <Fact>
    Public Sub TokenIsKeptPerServiceInTheConfigTable()
        Dim strConnection = m_ssf.NewDatabase("pcs-database")
        Dim oatToken As New OAuth2Token With {.AccessToken = "a.b.c", .RefreshToken = "r", .IdentityToken = "i", .ExpiresAt = New DateTime(2030, 1, 2, 3, 4, 5, DateTimeKind.Utc)}
        ' Saving the same token twice must still leave a single Config row, as the count below
        ' checks.
        EmailProcessor.GetKeyStore(SmtpAuthMethod.MicrosoftJWT, strConnection).Token = oatToken
        EmailProcessor.GetKeyStore(SmtpAuthMethod.MicrosoftJWT, strConnection).Token = oatToken

        ' Loading through the Graph API method returns the token saved under MicrosoftJWT. Both
        ' Microsoft methods therefore share the SMTPMicrosoftOAuth2Token key.
        Dim oatLoaded = EmailProcessor.GetKeyStore(SmtpAuthMethod.MicrosoftGraphAPI, strConnection).Token
        Assert.Equal(oatToken.AccessToken, oatLoaded.AccessToken)
        Assert.Equal(oatToken.ExpiresAt, oatLoaded.ExpiresAt)
        Assert.Equal(1, CInt(SqlServerFixture.Scalar(strConnection, "SELECT COUNT(*) FROM [Config] WHERE [fldConfigKey] = 'SMTPMicrosoftOAuth2Token'")))
        ' Google has a key of its own, empty here, while plain user/password authentication has no
        ' key store at all.
        Assert.Null(EmailProcessor.GetKeyStore(SmtpAuthMethod.GoogleGmailAPI, strConnection).Token)
        Assert.Null(EmailProcessor.GetKeyStore(SmtpAuthMethod.PlainUserPass, strConnection))
    End Sub

    <Fact>
    Public Sub AuthMethodIsStoredUnderItsConfigTableName()
        Dim strConnection = m_ssf.NewDatabase("pcs-database")
        ' These are the texts stored in the Config table. Each must parse as a SmtpAuthMethod
        ' member name and come back unchanged after Save and Load.
        For Each strName In {"NoAuth", "Plain", "MSOAuth2", "MSGraphAPI", "GoogleOAuth2"}
            Dim cfgSmtp As New ConfigContainerSmtp With {.SMTPAuthMethod = CType([Enum].Parse(GetType(SmtpAuthMethod), strName), SmtpAuthMethod)}
            cfgSmtp.Save(strConnection)
            Assert.Equal(strName, CStr(SqlServerFixture.Scalar(strConnection, "SELECT [fldConfigValue] FROM [Config] WHERE [fldConfigKey] = 'SMTPAuthMethod'")))
            Assert.Equal(cfgSmtp.SMTPAuthMethod, ConfigContainerSmtp.Load(strConnection).SMTPAuthMethod)
        Next
    End Sub

    <Fact>
    Public Sub RecipientsSplitOutsideQuotesAndOneBadAddressRefusesAll()
        ' Both ; and , separate addresses, with or without spaces around them, and the comma
        ' inside the quoted display name does not split.
        Dim lstAddresses = EmailProcessor.ParseEmailAddresses("a@example.com; ""Doe, John"" <john@example.org>,b@example.net")
        Assert.Equal({"a@example.com", "john@example.org", "b@example.net"}, lstAddresses.Select(Function(ma) ma.Address))
        Assert.Equal("Doe, John", lstAddresses(1).DisplayName)
        ' One bad address makes the whole result Nothing rather than a partial list, while blank
        ' input gives an empty list.
        Assert.Null(EmailProcessor.ParseEmailAddresses("a@example.com; not-an-address"))
        Assert.Empty(EmailProcessor.ParseEmailAddresses("  "))
    End Sub

End Class
