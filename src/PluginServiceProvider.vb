Imports PlantControlSystem.Service.DataContracts
Imports Valtatia.Logging

''' <summary>
''' The services a plugin task may ask for, by interface type: the profile's config values,
''' BarTender label printing and a logger that names the task.
''' </summary>
Public Class PluginServiceProvider
	Implements IServiceProvider

	Private ReadOnly m_dicServices As New Dictionary(Of Type, Object)

	Public Sub New(spProfile As ServiceProfile, strTaskName As String)
		m_dicServices(GetType(IPluginConfigService)) = New PluginConfigService(spProfile)
		m_dicServices(GetType(IPluginBarTenderService)) = New PluginBarTenderService(Settings.BartenderPath)
		m_dicServices(GetType(IPluginLoggerService)) = New PluginLoggerService(strTaskName)
	End Sub

	Public Function GetServiceInterfaces() As List(Of Type)
		Return m_dicServices.Keys.ToList()
	End Function

	''' <summary>
	''' Nothing for a type that is not offered.
	''' </summary>
	Public Function GetService(tType As Type) As Object Implements IServiceProvider.GetService
		Dim objService As Object = Nothing
		m_dicServices.TryGetValue(tType, objService)
		Return objService
	End Function

	Public Function GetService(Of T)() As T
		Return DirectCast(GetService(GetType(T)), T)
	End Function

	Private Class PluginLoggerService
		Implements IPluginLoggerService

		Private ReadOnly m_strTaskName As String

		Public Sub New(strTaskName As String)
			m_strTaskName = strTaskName
		End Sub

		Public Sub LogError(strMessage As String) Implements IPluginLoggerService.LogError
			Log.LogError(m_strTaskName, strMessage)
		End Sub
	End Class

End Class
