Imports System.Diagnostics
Imports System.IO

Public Class ProgramTests
    ''' <summary>
    ''' Runs the built PCSService.exe under mono from the test output folder and returns everything
    ''' it wrote to standard output after it has exited.
    ''' </summary>
    Private Shared Function RunProgram(strArguments As String) As String
        Using pProgram = Process.Start(New ProcessStartInfo("mono", $"""{Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PCSService.exe")}"" {strArguments}") With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
            ' Output is read to the end before waiting, so a full pipe buffer cannot block the
            ' child while the test waits for it.
            Dim strOutput As String = pProgram.StandardOutput.ReadToEnd()
            pProgram.WaitForExit()
            Return strOutput
        End Using
    End Function

    <Fact>
    Public Sub HelpAndServiceModeHonourTheFolderAndLevelOptions()
        Dim strFolder = Path.Combine(Path.GetTempPath(), "pcs-" & Guid.NewGuid().ToString("N"))

        ' The help text must document the -configfolder option.
        Assert.Contains("-configfolder <folder>", RunProgram("-?"))
        ' Both service-mode runs use one folder and one log file. The first runs at lower-case
        ' warning, so its info lines are dropped; the second runs at mixed-case Info.
        RunProgram($"-service -configfolder ""{strFolder}"" -logfolder ""{strFolder}/logs"" -loglevel warning")
        RunProgram($"-service -configfolder ""{strFolder}"" -logfolder ""{strFolder}/logs"" -loglevel Info")

        ' The settings file is created in the given config folder.
        Assert.True(File.Exists(Path.Combine(strFolder, "settings.xml")))
        Dim strLog = File.ReadAllText(Directory.GetFiles(Path.Combine(strFolder, "logs"), "Log*").Single())
        Assert.Contains("[INFO] Starting in Windows Service mode.", strLog)
        ' Exactly one start-up line is expected: the warning-level run must not write it. This
        ' shows the level option is read in either letter case.
        Assert.Single(strLog.Split({vbLf}, StringSplitOptions.None).Where(Function(l) l.Contains("PCS Service starting up.")))
    End Sub
End Class

Public Class SettingsTests
    Public Sub New()
        ' ApplicationDataFolder is shared state. Each test gets its own folder, so settings files
        ' from other tests or from the machine are never read.
        ApplicationDataFolder = Path.Combine(Path.GetTempPath(), "pcs-" & Guid.NewGuid().ToString("N"))
    End Sub

    <Fact>
    Public Sub SettingsSaveAndLoadBack()
        Dim scSettings As New SettingsContainer With {.BartenderPath = "/opt/bartend.exe", .LogLevel = Valtatia.Logging.LogLevel.Debug}
        scSettings.Profiles.Add(New SettingsEntry With {.Name = "Plant 1", .SQLConnectionPCS = "pcs", .SQLConnectionSMS = "sms"})
        ' SaveSettings writes into ApplicationDataFolder, which is also where LoadSettings reads
        ' from.
        scSettings.SaveSettings()

        Dim scLoaded = SettingsContainer.LoadSettings()
        Assert.Equal("/opt/bartend.exe", scLoaded.BartenderPath)
        Assert.Equal(Valtatia.Logging.LogLevel.Debug, scLoaded.LogLevel)
        Assert.Equal("sms", scLoaded.Profiles.Single().SQLConnectionSMS)
    End Sub

    <Fact>
    Public Sub BrokenSettingsFallBackToTheBackupAndOldFormatIsImported()
        Dim scSettings As New SettingsContainer
        scSettings.Profiles.Add(New SettingsEntry With {.Name = "Kept"})
        scSettings.SaveSettings()
        ' Truncated XML forces LoadSettings to fall back to the backup file.
        File.WriteAllText(Path.Combine(ApplicationDataFolder, "settings.xml"), "<Settings><Profiles>")

        Assert.Equal("Kept", SettingsContainer.LoadSettings().Profiles.Single().Name)
        ' A second load still finds the kept profile, so the first fallback did not lose the
        ' backup.
        Assert.Equal("Kept", SettingsContainer.LoadSettings().Profiles.Single().Name)

        ' A top-level SQLConnectionPCS with no Profiles element is the older format, which is
        ' imported as a single profile.
        File.WriteAllText(Path.Combine(ApplicationDataFolder, "settings.xml"), "<Settings><SQLConnectionPCS>Data Source=old</SQLConnectionPCS></Settings>")
        Dim seImported = SettingsContainer.LoadSettings().Profiles.Single()
        Assert.Equal("Imported profile", seImported.Name)
        Assert.Equal("Data Source=old", seImported.SQLConnectionPCS)
        File.Delete(Path.Combine(ApplicationDataFolder, "settings_backup.xml"))
        File.Delete(Path.Combine(ApplicationDataFolder, "settings.xml"))
        ' With neither the settings file nor its backup present, loading throws rather than
        ' returning empty settings.
        Assert.ThrowsAny(Of Exception)(Function() SettingsContainer.LoadSettings())
    End Sub
End Class
