Imports System.Threading
Imports Valtatia.Logging

''' <summary>
''' While it lives, runs every profile's due tasks on its own thread, again and again, and stamps
''' each run into the task's row. Dispose ends the loop and waits for it.
''' </summary>
Public Class TaskDaemon
	Implements IDisposable

	Private Const POLL_SECONDS As Integer = 10

	Private ReadOnly m_mreStop As New ManualResetEvent(False)
	Private ReadOnly m_tThread As Thread

	Public Sub New()
		m_tThread = New Thread(AddressOf Run) With {.IsBackground = True, .Name = "TaskDaemon"}
		m_tThread.Start()
	End Sub

	Private Sub Run()
		Dim dicProfiles As New Dictionary(Of SettingsEntry, ServiceProfile)

		Log.LogInfo("Task daemon started.")
		For Each strError In Plugins.LoadPlugins()
			Log.LogError("Plugin load error: " & strError)
		Next

		Do
			For Each seEntry In Settings.Profiles
				Try
					' A profile whose database can't be reached is tried again on the next round.
					If Not dicProfiles.ContainsKey(seEntry) Then
						ServiceTask.InstallPlugins(seEntry.SQLConnectionPCS)
						dicProfiles(seEntry) = New ServiceProfile(seEntry, ConfigContainer.Load(seEntry.SQLConnectionPCS))
					End If
					RunDueTasks(dicProfiles(seEntry))
				Catch ex As Exception
					Log.LogError($"Error processing profile ""{seEntry.Name}""", ex)
				End Try
				If m_mreStop.WaitOne(0) Then Exit For
			Next
		Loop Until m_mreStop.WaitOne(TimeSpan.FromSeconds(POLL_SECONDS))

		Log.LogInfo("Task daemon stopped.")
	End Sub

	Private Sub RunDueTasks(spProfile As ServiceProfile)
		ServiceTask.GetServiceTasks(spProfile)

		For Each stTask In spProfile.ServiceTasks.Where(Function(st) st.ServiceTasksActive AndAlso st.ServiceTasksTypeActive AndAlso st.NextSchedule <= Date.Now).ToList()
			Dim blnSuccess As Boolean = False

			Try
				Log.LogInfo($"Running task {stTask.ServiceTasksID} - {stTask.ServiceTasksDescription} ({spProfile.Name})")
				stTask.ExecuteTaskAsync(Date.Now).GetAwaiter().GetResult()
				blnSuccess = True
			Catch ex As Exception
				Log.LogError($"Task {stTask.ServiceTasksID} - {stTask.ServiceTasksDescription} ({spProfile.Name}) failed", ex)
			End Try

			stTask.UpdateTaskLastExecuted()
			Log.LogInfo($"Task {stTask.ServiceTasksID} next runs at {stTask.UpdateTaskNextSchedule(blnSuccess):yyyy-MM-dd HH:mm:ss}")
			stTask.SaveSchedule()

			If m_mreStop.WaitOne(0) Then Exit For
		Next
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		m_mreStop.Set()
		m_tThread.Join()
	End Sub

End Class
