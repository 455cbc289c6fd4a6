' Represents rows of the ServiceTasksType table, pairing each row with the plugin task whose
' description matches and exposing that task's usage text. Load builds the list, Active records
' whether it has been changed, and Save writes only the changed flag back.
Imports System.Data.SqlClient

Public Class DbPcsServiceTasksType

    Private m_blnActive As Boolean
    Private m_blnIsDirty As Boolean

    Public ReadOnly Property TypeID As Integer
    Public ReadOnly Property Description As String
    Public ReadOnly Property Usage As String
    Public Property Active As Boolean
        Get
            Return m_blnActive
        End Get
        Set(value As Boolean)
            ' Assigning the current value does not mark the object dirty, so Save then skips the
            ' database.
            If Not Object.Equals(m_blnActive, value) Then
                m_blnActive = value
                m_blnIsDirty = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Private, so instances are only created by Load from the reader's current row.
    ''' </summary>
    Private Sub New(drReader As SqlDataReader, strUsage As String)
        Me._TypeID = CInt(drReader.Item("fldServiceTasksTypeID"))
        Me._Description = CStr(drReader.Item("fldServiceTasksTypeDescription"))
        Me._Usage = strUsage
        Me.m_blnActive = CBool(drReader.Item("fldServiceTasksTypeActive"))
    End Sub

    ''' <summary>
    ''' Runs outside any transaction. The dirty flag is cleared only after the UPDATE succeeds, so a
    ''' failed save is retried on the next call.
    ''' </summary>
    Public Sub Save(scConnection As SqlConnection)
        If m_blnIsDirty Then
            Dim strSql As String

            strSql = "UPDATE [ServiceTasksType]" & vbNewLine &
                     "SET [fldServiceTasksTypeActive] = @Active" & vbNewLine &
                     "WHERE [fldServiceTasksTypeID] = @TypeID"

            Using scComm As New SqlCommand(strSql, scConnection)
                scComm.Parameters.Add("@Active", SqlDbType.Bit).Value = Me.Active
                scComm.Parameters.Add("@TypeID", SqlDbType.Int).Value = Me.TypeID

                scComm.ExecuteNonQuery()
            End Using

            m_blnIsDirty = False
        End If
    End Sub

    Public Shared Function Load(scConnection As SqlConnection) As List(Of DbPcsServiceTasksType)
        Dim lResult As New List(Of DbPcsServiceTasksType)
        Dim strSql As String
        Dim luPlugins As ILookup(Of String, PluginScheduledTask)
        Dim pstTask As PluginScheduledTask

        ' Keyed by description. When several plugins share one description, the first returned by
        ' GetTasks is used.
        luPlugins = Plugins.GetTasks().ToLookup(Function(pst) pst.Description)

        strSql = "SELECT [fldServiceTasksTypeID], [fldServiceTasksTypeDescription], [fldServiceTasksTypeActive]" & vbNewLine &
                 "FROM [ServiceTasksType]"

        Using scComm As New SqlCommand(strSql, scConnection)
            Using drReader As SqlDataReader = scComm.ExecuteReader
                Try
                    Do While drReader.Read
                        ' A description with no matching plugin yields an empty group, so
                        ' FirstOrDefault returns Nothing.
                        pstTask = luPlugins(CStr(drReader.Item("fldServiceTasksTypeDescription"))).FirstOrDefault

                        If pstTask Is Nothing Then
                            lResult.Add(New DbPcsServiceTasksType(drReader, "Error: Plugin not found"))
                        Else
                            ' A plugin with no usage text is shown with an empty string rather
                            ' than Nothing.
                            lResult.Add(New DbPcsServiceTasksType(drReader, If(pstTask.Usage, String.Empty)))
                        End If
                    Loop
                Finally
                    drReader.Close()
                End Try
            End Using
        End Using

        Return lResult
    End Function
End Class
