' Stand-in for the maker's database upgrade library Valtatia.DatabaseUpgrade: the schema model
' (tables, columns, keys, indexes) that Schema loads, reads from a live database, saves and compares.

''' <summary>
''' A database schema. Its XML form is this class as XmlSerializer writes it.
''' </summary>
Public Class Database
    <XmlElement("Table")> Public Property Tables As New List(Of Table)
End Class

Public Class Table
    <XmlAttribute> Public Property Name As String
    <XmlElement("Column")> Public Property Columns As New List(Of Column)
    Public Property PrimaryKey As Key
    <XmlElement("ForeignKey")> Public Property ForeignKeys As New List(Of ForeignKey)
    <XmlElement("Index")> Public Property Indexes As New List(Of Index)
End Class

Public Class Column
    <XmlAttribute> Public Property Name As String
    ''' <summary>
    ''' The bare type name, e.g. nvarchar.
    ''' </summary>
    <XmlAttribute> Public Property Type As String
    ''' <summary>
    ''' Character length for text types, -1 for max.
    ''' </summary>
    <XmlAttribute> Public Property Length As Integer
    <XmlAttribute> Public Property Precision As Integer
    <XmlAttribute> Public Property Scale As Integer
    <XmlAttribute> Public Property Nullable As Boolean
    <XmlAttribute> Public Property Identity As Boolean
    ''' <summary>
    ''' The default expression, Nothing when the column has none.
    ''' </summary>
    <XmlAttribute("Default")> Public Property DefaultValue As String

    Public Function TypeText() As String
        Select Case Type.ToLowerInvariant()
            Case "nvarchar", "varchar", "nchar", "char"
                Return $"{Type}({If(Length = -1, "max", CStr(Length))})"
            Case "decimal", "numeric"
                Return $"{Type}({Precision}, {Scale})"
            Case Else
                Return Type
        End Select
    End Function
End Class

Public Class Key
    <XmlAttribute> Public Property Name As String
    <XmlElement("Column")> Public Property Columns As New List(Of String)
End Class

Public Class ForeignKey
    Inherits Key
    <XmlAttribute> Public Property ReferencedTable As String
    <XmlElement("ReferencedColumn")> Public Property ReferencedColumns As New List(Of String)
End Class

Public Class Index
    <XmlAttribute> Public Property Name As String
    <XmlAttribute> Public Property Unique As Boolean
    <XmlElement("Column")> Public Property Columns As New List(Of IndexColumn)
End Class

Public Class IndexColumn
    <XmlAttribute> Public Property Name As String
    <XmlAttribute> Public Property Descending As Boolean
End Class

''' <summary>
''' What GenerateUpgradeScripts may do. Anything it may not do, or cannot do, becomes a warning.
''' </summary>
Public Class UpgradeOptions
    Public Property TablesAddNew As Boolean
    Public Property ColumnsAddNew As Boolean
    Public Property ColumnsSetDefaultValue As Boolean
    Public Property ColumnsSetIdentity As Boolean
    Public Property PrimaryKeysAddNew As Boolean
    Public Property ForeignKeysAddNew As Boolean
    Public Property ForeignKeysAdjustExisting As Boolean
    Public Property IndexesAddNew As Boolean
    Public Property IndexesAdjustExisting As Boolean
End Class
