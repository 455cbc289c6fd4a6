' Reads and writes string settings kept as key/value rows in a Config table, in two databases (PCS
' and SMS) whose connection strings come from the profile's settings. Each database has its own
' dictionary cache, which the first getter or setter call for that database fills from LoadConfig
' and which is never reloaded afterwards, so rows changed by others after that point are not seen.
' Setters write to the database through SaveConfig first and only then update the cache. Typed
' getters convert the cached strings through ParseValue, and typed setters turn values into
' strings with SerializeValue.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports PlantControlSystem.Service.DataContracts

Public Class PluginConfigService
    Implements IPluginConfigService

    ''' <summary>
    ''' Supplies the PCS and SMS connection strings, which are read again on every load and save.
    ''' </summary>
    Private ReadOnly _profile As ServiceProfile

    ' Cache of PCS config values
    Private _pcsConfigCache As Dictionary(Of String, String)

    ' Cache of SMS config values
    Private _smsConfigCache As Dictionary(Of String, String)

    Public Sub New(ByVal profile As ServiceProfile)
        _profile = profile
    End Sub

    ' Get or set config value in PCS
    Public Property PcsConfigValue(configKey As String) As String Implements IPluginConfigService.PcsConfigValue
        Get
            ' If LoadConfig throws, the cache stays Nothing and the next call tries the load
            ' again.
            If _pcsConfigCache Is Nothing Then
                _pcsConfigCache = LoadConfig(_profile.Settings.SQLConnectionPCS)
            End If

            If _pcsConfigCache.ContainsKey(configKey) Then
                Return _pcsConfigCache(configKey)
            End If

            ' An unknown key gives Nothing and does not query the database again.
            Return Nothing
        End Get
        Set(value As String)
            If _pcsConfigCache Is Nothing Then
                _pcsConfigCache = LoadConfig(_profile.Settings.SQLConnectionPCS)
            End If

            ' Assigning Nothing is ignored, so this property cannot clear or remove a key.
            If value IsNot Nothing Then
                ' The database write comes before the cache update, so a failed save leaves the
                ' cache as it was.
                SaveConfig(_profile.Settings.SQLConnectionPCS, configKey, value)
                _pcsConfigCache(configKey) = value
            End If
        End Set
    End Property


    ' Get or set config value in SMS
    Public Property SmsConfigValue(configKey As String) As String Implements IPluginConfigService.SmsConfigValue
        Get
            If _smsConfigCache Is Nothing Then
                _smsConfigCache = LoadConfig(_profile.Settings.SQLConnectionSMS)
            End If

            If _smsConfigCache.ContainsKey(configKey) Then
                Return _smsConfigCache(configKey)
            End If

            Return Nothing
        End Get
        Set(value As String)
            If _smsConfigCache Is Nothing Then
                _smsConfigCache = LoadConfig(_profile.Settings.SQLConnectionSMS)
            End If

            If value IsNot Nothing Then
                SaveConfig(_profile.Settings.SQLConnectionSMS, configKey, value)
                _smsConfigCache(configKey) = value
            End If
        End Set
    End Property

    Public Function GetPcsTypedValue(Of T)(configKey As String) As T
        If _pcsConfigCache Is Nothing Then
            _pcsConfigCache = LoadConfig(_profile.Settings.SQLConnectionPCS)
        End If

        If _pcsConfigCache.ContainsKey(configKey) Then
            ' The key is passed so a conversion error can name it; an absent key returns Nothing,
            ' which is the type's default, e.g. 0 for Integer.
            Return ParseValue(Of T)(configKey, _pcsConfigCache(configKey))
        End If

        Return Nothing
    End Function

    Public Function GetPcsTypedValue(Of T)(configKey As String, defaultValue As T) As T
        If _pcsConfigCache Is Nothing Then
            _pcsConfigCache = LoadConfig(_profile.Settings.SQLConnectionPCS)
        End If

        If _pcsConfigCache.ContainsKey(configKey) Then
            ' The default covers only an absent key or a type with no conversion path; a malformed
            ' string such as "abc" for Integer still throws from the converter.
            Return ParseValue(Of T)(_pcsConfigCache(configKey), defaultValue)
        End If

        Return defaultValue
    End Function

    Public Sub SetPcsTypedValue(Of T)(configKey As String, value As T)
        ' Stored text is whatever ToString gives, e.g. Integer 42 becomes "42" and reads back as
        ' 42 through the typed getters.
        Dim str As String = SerializeValue(value)

        If _pcsConfigCache Is Nothing Then
            _pcsConfigCache = LoadConfig(_profile.Settings.SQLConnectionPCS)
        End If

        ' For a value type T the boxed value is never Nothing, so such values are always saved.
        If value IsNot Nothing Then
            SaveConfig(_profile.Settings.SQLConnectionPCS, configKey, str)
            _pcsConfigCache(configKey) = str
        End If
    End Sub

    Public Function GetSmsTypedValue(Of T)(configKey As String) As T
        If _smsConfigCache Is Nothing Then
            _smsConfigCache = LoadConfig(_profile.Settings.SQLConnectionSMS)
        End If

        If _smsConfigCache.ContainsKey(configKey) Then
            Return ParseValue(Of T)(configKey, _smsConfigCache(configKey))
        End If

        Return Nothing
    End Function

    Public Function GetSmsTypedValue(Of T)(configKey As String, defaultValue As T) As T
        If _smsConfigCache Is Nothing Then
            _smsConfigCache = LoadConfig(_profile.Settings.SQLConnectionSMS)
        End If

        If _smsConfigCache.ContainsKey(configKey) Then
            Return ParseValue(Of T)(_smsConfigCache(configKey), defaultValue)
        End If

        Return defaultValue
    End Function

    Public Sub SetSmsTypedValue(Of T)(configKey As String, value As T)
        Dim str As String = SerializeValue(value)

        If _smsConfigCache Is Nothing Then
            _smsConfigCache = LoadConfig(_profile.Settings.SQLConnectionSMS)
        End If

        If value IsNot Nothing Then
            SaveConfig(_profile.Settings.SQLConnectionSMS, configKey, str)
            _smsConfigCache(configKey) = str
        End If
    End Sub

    ' Load config from table
    Private Shared Function LoadConfig(connStr As String) As Dictionary(Of String, String)
        ' A key that appears on several rows keeps the value of the last row read.
        Dim config As New Dictionary(Of String, String)()

        Using conn As New SqlConnection(connStr)
            conn.Open()

            Dim sSql As String = "SELECT [fldConfigKey], [fldConfigValue] FROM [Config]"
            Using cmd As New SqlCommand(sSql, conn)
                Using dr As SqlDataReader = cmd.ExecuteReader()
                    Try
                        While dr.Read
                            Dim key As String = CStr(dr(0))
                            Dim value As String = CStr(dr(1))
                            config(key) = value
                        End While
                    Finally
                        dr.Close()
                    End Try
                End Using
            End Using

            conn.Close()
        End Using

        Return config
    End Function

    ' Update config value in table
    Friend Shared Sub SaveConfig(connStr As String, configKey As String, value As String)
        Using conn As New SqlConnection(connStr)
            conn.Open()

            ' Try to update first
            Dim sSql As String = "UPDATE [Config] SET [fldConfigValue] = @Value WHERE [fldConfigKey] = @Key"
            Dim rowsUpdated As Integer
            Using cmd As New SqlCommand(sSql, conn)
                cmd.Parameters.Add("@Key", SqlDbType.NVarChar).Value = configKey
                cmd.Parameters.Add("@Value", SqlDbType.NVarChar).Value = value
                ' ExecuteNonQuery returns the number of rows changed; every row matching the key
                ' is updated.
                rowsUpdated = cmd.ExecuteNonQuery()
            End Using

            ' If no rows were updated, this must be a new config value, so insert
            If rowsUpdated = 0 Then
                ' Reached only when no row held the key, e.g. a first save of a new key updates 0
                ' rows and then inserts one.
                sSql = "INSERT INTO [Config] ([fldConfigKey], [fldConfigValue]) VALUES (@Key, @Value)"
                Using cmd As New SqlCommand(sSql, conn)
                    cmd.Parameters.Add("@Key", SqlDbType.NVarChar).Value = configKey
                    cmd.Parameters.Add("@Value", SqlDbType.NVarChar).Value = value
                    cmd.ExecuteNonQuery()
                End Using
            End If

            conn.Close()
        End Using
    End Sub

    Private Shared Function ParseValue(Of T)(key As String, value As String) As T
        ' The type's TypeConverter is tried first, then IConvertible through Convert.ChangeType,
        ' and only when neither applies does it throw.
        Dim converter As TypeConverter = TypeDescriptor.GetConverter(GetType(T))
        If converter IsNot Nothing AndAlso converter.CanConvertFrom(GetType(String)) Then
            Return CType(converter.ConvertFromString(value), T)
        ElseIf GetType(IConvertible).IsAssignableFrom(GetType(T)) Then
            Return CType(System.Convert.ChangeType(value, GetType(T)), T)
        Else
            Throw New ApplicationException($"Unable to convert configuration key '{key}', value '{value}', to type '{GetType(T).FullName}'")
        End If
    End Function

    ''' <summary>
    ''' Same conversion order as the other overload, but returns defaultValue instead of throwing
    ''' when no conversion path exists.
    ''' </summary>
    Private Shared Function ParseValue(Of T)(value As String, defaultValue As T) As T
        Dim converter As TypeConverter = TypeDescriptor.GetConverter(GetType(T))
        If converter IsNot Nothing AndAlso converter.CanConvertFrom(GetType(String)) Then
            Return CType(converter.ConvertFromString(value), T)
        ElseIf GetType(IConvertible).IsAssignableFrom(GetType(T)) Then
            Return CType(System.Convert.ChangeType(value, GetType(T)), T)
        Else
            Return defaultValue
        End If
    End Function

    ''' <summary>
    ''' Nothing maps to Nothing, which the typed setters then skip saving.
    ''' </summary>
    Private Shared Function SerializeValue(value As Object) As String
        If value Is Nothing Then
            Return Nothing
        End If
        Return value.ToString()
    End Function
End Class
