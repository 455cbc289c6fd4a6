' Brings each profile's PCS and SMS SQL Server databases up to the running application's version
' by comparing a version string stored in the Config table with the assembly version. For each
' profile, UpgradeDatabases opens one connection and one transaction per database. Inside that
' transaction it runs the pre-upgrade hook, applies the embedded XML schema through ApplySchema,
' runs the post-upgrade hook and writes the new version, then commits. Both schemas are loaded
' once and shared by all profiles. The UpgradeStatus event reports progress throughout, and an
' error in any step propagates out of the loop, so later profiles are not visited.
Imports System.Data.SqlClient
Imports Valtatia.DatabaseUpgrade
Imports Valtatia.Logging

Public Class DatabaseUpgrade

    Private Const LOG_TAG As String = "DatabaseUpgrade"

    ''' <summary>
    ''' Progress payload for UpgradeStatus. The profile values are a 1-based index over the profile
    ''' count, and the action values are a 0-based step over the script count minus one.
    ''' </summary>
    Public Class UpgradeStatusEventArgs

        Inherits EventArgs

        Public ReadOnly Property Status As String
        Public ReadOnly Property Action As String
        Public ReadOnly Property ProfileProgress As Integer
        Public ReadOnly Property ProfileProgressMax As Integer
        Public ReadOnly Property ActionProgress As Integer
        Public ReadOnly Property ActionProgressMax As Integer

        Public Sub New(strStatus As String, strAction As String, intProfileProgress As Integer, intProfileProgressMax As Integer, intActionProgress As Integer, intActionProgressMax As Integer)
            _Status = strStatus
            _Action = strAction
            _ProfileProgress = intProfileProgress
            _ProfileProgressMax = intProfileProgressMax
            _ActionProgress = intActionProgress
            _ActionProgressMax = intActionProgressMax
        End Sub

    End Class

    Public Event UpgradeStatus As EventHandler(Of UpgradeStatusEventArgs)

    ''' <summary>
    ''' When True, ApplySchema writes the current schema, the target schema and the generated script
    ''' into ApplicationLogFolder.
    ''' </summary>
    Public Property RecordSql As Boolean

    Public Sub UpgradeDatabases(lstProfiles As List(Of SettingsEntry))
        Dim vAssemblyVersion As Version = My.Application.Info.Version

        Log.LogDebug(LOG_TAG, "Performing database upgrade...")

        RaiseEvent UpgradeStatus(Me, New UpgradeStatusEventArgs("Loading database schema...", String.Empty, 0, 0, 0, 0))

        ' Schemas come from embedded resources and are loaded once, before the loop, then reused
        ' for every profile.
        Dim dPcsSchema As Valtatia.DatabaseUpgrade.Database = LoadSchema("PCSDatabase.xml")
        Dim dSmsSchema As Valtatia.DatabaseUpgrade.Database = LoadSchema("SMSDatabase.xml")

        Dim intProfileIndex As Integer
        For Each seProfile As SettingsEntry In lstProfiles
            intProfileIndex += 1

            Log.LogDebug(LOG_TAG, $"Checking {seProfile.Name} PCS database...")
            RaiseEvent UpgradeStatus(Me, New UpgradeStatusEventArgs($"Upgrading {seProfile.Name} PCS", "Connecting to database...", intProfileIndex, lstProfiles.Count, 0, 0))

            ' The Using blocks dispose the transaction without committing if any step throws,
            ' which rolls back every change made to that database, including the version row.
            Using scPcsConnection As New SqlConnection(seProfile.SQLConnectionPCS)
                scPcsConnection.Open()

                Using stPcsTransaction As SqlTransaction = scPcsConnection.BeginTransaction()
                    Dim vPcsDatabaseVersion As Version = GetDatabaseVersion(scPcsConnection, stPcsTransaction)

                    ' Version comparison is component by component: a database at 2025.1.0.0 with
                    ' assembly 2025.4.3002.0 upgrades, and an equal or higher stored version skips
                    ' straight to the commit.
                    If vPcsDatabaseVersion < vAssemblyVersion Then
                        Log.LogDebug(LOG_TAG, $"Upgrading {seProfile.Name} PCS database...")

                        ' Perform tasks before upgrade..
                        Me.ProcessPreUpgradePcs(vPcsDatabaseVersion, vAssemblyVersion, seProfile, scPcsConnection, stPcsTransaction)

                        ' Apply schema changes...
                        ApplySchema(scPcsConnection, stPcsTransaction, dPcsSchema, Me.RecordSql, $"Upgrading {seProfile.Name} PCS", seProfile.Name, "PCS", intProfileIndex, lstProfiles.Count)

                        ' Perform tasks after upgrade...
                        Me.ProcessPostUpgradePcs(vPcsDatabaseVersion, vAssemblyVersion, seProfile, scPcsConnection, stPcsTransaction)

                        ' Write new database version...
                        SetDatabaseVersion(vAssemblyVersion, scPcsConnection, stPcsTransaction)
                    End If

                    ' Commit also runs when no upgrade was needed, which keeps a Config row that
                    ' GetDatabaseVersion may have just inserted.
                    stPcsTransaction.Commit()
                End Using

                scPcsConnection.Close()
            End Using

            ' An SMS schema with no tables disables the SMS pass for every profile.
            If dSmsSchema.Tables.Count > 0 Then
                Log.LogDebug(LOG_TAG, $"Checking {seProfile.Name} SMS database...")
                RaiseEvent UpgradeStatus(Me, New UpgradeStatusEventArgs($"Upgrading {seProfile.Name} SMS", "Connecting to database...", intProfileIndex, lstProfiles.Count, 0, 0))

                ' The PCS pre-upgrade hook runs first in the same iteration, so an SMS connection
                ' string it fills in from the PCS Config table is already set here.
                Using scSmsConnection As New SqlConnection(seProfile.SQLConnectionSMS)
                    scSmsConnection.Open()

                    Using stSmsTransaction As SqlTransaction = scSmsConnection.BeginTransaction()
                        Dim vSmsDatabaseVersion As Version = GetDatabaseVersion(scSmsConnection, stSmsTransaction)

                        If vSmsDatabaseVersion < vAssemblyVersion Then
                            Log.LogDebug(LOG_TAG, $"Upgrading {seProfile.Name} SMS database...")

                            ' Perform tasks before upgrade..
                            Me.ProcessPreUpgradeSms(vSmsDatabaseVersion, vAssemblyVersion, seProfile, scSmsConnection, stSmsTransaction)

                            ' Apply schema changes...
                            ApplySchema(scSmsConnection, stSmsTransaction, dSmsSchema, Me.RecordSql, $"Upgrading {seProfile.Name} SMS", seProfile.Name, "SMS", intProfileIndex, lstProfiles.Count)

                            ' Perform tasks after upgrade...
                            Me.ProcessPostUpgradeSms(vSmsDatabaseVersion, vAssemblyVersion, seProfile, scSmsConnection, stSmsTransaction)

                            ' Write new database version...
                            SetDatabaseVersion(vAssemblyVersion, scSmsConnection, stSmsTransaction)
                        End If

                        stSmsTransaction.Commit()
                    End Using
                    scSmsConnection.Close()
                End Using
            End If
        Next

        Log.LogDebug(LOG_TAG, "Database upgrade complete")
    End Sub

    ''' <summary>
    ''' Each step is gated by TestDatabaseVersion, so it runs only when this upgrade passes through
    ''' that version and never again once the stored version is at or above it.
    ''' </summary>
    Private Sub ProcessPreUpgradePcs(vCurrentVersion As Version, vNewVersion As Version, seProfile As SettingsEntry, scPcsConnection As SqlConnection, stPcsTransaction As SqlTransaction)
        If TestDatabaseVersion(New Version(2024, 9, 1003), vCurrentVersion, vNewVersion) Then
            If String.IsNullOrEmpty(seProfile.SQLConnectionSMS) Then
                ' When the profile has no SMS connection string, the value is copied from the PCS
                ' Config table and the settings are saved straight away.
                seProfile.SQLConnectionSMS = GetSmsConnectionString(scPcsConnection, stPcsTransaction)
                Settings.SaveSettings()
            End If
        End If

        If TestDatabaseVersion(New Version(2025, 4, 3002), vCurrentVersion, vNewVersion) Then
            ' Removes OperatorAccess rows whose operator or access entry no longer exists, so the
            ' table holds no orphans when the generated schema script runs afterwards.
            ExecuteSql("DELETE a FROM OperatorAccess a LEFT JOIN Operator b ON b.fldOperatorCode = a.fldOperatorCode WHERE b.fldOperatorCode IS NULL", scPcsConnection, stPcsTransaction)
            ExecuteSql("DELETE a FROM OperatorAccess a LEFT JOIN Access b ON b.fldAccessID = a.fldAccessID WHERE b.fldAccessID IS NULL", scPcsConnection, stPcsTransaction)
        End If
    End Sub

    ''' <summary>
    ''' Runs inside the PCS transaction after the schema changes and before the new version is
    ''' written.
    ''' </summary>
    Private Sub ProcessPostUpgradePcs(vCurrentVersion As Version, vNewVersion As Version, seProfile As SettingsEntry, scPcsConnection As SqlConnection, stPcsTransaction As SqlTransaction)

    End Sub

    Private Sub ProcessPreUpgradeSms(vCurrentVersion As Version, vNewVersion As Version, seProfile As SettingsEntry, scSmsConnection As SqlConnection, stSmsTransaction As SqlTransaction)

    End Sub

    Private Sub ProcessPostUpgradeSms(vCurrentVersion As Version, vNewVersion As Version, seProfile As SettingsEntry, scSmsConnection As SqlConnection, stSmsTransaction As SqlTransaction)

    End Sub

    ''' <summary>
    ''' Compares the live schema with the target schema and runs the generated statements one by one
    ''' on the caller's transaction. The return value is the number of statements executed.
    ''' </summary>
    Private Function ApplySchema(scConnection As SqlConnection, stTransaction As SqlTransaction, dSchema As Valtatia.DatabaseUpgrade.Database, blnRecordSql As Boolean, strStatus As String, strProfileName As String, strDatabaseName As String, intProfileIndex As Integer, intProfileCount As Integer) As Integer
        ' Enables adding tables, columns, primary keys, foreign keys and indexes, setting column
        ' defaults and identity, and adjusting existing foreign keys and indexes.
        Dim sUpgradeOptions As New UpgradeOptions() With {.ColumnsAddNew = True, .ColumnsSetDefaultValue = True, .ColumnsSetIdentity = True, .ForeignKeysAddNew = True, .ForeignKeysAdjustExisting = True,
                                                          .IndexesAddNew = True, .IndexesAdjustExisting = True, .PrimaryKeysAddNew = True, .TablesAddNew = True}
        Dim dOldSchema As Valtatia.DatabaseUpgrade.Database
        Dim lstUpgradeScript As List(Of String)
        Dim lstWarnings As List(Of String)

        RaiseEvent UpgradeStatus(Me, New UpgradeStatusEventArgs(strStatus, "Examining database...", intProfileIndex, intProfileCount, 0, 0))

        dOldSchema = Schema.GetDatabaseSchema(scConnection, stTransaction)

        If blnRecordSql Then
            ' These .sql files hold the schema XML. Names are timestamped to the second, so two
            ' runs for the same profile and database within one second write to the same file.
            IO.File.WriteAllText(IO.Path.Combine(ApplicationLogFolder, $"OldSchema-{strProfileName}-{strDatabaseName}-{Date.Now:yyyyMMddHHmmss}.sql"), Schema.SaveSchemaXmlString(dOldSchema))
            IO.File.WriteAllText(IO.Path.Combine(ApplicationLogFolder, $"NewSchema-{strProfileName}-{strDatabaseName}-{Date.Now:yyyyMMddHHmmss}.sql"), Schema.SaveSchemaXmlString(dSchema))
        End If

        RaiseEvent UpgradeStatus(Me, New UpgradeStatusEventArgs(strStatus, "Generating actions...", intProfileIndex, intProfileCount, 0, 0))

        lstWarnings = New List(Of String)
        lstUpgradeScript = Schema.GenerateUpgradeScripts(dOldSchema, dSchema, lstWarnings, sUpgradeOptions)

        If blnRecordSql Then
            IO.File.WriteAllLines(IO.Path.Combine(ApplicationLogFolder, $"GeneratedUpgradeScript-{strProfileName}-{strDatabaseName}-{Date.Now:yyyyMMddHHmmss}.sql"), lstUpgradeScript)
        End If

        Log.LogDebug(LOG_TAG, $"Executing {lstUpgradeScript.Count} SQL upgrade commands...")
        For intIndex As Integer = 0 To lstUpgradeScript.Count - 1
            ' For example, with 3 statements the progress goes 0, 1, 2 against a maximum of 2,
            ' while the text reads "1 of 3" to "3 of 3".
            RaiseEvent UpgradeStatus(Me, New UpgradeStatusEventArgs(strStatus, $"Performing action {intIndex + 1} of {lstUpgradeScript.Count}...", intProfileIndex, intProfileCount, intIndex, lstUpgradeScript.Count - 1))

            Try
                Using scComm As New SqlCommand(lstUpgradeScript(intIndex), scConnection, stTransaction)
                    ' Allows 1800 seconds, or 30 minutes, per statement, since a single schema
                    ' change on a large table can run long.
                    scComm.CommandTimeout = 30 * 60

                    scComm.ExecuteNonQuery()
                End Using
            Catch ex As Exception
                Log.LogError($"Error upgrading database.{vbNewLine}SQL: {lstUpgradeScript(intIndex)}", ex)

                ' Wraps the failing SQL text and the original exception's type and message into
                ' the thrown message. The original exception is written to the log just before.
                Throw New ApplicationException($"Error upgrading database.{vbNewLine}{vbNewLine}SQL: {lstUpgradeScript(intIndex)}{vbNewLine}{vbNewLine}{ex.GetType().Name}: {ex.Message}")
            End Try
        Next

        Return lstUpgradeScript.Count
    End Function

    ''' <summary>
    ''' The key name PCSServiceVersion is used for both the PCS and the SMS database.
    ''' </summary>
    Private Shared Function GetDatabaseVersion(scConnection As SqlConnection, stTransaction As SqlTransaction) As Version
        Dim strSql As String
        Dim strVersion As String
        Dim vVersion As Version

        strVersion = Nothing
        vVersion = Nothing

        strSql = "SELECT [fldConfigValue] FROM [Config] WHERE [fldConfigKey] = 'PCSServiceVersion'"
        Using scComm As New SqlCommand(strSql, scConnection, stTransaction)
            Using drReader As SqlDataReader = scComm.ExecuteReader
                Try
                    If drReader.Read Then
                        strVersion = CStr(drReader(0))
                    End If
                Finally
                    ' The reader is closed before the INSERT below, because the connection cannot
                    ' run another command while a reader is still open on it.
                    drReader.Close()
                End Try
            End Using
        End Using

        If strVersion IsNot Nothing Then
            If Version.TryParse(strVersion, vVersion) Then
                Return vVersion
            Else
                Return New Version(0, 0, 0, 0)
            End If
        Else
            strSql = "INSERT INTO [Config] ([fldConfigKey], [fldConfigValue]) VALUES ('PCSServiceVersion', '0.0.0.0')"
            Using scComm As New SqlCommand(strSql, scConnection, stTransaction)
                scComm.ExecuteNonQuery()
            End Using

            Return New Version(0, 0, 0, 0)
        End If
    End Function

    Private Shared Sub SetDatabaseVersion(vVersion As Version, scConnection As SqlConnection, stTransaction As SqlTransaction)
        Dim strSql As String
        Dim intUpdatedRecords As Integer

        ' Update existing record...
        strSql = "UPDATE [Config] SET [fldConfigValue] = @Value WHERE [fldConfigKey] = 'PCSServiceVersion'"
        Using scComm As New SqlCommand(strSql, scConnection, stTransaction)
            scComm.Parameters.Add("@Value", SqlDbType.NVarChar).Value = vVersion.ToString()

            ' The row count decides between keeping the update and falling back to an insert.
            ' Version.ToString writes only the defined components, for example "2025.4.3002.0".
            intUpdatedRecords = scComm.ExecuteNonQuery()
        End Using

        ' Insert new record...
        If intUpdatedRecords = 0 Then
            strSql = "INSERT INTO [Config] ([fldConfigKey], [fldConfigValue]) VALUES ('PCSServiceVersion', @Value)"
            Using scComm As New SqlCommand(strSql, scConnection, stTransaction)
                scComm.Parameters.Add("@Value", SqlDbType.NVarChar).Value = vVersion.ToString()

                scComm.ExecuteNonQuery()
            End Using
        End If
    End Sub

    Private Shared Function LoadSchema(strResource As String) As Valtatia.DatabaseUpgrade.Database
        ' GetManifestResourceStream returns Nothing when no resource has this exact name.
        Using sSchemaStream As IO.Stream = Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(strResource)
            Return Schema.LoadSchema(sSchemaStream)
        End Using
    End Function

    Private Shared Function GetSmsConnectionString(scPcsConnection As SqlConnection, stPcsTransaction As SqlTransaction) As String
        Dim strSql As String
        Dim strResult As String

        ' Load Sms connection details if necessary..
        strSql = "SELECT [fldConfigValue] FROM [Config] WHERE [fldConfigKey] = 'SQLConnectionSMS'"
        Using scComm As New SqlCommand(strSql, scPcsConnection, stPcsTransaction)
            strResult = CStr(scComm.ExecuteScalar)
        End Using

        Return strResult
    End Function

    ''' <summary>
    ''' Uses the default command timeout, unlike the statements in ApplySchema.
    ''' </summary>
    Private Shared Sub ExecuteSql(strSql As String, scConnection As SqlConnection, stTransaction As SqlTransaction)
        Using scComm As New SqlCommand(strSql, scConnection, stTransaction)
            scComm.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Returns True when the upgrade crosses vTestVersion. For example, old 2025.1.0.0 and new
    ''' 2025.5.0.0 against 2025.4.3002 gives True, while old 2025.4.3002.0 gives False, because the
    ''' three-part test version sorts below the four-part value.
    ''' </summary>
    Private Shared Function TestDatabaseVersion(vTestVersion As Version, vOldVersion As Version, vNewVersion As Version) As Boolean
        Return vOldVersion < vTestVersion AndAlso
               vNewVersion >= vTestVersion
    End Function

End Class
