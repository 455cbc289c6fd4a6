Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.IO
Imports System.Xml.Serialization
Imports Valtatia.Logging
Imports Newtonsoft.Json

''' <summary>
''' OldSettings shares the "Settings" root, so the same file can be read as either type.
''' </summary>
<Serializable()> _
<XmlRoot("Settings")> _
Public Class SettingsContainer

	''' <summary>
	''' Helper class to import older settings.
	''' </summary>
	<Serializable()> _
	<XmlRoot("Settings")>
	Public Class OldSettings
		''' <summary>
		''' Only this element is read from an older file. XmlSerializer skips elements it does not
		''' recognize.
		''' </summary>
		Public Property SQLConnectionPCS As String
	End Class

	<Description("A series of connections to PCS")> _
	Public ReadOnly Property Profiles As List(Of SettingsEntry) = New List(Of SettingsEntry)
	<Description("How much logging to do.")> _
	<DefaultValue(LogLevel.Info)>
	Public Property LogLevel As LogLevel = LogLevel.Info
	<Description("Where to find the Bartender executable.")> _
	<Editor(GetType(UIBartenderPathEditor), GetType(UITypeEditor))> _
	<DefaultValue("C:\Program Files\Seagull\BarTender\7.76\Bartend.exe")> _
	Public Property BartenderPath As String = "C:\Program Files\Seagull\BarTender\7.76\Bartend.exe"

	Public Sub SaveSettings()
		Dim fiSettingsFile As FileInfo = New FileInfo(Path.Combine(ApplicationDataFolder, "settings.xml"))

		If Not fiSettingsFile.Directory.Exists Then fiSettingsFile.Directory.Create()

		' Attempt to serialize settings.
		Try
			' FileMode.Create truncates the file first. If serialization fails partway,
			' settings.xml is left incomplete, but the backup is copied only after a full write,
			' so it keeps the last good version.
			Using fsFile As FileStream = New FileStream(fiSettingsFile.FullName, FileMode.Create)
				Dim xsSerializer As XmlSerializer = New XmlSerializer(GetType(SettingsContainer))

				xsSerializer.Serialize(fsFile, Me)
				fsFile.Flush()
				fsFile.Close()
			End Using

			' Make a backup.
			File.Copy(Path.Combine(ApplicationDataFolder, "settings.xml"), Path.Combine(ApplicationDataFolder, "settings_backup.xml"), True)
		Catch ex As Exception
			Log.LogError("Error saving settings", ex)
		End Try
	End Sub

	''' <summary>
	''' Loads application settings from disk, falling back to the backup file if the settings file cannot be read.
	''' </summary>
	Public Shared Function LoadSettings() As SettingsContainer
		Dim contResult As SettingsContainer
		Dim olOld As OldSettings

		Try
			' A failure here is ignored. The loads below then throw, which sends control to the
			' backup path or to the caller.
			If Not Directory.Exists(ApplicationDataFolder) Then Directory.CreateDirectory(ApplicationDataFolder)
		Catch ex As Exception
		End Try

		Try
			contResult = LoadSettings(Of SettingsContainer)(Path.Combine(ApplicationDataFolder, "settings.xml"))

			' An empty profile list is treated as the older format. The file is reread, and its
			' one connection becomes "Imported profile". Nothing is saved here.
			If contResult.Profiles.Count = 0 Then
				' Maybe try an old version.
				olOld = LoadSettings(Of OldSettings)(Path.Combine(ApplicationDataFolder, "settings.xml"))
				If olOld IsNot Nothing Then
					If olOld.SQLConnectionPCS IsNot Nothing Then
						contResult.Profiles.Add(New SettingsEntry With {
							.Name = "Imported profile",
							.SQLConnectionPCS = olOld.SQLConnectionPCS
						})
					End If
				End If
			End If

		Catch ex As Exception
			' Try the backup file.
			contResult = LoadSettings(Of SettingsContainer)(Path.Combine(ApplicationDataFolder, "settings_backup.xml"))
			' If the backup also failed to load, that exception has already gone to the caller.
			' Restoring settings.xml from the backup is best-effort.
			Try
				File.Copy(Path.Combine(ApplicationDataFolder, "settings_backup.xml"), Path.Combine(ApplicationDataFolder, "settings.xml"), True)
			Catch ex2 As Exception

			End Try
		End Try

		Return contResult
	End Function

	''' <summary>
	''' Loads settings of the given type from a file.  Throws if the file is not found.
	''' </summary>
	Private Shared Function LoadSettings(Of T As New)(strPath As String) As T
		Dim fiSettingsFile As FileInfo
		Dim result As T

		' Check for the existence of the settings file.
		fiSettingsFile = New FileInfo(strPath)

		' Create the settings directory if it does not exist.
		If Not fiSettingsFile.Directory.Exists Then fiSettingsFile.Directory.Create()

		' Fail if the file does not exist.
		If fiSettingsFile.Exists Then
			' Read the settings file from the disk.
			Using fsFile As FileStream = New FileStream(fiSettingsFile.FullName, FileMode.Open)
				Dim xsSerializer As XmlSerializer = New XmlSerializer(GetType(T))

				' A malformed file throws InvalidOperationException here, which makes the caller
				' fall back to the backup.
				result = DirectCast(xsSerializer.Deserialize(fsFile), T)
				fsFile.Close()
			End Using
		Else
			Throw New FileNotFoundException("Settings file not found.", strPath)
		End If

		Return result
	End Function

End Class
