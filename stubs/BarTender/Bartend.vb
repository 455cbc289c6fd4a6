' Stand-in for the BarTender label printing program. It prints nothing: each start appends one
' line with its time and command line (/F=file /P /S /MAX /C=qty /?prompt=value) to
' Bartend-requests.log beside this program, or to the file named by BARTENDER_REQUEST_LOG.

Module Bartend
    Sub Main(astrArgs As String())
        Dim strLog As String = If(Environment.GetEnvironmentVariable("BARTENDER_REQUEST_LOG"),
                                  IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Bartend-requests.log"))
        IO.File.AppendAllText(strLog, $"{Date.Now:yyyy-MM-dd HH:mm:ss} {String.Join(" ", astrArgs)}{Environment.NewLine}")
    End Sub
End Module
