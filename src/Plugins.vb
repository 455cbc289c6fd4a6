Imports System.IO
Imports System.Reflection
Imports PlantControlSystem.Service.DataContracts

Namespace Valtatia.PcsServicePlugins

	''' <summary>
	''' The plugin host: task classes come from the DLLs in the Plugins folder beside the program.
	''' </summary>
	Public NotInheritable Class Plugins
		''' <summary>
		''' Guards s_lstTasks: LoadPlugins swaps in a whole new list under it and GetTasks copies
		''' under it, so no reader ever sees a list while it is being filled.
		''' </summary>
		Private Shared ReadOnly s_objLock As New Object
		Private Shared s_lstTasks As New List(Of PluginScheduledTask)

		Private Sub New()
		End Sub

		Public Shared ReadOnly Property PluginFolder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Plugins")

		''' <summary>
		''' Reloads the task list. A DLL that fails to load is skipped, and its error text returned.
		''' </summary>
		Public Shared Function LoadPlugins() As List(Of String)
			Dim lstErrors As New List(Of String)
			Dim lstTasks As New List(Of PluginScheduledTask)

			' When the folder is missing, an empty list with no errors still replaces any tasks
			' loaded before.
			If Directory.Exists(PluginFolder) Then
				For Each strFile In Directory.GetFiles(PluginFolder, "*.dll")
					Try
						Dim aAssembly As Assembly = Assembly.LoadFrom(strFile)
						' Only concrete classes qualify, and one that implements both interfaces
						' is taken as IScheduledTask2 because that test comes first. Without
						' ScheduledTaskAttribute the type name becomes the description, and
						' AutoGenerateUsage counts as True.
						For Each tType In aAssembly.GetTypes().Where(Function(t) t.IsClass AndAlso Not t.IsAbstract)
							Dim staTask = tType.GetCustomAttribute(Of ScheduledTaskAttribute)()
							Dim strDescription As String = If(staTask?.Description, tType.Name)
							If GetType(IScheduledTask2).IsAssignableFrom(tType) Then
								lstTasks.Add(PluginScheduledTask.CreateFromIScheduledTask2(aAssembly, tType, strDescription, staTask?.Usage, tType.GetCustomAttributes(Of ScheduledTask2ParamAttribute)(), If(staTask?.AutoGenerateUsage, True)))
							ElseIf GetType(IScheduledTask).IsAssignableFrom(tType) Then
								lstTasks.Add(PluginScheduledTask.CreateFromIScheduledTask(aAssembly, tType, strDescription, staTask?.Usage))
							End If
						Next
					Catch ex As ReflectionTypeLoadException
						' GetTypes throws this with one loader exception per type that failed, so
						' all their messages are joined after the file name. Other failures keep
						' any tasks already added from that file.
						lstErrors.Add($"{Path.GetFileName(strFile)}: {String.Join("; ", ex.LoaderExceptions.Select(Function(e) e.Message))}")
					Catch ex As Exception
						lstErrors.Add($"{Path.GetFileName(strFile)}: {ex.Message}")
					End Try
				Next
			End If

			SyncLock s_objLock
				s_lstTasks = lstTasks
			End SyncLock
			Return lstErrors
		End Function

		Public Shared Function GetTasks() As List(Of PluginScheduledTask)
			SyncLock s_objLock
				' Returns a copy, so callers may enumerate it while another thread reloads.
				Return s_lstTasks.ToList()
			End SyncLock
		End Function
	End Class

	''' <summary>
	''' Plugin assemblies by name, for the Test Plugins screen.
	''' </summary>
	Public NotInheritable Class Config
		Private Sub New()
		End Sub

		Public Shared ReadOnly Property PluginsCache As New Dictionary(Of String, AssemblyName)

		Public Shared Sub FillPluginsCache(owner As IWin32Window)
			Dim lstErrors = Plugins.LoadPlugins()
			If lstErrors.Count > 0 Then
				MessageBox.Show(owner, String.Join(vbNewLine, lstErrors), "Plugin errors", MessageBoxButtons.OK, MessageBoxIcon.Warning)
			End If

			' Keyed by the assembly's simple name, so a DLL with several tasks makes one entry.
			PluginsCache.Clear()
			For Each pstTask In Plugins.GetTasks()
				PluginsCache(pstTask.AssemblyRef.GetName().Name) = pstTask.AssemblyRef.GetName()
			Next
		End Sub
	End Class

End Namespace
