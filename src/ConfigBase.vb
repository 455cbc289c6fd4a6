Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Reflection

''' <summary>
''' Maps the properties marked with ConfigEntryAttribute to rows of the Config table
''' (fldConfigKey, fldConfigValue). A missing row keeps the property's default.
''' </summary>
Public MustInherit Class ConfigBase

	Public Shared Function LoadConfig(Of T As {ConfigBase, New})(strConnectionString As String) As T
		Using scConnection As New SqlConnection(strConnectionString)
			scConnection.Open()
			Return LoadConfig(Of T)(scConnection)
		End Using
	End Function

	Public Shared Function LoadConfig(Of T As {ConfigBase, New})(scConnection As SqlConnection) As T
		Dim tResult As New T
		Dim dicValues As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

		Using scComm As New SqlCommand("SELECT [fldConfigKey], [fldConfigValue] FROM [Config]", scConnection)
			Using drReader As SqlDataReader = scComm.ExecuteReader()
				While drReader.Read()
					If Not drReader.IsDBNull(1) Then dicValues(CStr(drReader(0))) = CStr(drReader(1))
				End While
			End Using
		End Using

		For Each piProperty In GetConfigProperties(GetType(T))
			Dim strValue As String = Nothing
			If dicValues.TryGetValue(piProperty.GetCustomAttribute(Of ConfigEntryAttribute)().ConfigName, strValue) Then
				' An enum is stored by member name; anything else in its invariant text form.
				If piProperty.PropertyType.IsEnum Then
					piProperty.SetValue(tResult, [Enum].Parse(piProperty.PropertyType, strValue, True))
				Else
					piProperty.SetValue(tResult, Convert.ChangeType(strValue, piProperty.PropertyType, CultureInfo.InvariantCulture))
				End If
			End If
		Next

		Return tResult
	End Function

	''' <summary>
	''' Writes every entry: update the row, else insert it.
	''' </summary>
	Public Sub Save(strConnectionString As String)
		For Each piProperty In GetConfigProperties(Me.GetType())
			PluginConfigService.SaveConfig(strConnectionString, piProperty.GetCustomAttribute(Of ConfigEntryAttribute)().ConfigName,
										   Convert.ToString(piProperty.GetValue(Me), CultureInfo.InvariantCulture))
		Next
	End Sub

	Private Shared Function GetConfigProperties(tType As Type) As IEnumerable(Of PropertyInfo)
		Return tType.GetProperties().Where(Function(pi) pi.GetCustomAttribute(Of ConfigEntryAttribute)() IsNot Nothing)
	End Function

End Class

''' <summary>
''' The service's own values in a profile's PCS Config table.
''' </summary>
Public Class ConfigContainer
	Inherits ConfigBase

	<Category("Service")>
	<Description("(Integer) Minutes between two runs of an Auto Picking task")>
	<DefaultValue(5)>
	<ConfigEntry("DefaultServiceAutoPickingInterval")>
	Public Property DefaultServiceAutoPickingInterval As Integer = 5

	Public Shared Function Load(strConnectionString As String) As ConfigContainer
		Return LoadConfig(Of ConfigContainer)(strConnectionString)
	End Function

End Class
