Imports System.IO

''' <summary>
''' Shares the one SqlServerFixture of the "SqlServer" collection, so each test makes its own fresh
''' databases on the same running server.
''' </summary>
<Collection("SqlServer")>
Public Class DatabaseUpgradeTests
    ''' <summary>
    ''' Reads the stored service version from a Config table. Both the PCS and the SMS databases are
    ''' checked with it, and ExecuteScalar yields Nothing when no row matches.
    ''' </summary>
    Private Const VERSION_SQL As String = "SELECT [fldConfigValue] FROM [Config] WHERE [fldConfigKey] = 'PCSServiceVersion'"

    Private ReadOnly m_sfServer As SqlServerFixture

    Public Sub New(sfServer As SqlServerFixture)
        m_sfServer = sfServer
    End Sub

    <Fact>
    Public Sub UpgradeBringsEveryProfileToTheProgramVersion()
        ' Two profiles show that UpgradeDatabases works through the whole list, not just its first
        ' entry.
        Dim lstProfiles As New List(Of SettingsEntry) From {m_sfServer.NewProfile("One"), m_sfServer.NewProfile("Two")}

        Call New DatabaseUpgrade().UpgradeDatabases(lstProfiles)

        ' The expected version is the assembly version of the upgrade code, so the test follows
        ' whatever version the build carries.
        Dim strVersion As String = GetType(DatabaseUpgrade).Assembly.GetName().Version.ToString()
        For Each seProfile In lstProfiles
            ' Both task tables must exist after the upgrade, so the count must be exactly 2.
            Assert.Equal(2, CInt(SqlServerFixture.Scalar(seProfile.SQLConnectionPCS, "SELECT COUNT(*) FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME IN ('ServiceTasks', 'ServiceTasksType')")))
            Assert.Equal(strVersion, SqlServerFixture.Scalar(seProfile.SQLConnectionPCS, VERSION_SQL))
            Assert.Equal(strVersion, SqlServerFixture.Scalar(seProfile.SQLConnectionSMS, VERSION_SQL))
        Next
    End Sub

    <Fact>
    Public Sub SecondUpgradeOfAnUpgradedSchemaGeneratesNoStatements()
        Dim seProfile As SettingsEntry = m_sfServer.NewProfile("Again")
        Call New DatabaseUpgrade().UpgradeDatabases(New List(Of SettingsEntry) From {seProfile})
        ' An older stored version makes the second run compare the schemas again.
        SqlServerFixture.Scalar(seProfile.SQLConnectionPCS, "UPDATE [Config] SET [fldConfigValue] = '1.0' WHERE [fldConfigKey] = 'PCSServiceVersion'")
        SqlServerFixture.Scalar(seProfile.SQLConnectionSMS, "UPDATE [Config] SET [fldConfigValue] = '1.0' WHERE [fldConfigKey] = 'PCSServiceVersion'")
        ' ApplicationLogFolder is shared state. A fresh folder for this run keeps script files
        ' from other runs out of the count below.
        ApplicationLogFolder = Path.Combine(Path.GetTempPath(), "pcs-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(ApplicationLogFolder)

        ' RecordSql makes the upgrade write its generated script for each database into the log
        ' folder.
        Call New DatabaseUpgrade() With {.RecordSql = True}.UpgradeDatabases(New List(Of SettingsEntry) From {seProfile})

        Dim astrScripts As String() = Directory.GetFiles(ApplicationLogFolder, "GeneratedUpgradeScript-*")
        ' There are two files, one for the PCS database of the profile and one for its SMS
        ' database.
        Assert.Equal(2, astrScripts.Length)
        ' Empty scripts show that the schema comparison found nothing left to change.
        Assert.All(astrScripts, Sub(strFile) Assert.Equal(String.Empty, File.ReadAllText(strFile)))
    End Sub

    <Fact>
    Public Sub FailingStatementRollsBackThatDatabase()
        Dim seProfile As SettingsEntry = m_sfServer.NewProfile("Broken")
        ' Two rows with one id stop the primary key the upgrade adds to this table.
        SqlServerFixture.Scalar(seProfile.SQLConnectionPCS, "CREATE TABLE [ServiceTasksType] ([fldServiceTasksTypeID] int NOT NULL, [fldServiceTasksTypeDescription] nvarchar(255) NOT NULL, [fldServiceTasksTypeActive] bit NOT NULL); INSERT INTO [ServiceTasksType] VALUES (1, N'a', 1); INSERT INTO [ServiceTasksType] VALUES (1, N'b', 1)")

        ' The database error comes back as an ApplicationException whose message carries the
        ' failing statement.
        Dim ex = Assert.Throws(Of ApplicationException)(Sub() Call New DatabaseUpgrade().UpgradeDatabases(New List(Of SettingsEntry) From {seProfile}))

        Assert.Contains("PRIMARY KEY ([fldServiceTasksTypeID])", ex.Message)
        ' With no version row and no ServiceTasks table, the whole PCS upgrade was rolled back,
        ' not only the failing statement.
        Assert.Null(SqlServerFixture.Scalar(seProfile.SQLConnectionPCS, VERSION_SQL))
        Assert.Null(SqlServerFixture.Scalar(seProfile.SQLConnectionPCS, "SELECT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME = 'ServiceTasks'"))
    End Sub
End Class
