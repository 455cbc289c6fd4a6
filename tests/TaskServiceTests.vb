Imports System.Data.SqlClient
Imports System.IO
Imports System.Threading

''' <summary>
''' Shares the server fixture. With test parallelization turned off, the global Settings set in the
''' constructor is not raced by other tests.
''' </summary>
<Collection("SqlServer")>
Public Class TaskServiceTests
    Private ReadOnly m_ssf As SqlServerFixture

    Public Sub New(ssf As SqlServerFixture)
        m_ssf = ssf
        ' Settings is global state that is replaced for each test, so the daemon does not see
        ' profiles added by earlier tests. The BarTender path points at the executable under
        ' stubs.
        Settings = New SettingsContainer With {.BartenderPath = Path.Combine(SqlServerFixture.RepositoryFolder, "stubs", "BarTender", "bin", "Debug", "net48", "Bartend.exe")}
        Assert.Empty(Valtatia.PcsServicePlugins.Plugins.LoadPlugins())
    End Sub

    ''' <summary>
    ''' A profile whose databases were made by the scripts and upgraded as the config screen does,
    ''' with the plugins installed.
    ''' </summary>
    Private Function NewProfile(strName As String) As SettingsEntry
        ' The upgrade must come first so the ServiceTasksType table exists for InstallPlugins to
        ' fill.
        Dim seEntry As SettingsEntry = m_ssf.NewProfile(strName)
        ' Adding the entry to Settings is what lets TaskDaemon find this profile.
        Settings.Profiles.Add(seEntry)
        Dim duUpgrade As New DatabaseUpgrade()
        duUpgrade.UpgradeDatabases(New List(Of SettingsEntry) From {seEntry})
        ServiceTask.InstallPlugins(seEntry.SQLConnectionPCS)
        Return seEntry
    End Function

    Private Shared Function AddTask(seEntry As SettingsEntry, strType As String, strDays As String, strParameters As String) As Long
        Using scConnection As New SqlConnection(seEntry.SQLConnectionPCS)
            scConnection.Open()
            ' Scheduled a minute ago and last executed a day ago, the task counts as due as soon
            ' as the daemon looks.
            Dim dptTask As New DbPcsServiceTask With {
                .ServiceTasksDescription = strType & " task", .ServiceTasksDays = strDays, .ServiceTasksParameters = strParameters,
                .ServiceTasksSchedule = Date.Now.AddMinutes(-1), .ServiceTasksExecuted = Date.Now.AddDays(-1),
                .ServiceTasksTypeID = DbPcsServiceTasksType.Load(scConnection).Single(Function(tt) tt.Description = strType).TypeID}
            dptTask.Save(scConnection)
            Return dptTask.ServiceTasksID
        End Using
    End Function

    Private Shared Function TaskDate(seEntry As SettingsEntry, lngID As Long, strColumn As String) As Date
        ' CDate throws if the chosen column is NULL for that task.
        Return CDate(SqlServerFixture.Scalar(seEntry.SQLConnectionPCS, $"SELECT [{strColumn}] FROM [ServiceTasks] WHERE [fldServiceTasksID] = {lngID}"))
    End Function

    <Fact>
    Public Sub DaemonRunsDueTasksOfEveryProfileAndReschedulesThem()
        ' The BarTender executable under stubs is pointed at this temporary file through
        ' BARTENDER_REQUEST_LOG, and the test reads the file at the end.
        Dim strPrints As String = Path.GetTempFileName()
        Environment.SetEnvironmentVariable("BARTENDER_REQUEST_LOG", strPrints)
        Dim seStamp = NewProfile("Stamp")
        Dim seLabels = NewProfile("Labels")
        SqlServerFixture.Scalar(seLabels.SQLConnectionPCS, "INSERT INTO [Config] ([fldConfigKey], [fldConfigValue]) VALUES ('LabelFile', 'pallet.btw')")
        ' The failing task sits in the same profile as the stamp task, next to it in the schedule.
        Dim lngFailing = AddTask(seStamp, "Stamp Config", "T|30", "Fail=True")
        Dim lngStamp = AddTask(seStamp, "Stamp Config", "T|60", Nothing)
        ' The Batch value escapes its semicolon with a backslash and is expected unescaped in the
        ' printed command line.
        Dim lngLabels = AddTask(seLabels, "Print Labels", "D|06:00:00", "Quantity=3;Batch=B\;7")
        Dim dStart As Date = Date.Now

        ' Disposing the daemon stops it. The loop polls every 100 ms until the label task's
        ' executed time reaches the start; at most 301 waits give about 30 seconds.
        Using tdDaemon As New TaskDaemon()
            Dim intWait As Integer = 0
            Do Until TaskDate(seLabels, lngLabels, "fldServiceTasksExecuted") >= dStart.AddSeconds(-1) OrElse intWait > 300
                Thread.Sleep(100)
                intWait += 1
            Loop
        End Using

        Assert.NotNull(SqlServerFixture.Scalar(seStamp.SQLConnectionPCS, "SELECT [fldConfigValue] FROM [Config] WHERE [fldConfigKey] = 'LastStampRun'"))
        ' A T|60 task is moved about 60 minutes past its run, so the window allows a minute either
        ' side.
        Assert.InRange(TaskDate(seStamp, lngStamp, "fldServiceTasksSchedule"), dStart.AddMinutes(59), Date.Now.AddMinutes(61))
        ' The failing task is logged and retried five minutes later; it stopped nothing.
        Assert.InRange(TaskDate(seStamp, lngFailing, "fldServiceTasksSchedule"), dStart.AddMinutes(4), Date.Now.AddMinutes(6))
        Assert.InRange(TaskDate(seStamp, lngFailing, "fldServiceTasksExecuted"), dStart.AddSeconds(-1), Date.Now)
        ' The daily task lands exactly on 06:00 of the next day, with no seconds carried over from
        ' the run time.
        Assert.Equal(Date.Today.AddDays(1).AddHours(6), TaskDate(seLabels, lngLabels, "fldServiceTasksSchedule"))
        Assert.NotNull(SqlServerFixture.Scalar(seLabels.SQLConnectionSMS, "SELECT [fldConfigValue] FROM [Config] WHERE [fldConfigKey] = 'LastLabelPrint'"))
        ' Gives the printing process time to write its request file before it is read.
        Thread.Sleep(2000)
        ' Quantity appears as /C=3 and the named parameter as /?Batch=, with the escape removed.
        Assert.Contains("/F=pallet.btw /P /S /MAX /C=3 /?Batch=B;7", File.ReadAllText(strPrints))
    End Sub

    <Fact>
    Public Sub DebugScreenRunsTheSelectedTaskForTheChosenDate()
        Dim seEntry = NewProfile("Debug")
        AddTask(seEntry, "Stamp Config", "W|10:00:00", "Stamp=DebugRun")
        ' The profile is built directly from the settings entry and its loaded config, without the
        ' daemon.
        Dim spProfile As New ServiceProfile(seEntry, ConfigContainer.Load(seEntry.SQLConnectionPCS))

        ' GetServiceTasks fills spProfile.ServiceTasks from the database, and Single requires
        ' exactly the one task added above.
        ServiceTask.GetServiceTasks(spProfile)
        ' The given date is used as the task's run time, so the stamp shows that date rather than
        ' the clock. The Stamp parameter selects the Config key that is written.
        spProfile.ServiceTasks.Single().ExecuteTaskAsync(New Date(2024, 2, 29, 13, 0, 0)).GetAwaiter().GetResult()

        Assert.Equal("2024-02-29T13:00:00", SqlServerFixture.Scalar(seEntry.SQLConnectionPCS, "SELECT [fldConfigValue] FROM [Config] WHERE [fldConfigKey] = 'DebugRun'"))
    End Sub

    <Fact>
    Public Sub ScheduleEntryNeedsATypeAndAnUnchangedEntryIsNotWrittenBack()
        ' Before the plugins' task types are installed the editor offers none, so OK stays off.
        Dim seBare As SettingsEntry = m_ssf.NewProfile("Bare")
        ' The databases are upgraded but InstallPlugins is not called, so the editor's type list
        ' stays empty.
        Call New DatabaseUpgrade().UpgradeDatabases(New List(Of SettingsEntry) From {seBare})
        Using frmEditor As New frmServiceTaskEditor With {.Profile = seBare}
            frmEditor.Show()
            frmEditor.txtServiceTasksDescription.Text = "No type"
            ' Description and interval are filled in, so only the missing type keeps OK disabled.
            frmEditor.nudScheduleTimeMinutes.Value = 5
            Assert.False(frmEditor.butOk.Enabled)
        End Using

        Dim seEntry = NewProfile("Unchanged")
        Dim lngID = AddTask(seEntry, "Stamp Config", "D|08:00:00|21", Nothing)
        Using scConnection As New SqlConnection(seEntry.SQLConnectionPCS)
            scConnection.Open()
            ' The task is loaded before its row is changed underneath it, so saving the unchanged
            ' object must not overwrite the rename.
            Dim dptTask = DbPcsServiceTask.Load(scConnection).Single()
            SqlServerFixture.Scalar(seEntry.SQLConnectionPCS, $"UPDATE [ServiceTasks] SET [fldServiceTasksDescription] = 'Renamed' WHERE [fldServiceTasksID] = {lngID}")
            dptTask.Save(scConnection)
        End Using
        ' The rename survives, which shows Save wrote nothing for an object with no changes.
        Assert.Equal("Renamed", SqlServerFixture.Scalar(seEntry.SQLConnectionPCS, $"SELECT [fldServiceTasksDescription] FROM [ServiceTasks] WHERE [fldServiceTasksID] = {lngID}"))
    End Sub

    <Fact>
    Public Sub PluginsAreInstalledOnceWithTheirUsage()
        Dim seEntry = NewProfile("Install")
        ' A second InstallPlugins on a profile that is already installed must not add duplicate
        ' types.
        ServiceTask.InstallPlugins(seEntry.SQLConnectionPCS)
        ' This type has no matching plugin, so its usage text can be checked.
        SqlServerFixture.Scalar(seEntry.SQLConnectionPCS, "INSERT INTO [ServiceTasksType] ([fldServiceTasksTypeDescription], [fldServiceTasksTypeActive]) VALUES ('Gone', 0)")

        Using scConnection As New SqlConnection(seEntry.SQLConnectionPCS)
            scConnection.Open()
            Dim lstTypes = DbPcsServiceTasksType.Load(scConnection)
            ' Exactly three types after two installs shows that no duplicates were added.
            Assert.Equal({"Gone", "Print Labels", "Stamp Config"}, lstTypes.Select(Function(tt) tt.Description).OrderBy(Function(s) s))
            ' Usage lists the description, then a blank line, then parameters grouped under their
            ' category. Within a group they are sorted by name and show their type name and
            ' whether they are required.
            Assert.Equal(String.Join(Environment.NewLine, "Prints pallet labels.", "", "Printing:", "  Batch (String, Optional): Batch printed on the label", "  Quantity (Int32, Required): Number of labels"),
                         lstTypes.Single(Function(tt) tt.Description = "Print Labels").Usage)
            Assert.Equal("Error: Plugin not found", lstTypes.Single(Function(tt) tt.Description = "Gone").Usage)
        End Using
    End Sub

    <Fact>
    Public Sub ConfigEntriesLoadDefaultsAndSaveByUpdateOrInsert()
        Dim strPcs = m_ssf.NewDatabase("pcs-database")
        ' An empty Config table gives the default picking interval of 5.
        Assert.Equal(5, ConfigContainer.Load(strPcs).DefaultServiceAutoPickingInterval)

        Dim ccConfig As New ConfigContainer With {.DefaultServiceAutoPickingInterval = 9}
        ccConfig.Save(strPcs)
        ccConfig.DefaultServiceAutoPickingInterval = 11
        ' The second save updates the existing row instead of inserting a duplicate, as the count
        ' below checks.
        ccConfig.Save(strPcs)

        Assert.Equal(11, ConfigContainer.Load(strPcs).DefaultServiceAutoPickingInterval)
        Assert.Equal(1, CInt(SqlServerFixture.Scalar(strPcs, "SELECT COUNT(*) FROM [Config] WHERE [fldConfigKey] = 'DefaultServiceAutoPickingInterval'")))
    End Sub

    <Fact>
    Public Sub ParametersRoundTripWithSeparatorsInNamesAndValues()
        ' Names and values contain =, ; and \, and one value is empty, which tests escaping in
        ' both directions.
        Dim lstParameters As New List(Of Tuple(Of String, String)) From {
            Tuple.Create("Path", "C:\labels\a=b;c.btw"), Tuple.Create("Empty", ""), Tuple.Create("x;y", "1")}

        Assert.Equal(lstParameters, ServiceTask.ParseParameters(ServiceTask.SerializeParameters(lstParameters)))
        ' An empty segment between ;; is skipped, and a name without = gets an empty value.
        Assert.Equal({Tuple.Create("A", "1"), Tuple.Create("B", "")}, ServiceTask.ParseParameters("A=1;;B"))
        ' Nothing gives an empty list.
        Assert.Empty(ServiceTask.ParseParameters(Nothing))
    End Sub

    <Fact>
    Public Sub NextScheduleFollowsEachScheduleKind()
        ' Only the picking interval of 7 matters here; the N schedule kind uses it.
        Dim spProfile As New ServiceProfile(New SettingsEntry, New ConfigContainer With {.DefaultServiceAutoPickingInterval = 7})
        Dim dFriday As New Date(2025, 1, 3, 8, 0, 0)
        ' The same Friday 08:00 serves as both schedule and last run. True is the normal path;
        ' False, in the last case, gives the five-minute retry seen in the daemon test.
        Dim NextRun = Function(strDays As String) New TaskSchedule(spProfile, dFriday, dFriday, strDays).UpdateTaskNextSchedule(True)

        ' Expected results: D with a trailing 2 moves three days on to the Monday at 09:30, and
        ' plain D moves to the next day. W moves a week on, M a month on, N adds the 7-minute
        ' interval to the last run, and T adds its minutes to the clock.
        Assert.Equal(New Date(2025, 1, 6, 9, 30, 0), NextRun("D|09:30:00|2"))
        Assert.Equal(New Date(2025, 1, 4, 9, 30, 0), NextRun("D|09:30:00"))
        Assert.Equal(New Date(2025, 1, 10, 9, 30, 0), NextRun("W|09:30:00"))
        Assert.Equal(New Date(2025, 2, 3, 9, 30, 0), NextRun("M|09:30:00"))
        Assert.Equal(dFriday.AddMinutes(7), NextRun("N|09:30:00"))
        Assert.InRange(NextRun("T|15"), Date.Now.AddMinutes(14), Date.Now.AddMinutes(16))
        ' With False, the W task is instead set about five minutes from now.
        Assert.InRange(New TaskSchedule(spProfile, dFriday, dFriday, "W|09:30:00").UpdateTaskNextSchedule(False), Date.Now.AddMinutes(4), Date.Now.AddMinutes(6))
    End Sub
End Class
