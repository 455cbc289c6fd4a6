' Serves as the entry point. It parses the command line, keeps to one running instance, starts
' file logging, loads or creates settings, then runs in service, config or debug mode and finally
' releases the single-instance hold. A -loglevel argument takes precedence over the stored level.
' The config and debug forms run on their own STA thread while the MTA main thread waits for that
' thread to finish.
Imports System.Diagnostics.CodeAnalysis
Imports System.ServiceProcess
Imports System.Threading
Imports Valtatia.Logging

Module modMain
	Private m_fllFileLog As FileLogListener
	Private m_cllConsoleLog As ConsoleLogListener

	Private Enum AppMode
		Service
		Config
		Debug
	End Enum


	<MTAThread>
	Public Sub Main()
		Dim astrArgs() As String = Environment.GetCommandLineArgs()
		Dim i As Integer
		' Service mode is used when no mode switch is given, and the last mode switch on the line
		' wins.
		Dim atmMode As AppMode = AppMode.Service
		Dim llLogLevel As LogLevel = LogLevel.Info
		Dim fLogLevelChanged As Boolean = False

		' Scan the command line for options.
		For i = 1 To astrArgs.Length - 1
			' Index 0 is the executable path, so scanning starts at 1. Help returns before the
			' instance check, logging or settings.
			If astrArgs(i).ToLower = "-?" OrElse astrArgs(i).ToLower = "/?" Then
				' Uh, some help is needed.
				ShowHelp()
				Return

			ElseIf astrArgs(i).ToLower = "-service" OrElse astrArgs(i).ToLower = "/service" Then
				' Start up as as Windows Service.
				atmMode = AppMode.Service

			ElseIf astrArgs(i).ToLower = "-config" OrElse astrArgs(i).ToLower = "/config" Then
				' Start up in config mode
				atmMode = AppMode.Config

			ElseIf astrArgs(i).ToLower = "-debug" OrElse astrArgs(i).ToLower = "/debug" Then
				' Start up in debug mode
				atmMode = AppMode.Debug

			ElseIf (astrArgs(i).ToLower = "-configfolder" OrElse astrArgs(i).ToLower = "/configfolder") AndAlso i + 1 < astrArgs.Length Then
				' Options that take a value consume the next argument by advancing i; for example
				' "-configfolder D:\cfg" sets the folder and skips "D:\cfg". As the last argument
				' the option is ignored.
				i += 1
				ApplicationDataFolder = astrArgs(i)

			ElseIf (astrArgs(i).ToLower = "-logfolder" OrElse astrArgs(i).ToLower = "/logfolder") AndAlso i + 1 < astrArgs.Length Then
				i += 1
				ApplicationLogFolder = astrArgs(i)
			ElseIf (astrArgs(i).ToLower = "-loglevel" OrElse astrArgs(i).ToLower = "/loglevel") AndAlso i + 1 < astrArgs.Length Then
				i += 1
				' Parsing ignores case, so "debug" matches Debug. An unrecognised name makes
				' Enum.Parse throw.
				llLogLevel = [Enum].Parse(GetType(LogLevel), astrArgs(i), True)
				fLogLevelChanged = True
			End If
		Next

		' If we're already running, no reason to run again.
		If Not SingleAppDetector.TryGrabSingleInstance() Then
			' Notify the user if we're in forground mode.
			If atmMode = AppMode.Config OrElse atmMode = AppMode.Debug Then
				' Only the foreground modes show this message; service mode simply exits.
				MessageBox.Show("PCS Service is already running on this system. Close the other instance before trying to open a new one.",
								"PCS Service",
								MessageBoxButtons.OK,
								MessageBoxIcon.Error)
			End If

			Exit Sub
		End If

		m_fllFileLog = New FileLogListener(llLogLevel, ApplicationLogFolder, "Log")
		Log.AddListener(m_fllFileLog)

		Try
			' Load settings.
			Settings = SettingsContainer.LoadSettings()
		Catch ex As Exception
			' This runs only when LoadSettings throws, for example when both the main and the
			' backup file are unreadable. It writes a default file.
			Log.LogInfo("Settings file not found, creating default.")
			Settings = New SettingsContainer()
			Settings.SaveSettings()
		End Try

		' Adjust console log level to startup parameters or settings
		If Not fLogLevelChanged Then
			' The stored level applies only when no -loglevel was given.
			llLogLevel = Settings.LogLevel
		End If
		m_fllFileLog.MinLogLevel = llLogLevel

		' Add console logging if there is such window
		m_cllConsoleLog = New ConsoleLogListener(llLogLevel)
		Log.AddListener(m_cllConsoleLog)

		' OK, now it's time to start the service.
		Log.LogInfo("PCS Service starting up.")
		Log.LogInfo("Version: " & My.Application.Info.Version.ToString())
		Log.LogInfo("Command line arguments: " & String.Join(" ", astrArgs))
		Log.LogInfo("Application data folder: " & ApplicationDataFolder)
		Log.LogInfo("Application log folder: " & ApplicationLogFolder)
		Log.LogInfo("Current log level is: " & llLogLevel.ToString())

		Try
			' Each Start call blocks until its mode ends, so the lines after this block run only
			' at shutdown.
			Select Case atmMode
				Case AppMode.Service
					Log.LogInfo("Starting in Windows Service mode.")
					StartService()

				Case AppMode.Config
					Application.EnableVisualStyles()
					Log.LogInfo("Starting in Config mode.")
					StartConfig()

				Case AppMode.Debug
					Application.EnableVisualStyles()
					Log.LogInfo("Starting in Debug Console mode.")
					StartDebugConsole()

			End Select
		Catch ex As Exception
			Log.LogFatal("Fatal error caught in Main()", ex)
		End Try

		' Agents should be stopped at this point.
		Log.LogInfo("PCS Service stopped.")

		' We're not running anymore, so release the single instance mutex.
		SingleAppDetector.ReleaseSingleInstance()
	End Sub

	Private Sub ShowHelp()
		Console.WriteLine("Command line options:")
		Console.WriteLine("    -service                 Start as a Windows service")
		Console.WriteLine("    -config                  Show configuration dialog")
		Console.WriteLine("    -debug                   Show debug dialog")
		Console.WriteLine("    -configfolder <folder>   Override the service configuration folder")
		Console.WriteLine("    -logfolder <folder>      Override the service log folder")
	End Sub

	Private Sub StartService()
		Log.LogInfo("Starting service")
		' ServiceBase.Run blocks until the service control manager stops the service.
		ServiceBase.Run(New ServiceBase() {New PlantControlSystemService()})
		Log.LogInfo("Service exited")
	End Sub

	Private Sub StartConfig()
		Dim stpThread As New StaThreadProc()

		Log.LogInfo("Starting configuration")
		' WinForms needs an STA thread, while Main is marked MTAThread, so the form runs on a
		' separate thread.
		stpThread.Run(Sub()
				  Using f As New frmServiceConfig()
					  Application.Run(f)
				  End Using
			  End Sub)

		Log.LogInfo("Configuration exited")
	End Sub

	Private Sub StartDebugConsole()
		Dim stpThread As New StaThreadProc()

		Log.LogInfo("Starting debug console")
		stpThread.Run(Sub()
				  Using f As New frmDebug()
					  Application.Run(f)
				  End Using
			  End Sub)

		Log.LogInfo("Debug console exited")
	End Sub

	Private Class StaThreadProc
		Private m_tThread As System.Threading.Thread
		''' <summary>
		''' The event starts unsignalled and is never reset, so each instance serves only one Run
		''' call.
		''' </summary>
		Private m_mreThreadExit As New ManualResetEvent(False)
		Private m_aAction As [Action]

		Public Sub New()

		End Sub

		Public Sub Run(aAction As [Action])
			m_aAction = aAction

			' Run on the STA thread
			m_tThread = New Thread(AddressOf ThreadProc)
			' The apartment state must be set before Start, because it cannot be changed once the
			' thread is running.
			m_tThread.SetApartmentState(ApartmentState.STA)
			m_tThread.Start()

			' Wait for shutdown
			m_mreThreadExit.WaitOne()
		End Sub

		Private Sub ThreadProc()
			Try
				m_aAction.Invoke()
			Catch ex As Exception
				' Catching the exception lets the event below still be set, so Run does not wait
				' forever.
				Log.LogFatal("Fatal exception in STAThread container", ex)
			End Try

			' Signal that we are done.
			m_mreThreadExit.Set()
		End Sub

	End Class
End Module
