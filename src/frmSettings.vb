Imports System.IO
Imports System.Xml.Serialization

''' <summary>
''' Edits a copy of the global Settings. OK puts the copy in place and saves settings.xml; Cancel
''' leaves the global Settings as they were.
''' </summary>
Public Class frmSettings

    Private m_scSettings As SettingsContainer

    Private Sub frmSettings_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        ' An XML round trip gives a deep copy, profiles included, the same way settings.xml is
        ' read.
        Dim xsSerializer As New XmlSerializer(GetType(SettingsContainer))
        Using msCopy As New MemoryStream
            xsSerializer.Serialize(msCopy, Settings)
            msCopy.Position = 0
            m_scSettings = DirectCast(xsSerializer.Deserialize(msCopy), SettingsContainer)
        End Using
        pgSettings.SelectedObject = m_scSettings
    End Sub

    Private Sub butOk_Click(sender As System.Object, e As System.EventArgs) Handles butOk.Click
        Settings = m_scSettings
        Settings.SaveSettings()
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub butCancel_Click(sender As System.Object, e As System.EventArgs) Handles butCancel.Click
        DialogResult = DialogResult.Cancel
        Close()
    End Sub

End Class
