' Wraps SqlClient calls in shared helpers that run parameterized SQL either for an affected-row
' count or into a DataTable. The PCS variants open a new connection from the profile's connection
' string, hand it to the matching connection-taking overload, and dispose it on the way out. The
' connection-taking overloads expect a connection that is already open and dispose only their own
' command. Param builds the typed parameters that callers pass through the ParamArray.
Imports System.Data.SqlClient
Imports System.Windows.Forms

Public MustInherit Class Database

	''' <summary>
	''' Together with MustInherit this prevents instances, so the class is used only through its
	''' shared members.
	''' </summary>
	Private Sub New()

	End Sub

	Public Shared Function ExecuteNonQueryPCS(spProfile As ServiceProfile, strQuery As String, ParamArray aspParameters() As SqlParameter) As Integer
		Dim iResult As Integer

		Using sqlConnection As New SqlConnection(spProfile.Settings.SQLConnectionPCS)
			sqlConnection.Open()
			' The connection stays open only for this one call; the Using block closes it even if
			' the query throws.
			iResult = ExecuteNonQuery(sqlConnection, strQuery, aspParameters)
			sqlConnection.Close()
		End Using

		Return iResult
	End Function

	Public Shared Function ExecuteNonQuery(scConnection As SqlConnection, strQuery As String, ParamArray aspParameters() As SqlParameter) As Integer
		Dim iResult As Integer

		Using scCmd As New SqlCommand(strQuery, scConnection)
			scCmd.Parameters.AddRange(aspParameters)
			iResult = scCmd.ExecuteNonQuery()
		End Using

		Return iResult
	End Function

	Public Shared Function ExecuteDataTablePCS(spProfile As ServiceProfile, strQuery As String, ParamArray aspParameters() As SqlParameter) As DataTable
		Dim dtResult As New DataTable

		Using sqlConnection As New SqlConnection(spProfile.Settings.SQLConnectionPCS)
			sqlConnection.Open()
			dtResult = ExecuteDataTable(sqlConnection, strQuery, aspParameters)
			sqlConnection.Close()
		End Using

		Return dtResult
	End Function

	Public Shared Function ExecuteDataTable(scConnection As SqlConnection, strQuery As String, ParamArray aspParameters() As SqlParameter) As DataTable
		Dim dtResult As New DataTable
		Using scCmd = New SqlCommand(strQuery, scConnection)
			scCmd.Parameters.AddRange(aspParameters)

			Using sdaData = New SqlDataAdapter(scCmd)
				' Fill reads every result row into the new table, so a query that returns nothing
				' gives an empty table rather than Nothing.
				sdaData.Fill(dtResult)
			End Using
		End Using

		Return dtResult
	End Function

	Public Shared Function Param(strName As String, sdtType As SqlDbType, objValue As Object) As SqlParameter
		Return New SqlParameter(strName, sdtType) With {
			.Value = objValue
		}
	End Function

End Class
