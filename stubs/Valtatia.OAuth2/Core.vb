' Stand-in for the maker's Valtatia.OAuth2.Core library: the OAuth2 token, its key stores (the
' database one keeps the token as JSON in a Config row), the Microsoft and Google sign-in APIs and
' the JWT claim reader. The sign-in services are not reachable here, so the two APIs issue their
' tokens locally, shaped as the real ones (JWTs: base64url header.payload.signature, signed with
' HMAC-SHA256 over the client ID and secret), with an expiry and a refresh token.

Imports System.Data
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace Core

    Public Class OAuth2Token
        Public Property AccessToken As String
        Public Property RefreshToken As String
        Public Property IdentityToken As String
        Public Property ExpiresAt As DateTime
    End Class

    ''' <summary>
    ''' Holds one token. Token loads it once through LoadToken; setting Token saves it through SaveToken.
    ''' </summary>
    Public MustInherit Class OAuth2KeyStore
        Protected m_oatToken As OAuth2Token
        Private m_blnLoaded As Boolean

        Public Property Token As OAuth2Token
            Get
                If Not m_blnLoaded Then
                    LoadToken()
                    m_blnLoaded = True
                End If
                Return m_oatToken
            End Get
            Set(value As OAuth2Token)
                m_oatToken = value
                m_blnLoaded = True
                SaveToken()
            End Set
        End Property

        Public ReadOnly Property IsExpired As Boolean
            Get
                Return Token Is Nothing OrElse Token.ExpiresAt <= DateTime.UtcNow
            End Get
        End Property

        Protected MustOverride Sub LoadToken()
        Protected MustOverride Sub SaveToken()
    End Class

    ''' <summary>
    ''' Keeps the token as JSON in one row of a key/value table (update, else insert).
    ''' </summary>
    Public Class OAuth2KeyStoreDatabase
        Inherits OAuth2KeyStore

        Private ReadOnly m_strConnectionString, m_strTable, m_strKeyColumn, m_strKey, m_strValueColumn As String

        Public Sub New(strConnectionString As String, strTable As String, strKeyColumn As String, strKey As String, strValueColumn As String)
            m_strConnectionString = strConnectionString
            m_strTable = strTable
            m_strKeyColumn = strKeyColumn
            m_strKey = strKey
            m_strValueColumn = strValueColumn
        End Sub

        Protected Overrides Sub LoadToken()
            Using cn As New SqlConnection(m_strConnectionString)
                cn.Open()
                Using cmd As New SqlCommand($"SELECT [{m_strValueColumn}] FROM [{m_strTable}] WHERE [{m_strKeyColumn}] = @Key", cn)
                    cmd.Parameters.Add("@Key", SqlDbType.NVarChar, 100).Value = m_strKey
                    Dim strJson = TryCast(cmd.ExecuteScalar(), String)
                    m_oatToken = If(String.IsNullOrEmpty(strJson), Nothing, JsonConvert.DeserializeObject(Of OAuth2Token)(strJson))
                End Using
            End Using
        End Sub

        Protected Overrides Sub SaveToken()
            Dim strJson As String = If(m_oatToken Is Nothing, String.Empty, JsonConvert.SerializeObject(m_oatToken))
            Using cn As New SqlConnection(m_strConnectionString)
                cn.Open()
                For Each strSql In {$"UPDATE [{m_strTable}] SET [{m_strValueColumn}] = @Value WHERE [{m_strKeyColumn}] = @Key",
                                    $"INSERT INTO [{m_strTable}] ([{m_strKeyColumn}], [{m_strValueColumn}]) VALUES (@Key, @Value)"}
                    Using cmd As New SqlCommand(strSql, cn)
                        cmd.Parameters.Add("@Key", SqlDbType.NVarChar, 100).Value = m_strKey
                        cmd.Parameters.Add("@Value", SqlDbType.NVarChar, -1).Value = strJson
                        If cmd.ExecuteNonQuery() > 0 Then Return
                    End Using
                Next
            End Using
        End Sub
    End Class

    ''' <summary>
    ''' One sign-in service. The authorization code is the signed-in account (base64url), as the
    ''' stand-in sign-in dialog hands it out; tokens last one hour.
    ''' </summary>
    Public MustInherit Class OAuth2ApiBase
        Public Property ClientID As String
        Public Property ClientSecret As String
        Public Property RedirectUri As String
        Public Property Scope As String

        Protected MustOverride ReadOnly Property Issuer As String

        ''' <summary>
        ''' The identity token's claims about the account.
        ''' </summary>
        Protected Overridable Function IdentityClaims(strUser As String) As JObject
            Return New JObject From {{"email", strUser}}
        End Function

        Public Function GetTokenAsync(strCode As String) As Task(Of OAuth2Token)
            Dim strUser As String = Nothing
            Try
                strUser = Encoding.UTF8.GetString(JwtParser.Base64UrlDecode(strCode))
            Catch ex As FormatException
            End Try
            Return Task.FromResult(If(String.IsNullOrEmpty(strUser), Nothing, IssueToken(strUser)))
        End Function

        Public Function RefreshTokenAsync(strRefreshToken As String) As Task(Of OAuth2Token)
            Dim strParts = If(strRefreshToken, String.Empty).Split("."c)
            If strParts.Length <> 3 OrElse strParts(2) <> Sign(strParts(0) & "." & strParts(1)) OrElse JwtParser.GetClaimField(strRefreshToken, "iss") <> Issuer Then
                Throw New ApplicationException("invalid_grant: the refresh token was not issued by this service.")
            End If
            Return Task.FromResult(IssueToken(JwtParser.GetClaimField(strRefreshToken, "sub")))
        End Function

        Private Function IssueToken(strUser As String) As OAuth2Token
            Dim dtNow = DateTime.UtcNow
            Dim lngNow = CLng((dtNow - New DateTime(1970, 1, 1)).TotalSeconds)
            Dim jClaims As New JObject From {{"iss", Issuer}, {"aud", ClientID}, {"sub", strUser}, {"iat", lngNow}, {"exp", lngNow + 3600}}
            Dim jAccess = CType(jClaims.DeepClone(), JObject)
            jAccess("scp") = Scope
            Dim jIdentity = CType(jClaims.DeepClone(), JObject)
            jIdentity.Merge(IdentityClaims(strUser))
            Dim jRefresh As New JObject From {{"iss", Issuer}, {"sub", strUser}, {"jti", Guid.NewGuid().ToString("N")}}
            Return New OAuth2Token With {.AccessToken = MakeJwt(jAccess), .IdentityToken = MakeJwt(jIdentity), .RefreshToken = MakeJwt(jRefresh), .ExpiresAt = dtNow.AddHours(1)}
        End Function

        Private Function MakeJwt(jPayload As JObject) As String
            Dim strBody = JwtParser.Base64UrlEncode(Encoding.UTF8.GetBytes("{""alg"":""HS256"",""typ"":""JWT""}")) & "." &
                          JwtParser.Base64UrlEncode(Encoding.UTF8.GetBytes(jPayload.ToString(Formatting.None)))
            Return strBody & "." & Sign(strBody)
        End Function

        Private Function Sign(strBody As String) As String
            Using hmac As New HMACSHA256(Encoding.UTF8.GetBytes(ClientID & ":" & ClientSecret))
                Return JwtParser.Base64UrlEncode(hmac.ComputeHash(Encoding.UTF8.GetBytes(strBody)))
            End Using
        End Function
    End Class

    Public Class OAuth2Microsoft
        Inherits OAuth2ApiBase

        Public Property Tenant As String

        Protected Overrides ReadOnly Property Issuer As String
            Get
                Return $"https://login.microsoftonline.com/{Tenant}/v2.0"
            End Get
        End Property

        Protected Overrides Function IdentityClaims(strUser As String) As JObject
            Return New JObject From {{"preferred_username", strUser}, {"email", strUser}}
        End Function
    End Class

    Public Class OAuth2Google
        Inherits OAuth2ApiBase

        Protected Overrides ReadOnly Property Issuer As String
            Get
                Return "https://accounts.google.com"
            End Get
        End Property
    End Class

    Public NotInheritable Class JwtParser
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Reads one claim from a JWT's payload; Nothing when the token or the claim is missing or invalid.
        ''' </summary>
        Public Shared Function GetClaimField(strJwt As String, strClaim As String) As String
            If String.IsNullOrEmpty(strJwt) Then Return Nothing
            Try
                Dim strParts = strJwt.Split("."c)
                If strParts.Length < 2 Then Return Nothing
                Dim jPayload = JObject.Parse(Encoding.UTF8.GetString(Base64UrlDecode(strParts(1))))
                Return jPayload.Value(Of String)(strClaim)
            Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is JsonException OrElse TypeOf ex Is InvalidCastException
                Return Nothing
            End Try
        End Function

        Friend Shared Function Base64UrlEncode(bytData As Byte()) As String
            Return Convert.ToBase64String(bytData).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
        End Function

        Friend Shared Function Base64UrlDecode(strData As String) As Byte()
            Dim strBase64 = strData.Replace("-"c, "+"c).Replace("_"c, "/"c)
            Return Convert.FromBase64String(strBase64.PadRight(strBase64.Length + (4 - strBase64.Length Mod 4) Mod 4, "="c))
        End Function
    End Class

End Namespace
