Imports Valtatia.Logging

Public Class LogTests
    <Fact>
    Public Sub ListenerGetsOnlyEntriesAtOrAboveItsLevel()
        Dim strFolder = IO.Path.Combine(IO.Path.GetTempPath(), "logtest-" & Guid.NewGuid().ToString("N"))
        ' The listener is set to Warning level and writes files named Log* into a folder of its
        ' own.
        Dim fll As New FileLogListener(LogLevel.Warning, strFolder, "Log")
        Log.AddListener(fll)
        Try
            Log.LogInfo("below the level")
            Log.LogWarning("Tag", "at the level")
            Log.LogError("above the level", New InvalidOperationException("boom"))
        Finally
            ' Removing the listener in Finally stops it receiving entries from later tests, since
            ' Log is used through shared members.
            Log.RemoveListener(fll)
        End Try
        ' Single also asserts that exactly one log file was written.
        Dim strText = IO.File.ReadAllText(IO.Directory.GetFiles(strFolder, "Log*").Single())
        Assert.DoesNotContain("below the level", strText)
        Assert.Contains("[WARNING] Tag: at the level", strText)
        Assert.Contains("InvalidOperationException: boom", strText)
    End Sub
End Class
