Imports System.IO
Imports System.Data.SqlClient
Imports Valtatia.OAuth2.Core
Imports Newtonsoft.Json
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports System.Security.Cryptography

''' <summary>
''' Keeps the inherited OAuth2 token in m_oatToken and stores it as JSON passed through
''' Crypto.DESEncryptString, in one Config row whose key is 'SMTPMicrosoftOAuth2Token'.
''' </summary>
Public Class MicrosoftEmailOAuth2KeyStore
    Inherits OAuth2KeyStore

    ''' <summary>
    ''' Each read and each write opens its own SqlConnection from this string, and no connection
    ''' stays open between calls.
    ''' </summary>
    Private m_strConnectionString As String

    Public Sub New(strConnectionString As String)
        m_strConnectionString = strConnectionString
    End Sub

    ''' <summary>
    ''' An empty read result sets m_oatToken to Nothing. Only FileNotFoundException is caught, so
    ''' SQL, decryption and JSON errors reach the caller.
    ''' </summary>
    Protected Overrides Sub LoadToken()
        Try

            Dim strJson As String = ReadToken()

            If Not String.IsNullOrEmpty(strJson) Then
                m_oatToken = JsonConvert.DeserializeObject(Of OAuth2Token)(strJson)
            Else
                m_oatToken = Nothing
            End If
        Catch ex As FileNotFoundException
            m_oatToken = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Works opposite to LoadToken: a token of Nothing is saved as an empty string, and any other
    ''' token is serialized to JSON first.
    ''' </summary>
    Protected Overrides Sub SaveToken()
        If m_oatToken Is Nothing Then
            WriteToken(String.Empty)
        Else
            WriteToken(JsonConvert.SerializeObject(m_oatToken))
        End If
    End Sub

    Private Function ReadToken() As String
        Dim strToken As String

        Using cn As New SqlConnection(m_strConnectionString)
            cn.Open()

            Dim strSql As String = "SELECT [fldConfigValue] FROM [Config] WHERE [fldConfigKey] = 'SMTPMicrosoftOAuth2Token'"
            Using cmd As New SqlCommand(strSql, cn)
                ' If no Config row matches, ExecuteScalar returns Nothing and CStr keeps it
                ' Nothing. The method then returns an empty string, so LoadToken clears the token.
                strToken = CStr(cmd.ExecuteScalar())
            End Using

            cn.Close()
        End Using
        Dim strContent As String

        If String.IsNullOrEmpty(strToken) Then
            strContent = String.Empty
        Else
            strContent = Crypto.DESDecryptString(strToken)
        End If

        Return strContent
    End Function

    ''' <summary>
    ''' Acts as an upsert: the encrypted text first replaces the value of an existing row.
    ''' </summary>
    Private Sub WriteToken(strContent As String)
        Dim strToken As String
        strToken = Crypto.DESEncryptString(strContent)

        Dim strSql As String
        Dim nRowsAffected As Integer
        Using cn As New SqlConnection(m_strConnectionString)
            cn.Open()

            strSql = "UPDATE [Config] SET [fldConfigValue] = @Token WHERE [fldConfigKey] = 'SMTPMicrosoftOAuth2Token'"
            Using cmd As New SqlCommand(strSql, cn)
                cmd.Parameters.Add("@Token", SqlDbType.NVarChar).Value = strToken

                nRowsAffected = cmd.ExecuteNonQuery()
            End Using

            ' Zero affected rows means the key row does not exist yet, so it is inserted with a
            ' description. The UPDATE and the INSERT run on the same connection with no
            ' transaction around them.
            If nRowsAffected = 0 Then
                strSql = "INSERT INTO [Config] ([fldConfigKey], [fldConfigValue], [ConfigDescription]) " +
                    "VALUES ('SMTPMicrosoftOAuth2Token', @Token, '(String) SMTP Microsoft OAuth2 token blob used for sending e-mails')"
                Using cmd As New SqlCommand(strSql, cn)
                    cmd.Parameters.Add("@Token", SqlDbType.NVarChar).Value = strToken
                    cmd.ExecuteNonQuery()
                End Using
            End If

            cn.Close()
        End Using
    End Sub
End Class
