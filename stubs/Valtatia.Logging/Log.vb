' Stand-in for the maker's Valtatia.Logging library: the log levels, the shared Log and its
' listeners (file, console and the debug screen's panel), with only the members PCSService calls.

Public Enum LogLevel
    Debug
    Info
    Warning
    [Error]
    Fatal
End Enum

''' <summary>
''' Receives every entry at or above its MinLogLevel.
''' </summary>
Public Interface ILogListener
    Property MinLogLevel As LogLevel
    Sub Write(llLevel As LogLevel, strLine As String)
End Interface

Public NotInheritable Class Log
    Private Shared ReadOnly s_lstListeners As New List(Of ILogListener)

    Private Sub New()
    End Sub

    Public Shared Sub AddListener(llListener As ILogListener)
        SyncLock s_lstListeners
            If Not s_lstListeners.Contains(llListener) Then s_lstListeners.Add(llListener)
        End SyncLock
    End Sub

    Public Shared Sub RemoveListener(llListener As ILogListener)
        SyncLock s_lstListeners
            s_lstListeners.Remove(llListener)
        End SyncLock
    End Sub

    Public Shared Sub LogDebug(strMessage As String)
        Write(LogLevel.Debug, Nothing, strMessage, Nothing)
    End Sub

    Public Shared Sub LogDebug(strTag As String, strMessage As String)
        Write(LogLevel.Debug, strTag, strMessage, Nothing)
    End Sub

    Public Shared Sub LogInfo(strMessage As String)
        Write(LogLevel.Info, Nothing, strMessage, Nothing)
    End Sub

    Public Shared Sub LogWarning(strMessage As String)
        Write(LogLevel.Warning, Nothing, strMessage, Nothing)
    End Sub

    Public Shared Sub LogWarning(strTag As String, strMessage As String)
        Write(LogLevel.Warning, strTag, strMessage, Nothing)
    End Sub

    Public Shared Sub LogError(strMessage As String)
        Write(LogLevel.Error, Nothing, strMessage, Nothing)
    End Sub

    Public Shared Sub LogError(strTag As String, strMessage As String)
        Write(LogLevel.Error, strTag, strMessage, Nothing)
    End Sub

    Public Shared Sub LogError(strMessage As String, exError As Exception)
        Write(LogLevel.Error, Nothing, strMessage, exError)
    End Sub

    Public Shared Sub LogFatal(strMessage As String, exError As Exception)
        Write(LogLevel.Fatal, Nothing, strMessage, exError)
    End Sub

    ''' <summary>
    ''' One line per entry: time, level, optional tag, message, then the exception's full text.
    ''' </summary>
    Private Shared Sub Write(llLevel As LogLevel, strTag As String, strMessage As String, exError As Exception)
        Dim strLine As String = $"{Date.Now:yyyy-MM-dd HH:mm:ss.fff} [{llLevel.ToString().ToUpper()}] " &
                                If(String.IsNullOrEmpty(strTag), String.Empty, $"{strTag}: ") & strMessage &
                                If(exError Is Nothing, String.Empty, Environment.NewLine & exError.ToString())
        Dim allListeners As ILogListener()

        SyncLock s_lstListeners
            allListeners = s_lstListeners.ToArray()
        End SyncLock

        For Each llListener In allListeners
            If llLevel >= llListener.MinLogLevel Then llListener.Write(llLevel, strLine)
        Next
    End Sub
End Class

''' <summary>
''' Appends to "{prefix}-{yyyyMMdd}.log" in the given folder, creating the folder.
''' </summary>
Public Class FileLogListener
    Implements ILogListener

    Private ReadOnly m_strFolder As String
    Private ReadOnly m_strPrefix As String
    Private ReadOnly m_objLock As New Object

    Public Property MinLogLevel As LogLevel Implements ILogListener.MinLogLevel

    Public Sub New(llMinLevel As LogLevel, strFolder As String, strPrefix As String)
        MinLogLevel = llMinLevel
        m_strFolder = strFolder
        m_strPrefix = strPrefix
    End Sub

    Public Sub Write(llLevel As LogLevel, strLine As String) Implements ILogListener.Write
        SyncLock m_objLock
            Directory.CreateDirectory(m_strFolder)
            File.AppendAllText(Path.Combine(m_strFolder, $"{m_strPrefix}-{Date.Now:yyyyMMdd}.log"), strLine & Environment.NewLine)
        End SyncLock
    End Sub
End Class

Public Class ConsoleLogListener
    Implements ILogListener

    Public Property MinLogLevel As LogLevel Implements ILogListener.MinLogLevel

    Public Sub New(llMinLevel As LogLevel)
        MinLogLevel = llMinLevel
    End Sub

    Public Sub Write(llLevel As LogLevel, strLine As String) Implements ILogListener.Write
        Console.Out.WriteLine(strLine)
        Console.Out.Flush()
    End Sub
End Class

''' <summary>
''' A read-only text panel that listens to the log while its window exists. Lines written from
''' another thread are handed to the UI thread.
''' </summary>
Public Class ScreenLogListener
    Inherits UserControl
    Implements ILogListener

    Private ReadOnly m_txtLog As New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both, .WordWrap = False, .Dock = DockStyle.Fill}

    Public Property MinLogLevel As LogLevel = LogLevel.Debug Implements ILogListener.MinLogLevel

    Public Sub New()
        Controls.Add(m_txtLog)
    End Sub

    Protected Overrides Sub OnHandleCreated(e As EventArgs)
        MyBase.OnHandleCreated(e)
        Log.AddListener(Me)
    End Sub

    Protected Overrides Sub OnHandleDestroyed(e As EventArgs)
        Log.RemoveListener(Me)
        MyBase.OnHandleDestroyed(e)
    End Sub

    Public Sub Write(llLevel As LogLevel, strLine As String) Implements ILogListener.Write
        If Not IsHandleCreated OrElse IsDisposed Then Return
        If InvokeRequired Then
            BeginInvoke(New Action(Of LogLevel, String)(AddressOf Write), llLevel, strLine)
        Else
            m_txtLog.AppendText(strLine & Environment.NewLine)
        End If
    End Sub
End Class
