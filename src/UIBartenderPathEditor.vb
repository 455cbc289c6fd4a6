' Provides three property-grid editors that each open a modal dialog for one string property: a
' folder, an executable path or a connection string. Each one returns the incoming value unchanged
' when no editor service is available or the value is Nothing. The value is replaced only when its
' dialog closes with OK, so cancelling keeps the old setting. A non-string value makes the
' DirectCast throw.
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Windows.Forms
Imports System.Windows.Forms.Design

Public Class UIFolderSelectEditor
	Inherits UITypeEditor

	Public Overrides Function GetEditStyle(context As ITypeDescriptorContext) As UITypeEditorEditStyle
		' Modal makes the grid show an ellipsis button, and clicking it calls EditValue.
		Return UITypeEditorEditStyle.Modal
	End Function

	Public Overrides Function EditValue(context As ITypeDescriptorContext, provider As IServiceProvider, value As Object) As Object
		Dim wfesEditorSvc As IWindowsFormsEditorService = DirectCast(provider.GetService(GetType(IWindowsFormsEditorService)), IWindowsFormsEditorService)
		Dim strPath As String = DirectCast(value, String)

		' An unset (Nothing) property skips the dialog entirely and cannot be filled in through
		' this editor.
		If wfesEditorSvc Is Nothing OrElse strPath Is Nothing Then
			Return value
		End If

		Using fbd As New FolderBrowserDialog()
			fbd.ShowNewFolderButton = True
			' The browser opens at the folder currently stored.
			fbd.SelectedPath = value

			If fbd.ShowDialog() = DialogResult.OK Then
				value = fbd.SelectedPath
			End If
		End Using

		Return value
	End Function
End Class

Public Class UIBartenderPathEditor
	Inherits UITypeEditor

	Public Overrides Function GetEditStyle(context As ITypeDescriptorContext) As UITypeEditorEditStyle
		Return UITypeEditorEditStyle.Modal
	End Function

	Public Overrides Function EditValue(context As ITypeDescriptorContext, provider As IServiceProvider, value As Object) As Object
		Dim wfesEditorSvc As IWindowsFormsEditorService = DirectCast(provider.GetService(GetType(IWindowsFormsEditorService)), IWindowsFormsEditorService)
		Dim strPath As String = DirectCast(value, String)

		If wfesEditorSvc Is Nothing OrElse strPath Is Nothing Then
			Return value
		End If

		Using fd As New OpenFileDialog()
			fd.Title = "Select Bartender application"
			' Each pair is label|pattern. The first entry matches only that one exact file name,
			' and the later entries widen the choice to any .exe or any file.
			fd.Filter = "Bartender Application|bartend.exe|All Executables|*.exe|All Files (*.*)|*.*"
			' Restores the process's current directory after the dialog closes, so browsing does
			' not change relative-path resolution.
			fd.RestoreDirectory = True
			fd.FileName = value

			If fd.ShowDialog() = DialogResult.OK Then
				value = fd.FileName
			End If
		End Using

		Return value
	End Function
End Class

Public Class UIConnectionStringEditor
	Inherits UITypeEditor

	Public Overrides Function GetEditStyle(context As ITypeDescriptorContext) As UITypeEditorEditStyle
		Return UITypeEditorEditStyle.Modal
	End Function

	Public Overrides Function EditValue(context As ITypeDescriptorContext, provider As IServiceProvider, value As Object) As Object
		Dim wfesEditorSvc As IWindowsFormsEditorService = DirectCast(provider.GetService(GetType(IWindowsFormsEditorService)), IWindowsFormsEditorService)
		Dim strConnectionString As String = DirectCast(value, String)

		If wfesEditorSvc Is Nothing OrElse strConnectionString Is Nothing Then
			Return value
		End If

		' The form is disposed when the block ends. Its Value is read back only on OK.
		Using fm As New frmConnectionStringEditor()
			fm.Value = value

			If fm.ShowDialog() = DialogResult.OK Then
				value = fm.Value
			End If
		End Using

		Return value
	End Function
End Class
