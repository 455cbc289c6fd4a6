Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Text

''' <summary>
''' A row of ServiceTasks as the daemon and the debug screen run it.
''' </summary>
Public Class ServiceTask
	Inherits TaskSchedule

	Public ReadOnly Property Profile As ServiceProfile
	Public ReadOnly Property ServiceTasksID As Long
	Public ReadOnly Property ServiceTasksDescription As String
	Public ReadOnly Property ServiceTasksActive As Boolean
	Public ReadOnly Property ServiceTasksTypeActive As Boolean
	Public ReadOnly Property ServiceTasksTypeDescription As String
	Public ReadOnly Property ServiceTasksPriority As Integer
	Public ReadOnly Property ServiceTasksParameters As String

	''' <summary>
	''' Reads one row of the query in GetServiceTasks, so these column names must match its SELECT.
	''' A null parameters column becomes Nothing, which ParseParameters treats as no parameters.
	''' </summary>
	Private Sub New(spProfile As ServiceProfile, drReader As SqlDataReader)
		MyBase.New(spProfile, drReader)
		Profile = spProfile
		ServiceTasksID = CLng(drReader("fldServiceTasksID"))
		ServiceTasksDescription = CStr(drReader("fldServiceTasksDescription"))
		ServiceTasksActive = CBool(drReader("fldServiceTasksActive"))
		ServiceTasksTypeActive = CBool(drReader("fldServiceTasksTypeActive"))
		ServiceTasksTypeDescription = CStr(drReader("fldServiceTasksTypeDescription"))
		ServiceTasksPriority = CInt(drReader("fldServiceTasksPriority"))
		ServiceTasksParameters = If(drReader.IsDBNull(drReader.GetOrdinal("fldServiceTasksParameters")), Nothing, CStr(drReader("fldServiceTasksParameters")))
	End Sub

	''' <summary>
	''' Runs the plugin task whose description is this task's type, with this task's parameters.
	''' </summary>
	Public Async Function ExecuteTaskAsync(dNow As Date) As Task
		' Matched case-insensitively in load order, so when two plugin tasks share a description,
		' the first one loaded wins. Throwing here lets the caller log the failure and still stamp
		' the run.
		Dim pstTask As PluginScheduledTask = Plugins.GetTasks().FirstOrDefault(Function(pst) pst.Description.Equals(ServiceTasksTypeDescription, StringComparison.OrdinalIgnoreCase))
		If pstTask Is Nothing Then
			Throw New ApplicationException($"No plugin task found for task type ""{ServiceTasksTypeDescription}"".")
		End If

		' The comparer is case-sensitive, and a repeated name keeps its last value: "a=1;a=2"
		' gives a=2.
		Dim dicParameters As New Dictionary(Of String, String)
		For Each tplParameter In ParseParameters(ServiceTasksParameters)
			dicParameters(tplParameter.Item1) = tplParameter.Item2
		Next

		Await pstTask.Execute(Profile, dNow, dicParameters)
	End Function

	''' <summary>
	''' Writes the last run and the next run back into this task's row.
	''' </summary>
	Public Sub SaveSchedule()
		' Writes whatever LastExecuted and NextSchedule hold. The daemon updates both just before
		' calling this.
		Database.ExecuteNonQueryPCS(Profile, "UPDATE [ServiceTasks] SET [fldServiceTasksExecuted] = @Executed, [fldServiceTasksSchedule] = @Schedule WHERE [fldServiceTasksID] = @ID",
									Database.Param("@Executed", SqlDbType.DateTime, LastExecuted),
									Database.Param("@Schedule", SqlDbType.DateTime, NextSchedule),
									Database.Param("@ID", SqlDbType.BigInt, ServiceTasksID))
	End Sub

	''' <summary>
	''' Adds a ServiceTasksType row, active, for each plugin task that has none.
	''' </summary>
	Public Shared Sub InstallPlugins(strPcsConnection As String)
		Using scConnection As New SqlConnection(strPcsConnection)
			scConnection.Open()
			For Each pstTask In Plugins.GetTasks()
				' The WHERE NOT EXISTS check makes repeated calls add nothing. An existing row
				' keeps its active flag, so a type turned off stays off.
				Database.ExecuteNonQuery(scConnection, "INSERT INTO [ServiceTasksType] ([fldServiceTasksTypeDescription], [fldServiceTasksTypeActive]) SELECT @Description, 1 WHERE NOT EXISTS (SELECT 1 FROM [ServiceTasksType] WHERE [fldServiceTasksTypeDescription] = @Description)",
										 Database.Param("@Description", SqlDbType.NVarChar, pstTask.Description))
			Next
		End Using
	End Sub

	''' <summary>
	''' Refills the profile's task list from its database, in priority order.
	''' </summary>
	Public Shared Sub GetServiceTasks(spProfile As ServiceProfile)
		' Rows go into a local list first, and the profile's list is cleared only after the query
		' succeeds. A failed read therefore leaves the previous tasks in place.
		Dim lstTasks As New List(Of ServiceTask)

		Using scConnection As New SqlConnection(spProfile.Settings.SQLConnectionPCS)
			scConnection.Open()
			Using scComm As New SqlCommand("SELECT st.[fldServiceTasksID], st.[fldServiceTasksDescription], st.[fldServiceTasksSchedule], st.[fldServiceTasksExecuted], st.[fldServiceTasksActive], st.[fldServiceTasksDays], st.[fldServiceTasksPriority], st.[fldServiceTasksParameters], stt.[fldServiceTasksTypeDescription], stt.[fldServiceTasksTypeActive]
FROM [ServiceTasks] st
INNER JOIN [ServiceTasksType] stt ON stt.[fldServiceTasksTypeID] = st.[fldServiceTasksTypeID]
ORDER BY st.[fldServiceTasksPriority], st.[fldServiceTasksID]", scConnection)
				Using drReader As SqlDataReader = scComm.ExecuteReader()
					While drReader.Read()
						lstTasks.Add(New ServiceTask(spProfile, drReader))
					End While
				End Using
			End Using
		End Using

		spProfile.ServiceTasks.Clear()
		For Each stTask In lstTasks
			spProfile.ServiceTasks.Add(stTask)
		Next
	End Sub

	''' <summary>
	''' Reads "name=value;name=value". A backslash escapes the next character, so names and values
	''' may hold "=", ";" and "\".
	''' </summary>
	Public Shared Function ParseParameters(strParameters As String) As List(Of Tuple(Of String, String))
		Dim lstResult As New List(Of Tuple(Of String, String))
		Dim sbPart As New StringBuilder
		Dim strName As String = Nothing
		Dim intIndex As Integer

		If String.IsNullOrEmpty(strParameters) Then Return lstResult

		' The loop runs one index past the end, and that index reads as ";", which flushes the
		' last part. For "a=1;b", this gives ("a", "1") and ("b", "").
		Do While intIndex <= strParameters.Length
			Dim chr As Char = If(intIndex < strParameters.Length, strParameters(intIndex), ";"c)
			' A backslash in the last position has nothing to escape. It falls through to the
			' final branch and is kept as text.
			If chr = "\"c AndAlso intIndex + 1 < strParameters.Length Then
				intIndex += 1
				sbPart.Append(strParameters(intIndex))
			ElseIf chr = "="c AndAlso strName Is Nothing Then
				strName = sbPart.ToString()
				sbPart.Clear()
			ElseIf chr = ";"c Then
				' A part without "=" is a name with an empty value; an empty part is skipped.
				If strName IsNot Nothing Then
					lstResult.Add(Tuple.Create(strName, sbPart.ToString()))
				ElseIf sbPart.Length > 0 Then
					lstResult.Add(Tuple.Create(sbPart.ToString(), String.Empty))
				End If
				strName = Nothing
				sbPart.Clear()
			Else
				sbPart.Append(chr)
			End If
			intIndex += 1
		Loop

		Return lstResult
	End Function

	Public Shared Function SerializeParameters(lstParameters As List(Of Tuple(Of String, String))) As String
		' An empty value is still written as "name=", and ParseParameters reads that back as an
		' empty value. An empty list gives "".
		Return String.Join(";", lstParameters.Select(Function(tpl) EscapeParameter(tpl.Item1) & "=" & EscapeParameter(tpl.Item2)))
	End Function

	Private Shared Function EscapeParameter(strText As String) As String
		' Backslashes are doubled first, so the escapes added for "=" and ";" are not escaped
		' again. ("a;b", "x") is written as "a\;b=x", and Nothing is written as "".
		Return If(strText, String.Empty).Replace("\", "\\").Replace("=", "\=").Replace(";", "\;")
	End Function

End Class

''' <summary>
''' A bindable list of ServiceTask.
''' </summary>
Public Class ScheduledTaskCollection
	Inherits BindingList(Of ServiceTask)
End Class
