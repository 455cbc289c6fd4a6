''' <summary>
''' Holds process-wide state: the loaded settings and the data and log folder paths. Each folder is
''' computed lazily under the machine-wide common application data folder unless a setter assigns it
''' first.
''' </summary>
Module modGlobals
	Private m_strApplicationConfigFolder As String
	Private m_StrApplicationLogFolder As String

	''' <summary>
	''' Global application settings.
	''' </summary>
	Public Property Settings As SettingsContainer

	''' <summary>
	''' Stores the data folder.
	''' </summary>
	Public Property ApplicationDataFolder As String
		Get
			' The default is built only while the field is Nothing, so setting Nothing brings the
			' default back on the next read.
			If m_strApplicationConfigFolder Is Nothing Then
				m_strApplicationConfigFolder = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Valtatia\PCS Service")
			End If
			Return m_strApplicationConfigFolder
		End Get
		Set(value As String)
			m_strApplicationConfigFolder = value
		End Set
	End Property

	''' <summary>
	''' Stores the folder for log files.
	''' </summary>
	Public Property ApplicationLogFolder As String
		Get
			If m_StrApplicationLogFolder Is Nothing Then
				' This default is a Logs subfolder of the default data folder, but it is stored
				' separately. Overriding the data folder does not move the logs.
				m_StrApplicationLogFolder = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Valtatia\PCS Service\Logs")
			End If
			Return m_StrApplicationLogFolder
		End Get
		Set(value As String)
			m_StrApplicationLogFolder = value
		End Set
	End Property
End Module
