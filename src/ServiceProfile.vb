''' <summary>
''' One profile of settings.xml with its PCS Config values and its scheduled tasks.
''' </summary>
Public Class ServiceProfile
	Public ReadOnly Property Settings As SettingsEntry
	Public ReadOnly Property Config As ConfigContainer
	Public ReadOnly Property ServiceTasks As New ScheduledTaskCollection

	Public ReadOnly Property Name As String
		Get
			Return Settings.Name
		End Get
	End Property

	Public Sub New(seSettings As SettingsEntry, ccConfig As ConfigContainer)
		Settings = seSettings
		Config = ccConfig
	End Sub
End Class
