Imports System.Data.SqlClient
Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the SQL Server stand-in of stubs/ on a free local port with its own data folder, for
''' the whole test run, and makes fresh databases from the scripts in stubs/sql.
''' </summary>
Public Class SqlServerFixture
    Implements IDisposable

    ''' <summary>
    ''' Found once by walking up from the test output folder; other test classes use it to reach the
    ''' files under stubs.
    ''' </summary>
    Public Shared ReadOnly RepositoryFolder As String = FindRepositoryFolder()

    Private ReadOnly m_pServer As Process
    Private ReadOnly m_intPort As Integer

    Public Sub New()
        ' Port 0 lets the OS assign a free port. The listener is stopped right away so the server
        ' process can bind that port.
        Dim tlListener As New TcpListener(IPAddress.Loopback, 0)
        tlListener.Start()
        m_intPort = CType(tlListener.LocalEndpoint, IPEndPoint).Port
        tlListener.Stop()

        ' A separate data folder for each run keeps databases from earlier runs out of this one.
        Dim strData As String = Path.Combine(Path.GetTempPath(), "pcs-sql-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(strData)
        ' The server process gets the port and data folder as arguments. Standard output is
        ' redirected so its start-up line can be awaited.
        m_pServer = Process.Start(New ProcessStartInfo("dotnet", $"""{Path.Combine(RepositoryFolder, "stubs", "SqlServerStandIn", "bin", "Debug", "net10.0", "SqlServerStandIn.dll")}"" {m_intPort} ""{strData}""") With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
        ' Blocks until the server prints a line starting with Listening. If output ends before
        ' that, the process has exited, and the fixture fails for the whole collection.
        Do
            Dim strLine As String = m_pServer.StandardOutput.ReadLine()
            If strLine Is Nothing Then Throw New InvalidOperationException("The SQL Server stand-in did not start.")
            If strLine.StartsWith("Listening") Then Exit Do
        Loop
    End Sub

    ''' <summary>
    ''' A new, empty database made by the script stubs/sql/{script}.sql; Nothing makes no tables.
    ''' </summary>
    Public Function NewDatabase(strScript As String) As String
        ' A random catalog name on each call gives every test databases no other test has touched.
        Dim strConnection As String = $"Data Source=127.0.0.1,{m_intPort};Initial Catalog=db{Guid.NewGuid():N};User ID=sa;Password=x"
        If strScript IsNot Nothing Then
            Using scConnection As New SqlConnection(strConnection)
                scConnection.Open()
                ' The whole script text is sent as a single command.
                Using scComm As New SqlCommand(File.ReadAllText(Path.Combine(RepositoryFolder, "stubs", "sql", strScript & ".sql")), scConnection)
                    scComm.ExecuteNonQuery()
                End Using
            End Using
        End If
        Return strConnection
    End Function

    ''' <summary>
    ''' A profile whose PCS and SMS databases are new ones made by the scripts.
    ''' </summary>
    Public Function NewProfile(strName As String) As SettingsEntry
        Return New SettingsEntry With {.Name = strName, .SQLConnectionPCS = NewDatabase("pcs-database"), .SQLConnectionSMS = NewDatabase("sms-database")}
    End Function

    ''' <summary>
    ''' Opens a new connection on each call. ExecuteScalar returns the first column of the first
    ''' row, or Nothing when no row comes back; tests also use it for updates and table creation.
    ''' </summary>
    Public Shared Function Scalar(strConnection As String, strSql As String) As Object
        Using scConnection As New SqlConnection(strConnection)
            scConnection.Open()
            Using scComm As New SqlCommand(strSql, scConnection)
                Return scComm.ExecuteScalar()
            End Using
        End Using
    End Function

    Private Shared Function FindRepositoryFolder() As String
        Dim diFolder As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        ' Stops at the folder holding the solution file. If no such folder exists, Parent
        ' eventually becomes Nothing and reading FullName throws.
        Do Until File.Exists(Path.Combine(diFolder.FullName, "PCSService.slnx"))
            diFolder = diFolder.Parent
        Loop
        Return diFolder.FullName
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kills the server when the collection ends, unless it has already exited; its data folder
        ' is left in place.
        If Not m_pServer.HasExited Then m_pServer.Kill()
    End Sub
End Class

''' <summary>
''' Ties the "SqlServer" collection name to the fixture, so xUnit creates one fixture for every
''' class in that collection and passes it to their constructors.
''' </summary>
<CollectionDefinition("SqlServer")>
Public Class SqlServerCollection
    Implements ICollectionFixture(Of SqlServerFixture)
End Class
