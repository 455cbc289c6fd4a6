' Stands in for Microsoft SQL Server: translates the T-SQL that the program and its schema upgrade
' send into SQLite and runs it. Each table keeps its SQL Server view (types, identity, constraint
' names, defaults) as a JSON comment inside its stored CREATE TABLE text, which the catalog views
' (INFORMATION_SCHEMA, sys) and the ALTER TABLE rebuilds read back.

Imports System.Data
Imports System.Globalization
Imports System.Text.Json
Imports SQLitePCL

''' <summary>One statement's outcome: its columns and rows when it returned any, and its row count (-1 for none).</summary>
Public Class ResultSet
    Public astrNames As String()
    Public astrTypes As String()
    Public lstRows As New List(Of Object())
    Public intCount As Integer = -1
End Class

''' <summary>An error to report with a SQL Server error number.</summary>
Public Class StandInException
    Inherits Exception

    Public ReadOnly Property Number As Integer

    Public Sub New(intNumber As Integer, strMessage As String)
        MyBase.New(strMessage)
        Number = intNumber
    End Sub
End Class

Public Class ColumnModel
    Public Property Name As String
    Public Property SqlType As String
    Public Property IsIdentity As Boolean
    Public Property IsNullable As Boolean = True
    Public Property DefaultName As String
    Public Property DefaultExpr As String
End Class

Public Class ForeignKeyModel
    Public Property Name As String
    Public Property Columns As New List(Of String)
    Public Property RefTable As String
    Public Property RefColumns As New List(Of String)
End Class

Public Class TableModel
    Public Property Name As String
    Public Property Columns As New List(Of ColumnModel)
    Public Property PkName As String
    Public Property PkColumns As New List(Of String)
    Public Property ForeignKeys As New List(Of ForeignKeyModel)
End Class

''' <summary>
''' One session's SQLite connection and the T-SQL to SQLite translation of its statements.
''' </summary>
Public Class SqlTranslator
    Implements IDisposable

    Private Const NOW_EXPR As String = "strftime('%Y-%m-%d %H:%M:%f','now','localtime')"
    Private Const RO As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
    Private Const CATALOG_DDL As String =
        "CREATE TEMP TABLE IF NOT EXISTS INFORMATION_SCHEMA_TABLES (TABLE_CATALOG nvarchar(128), TABLE_SCHEMA nvarchar(128), TABLE_NAME nvarchar(128) COLLATE NOCASE, TABLE_TYPE varchar(10));
        CREATE TEMP TABLE IF NOT EXISTS INFORMATION_SCHEMA_COLUMNS (TABLE_NAME nvarchar(128) COLLATE NOCASE, COLUMN_NAME nvarchar(128) COLLATE NOCASE, ORDINAL_POSITION int, COLUMN_DEFAULT nvarchar(4000), IS_NULLABLE varchar(3), DATA_TYPE nvarchar(128), CHARACTER_MAXIMUM_LENGTH int, NUMERIC_PRECISION tinyint, NUMERIC_SCALE int);
        CREATE TEMP TABLE IF NOT EXISTS INFORMATION_SCHEMA_TABLE_CONSTRAINTS (TABLE_NAME nvarchar(128) COLLATE NOCASE, CONSTRAINT_NAME nvarchar(128) COLLATE NOCASE, CONSTRAINT_TYPE varchar(11));
        CREATE TEMP TABLE IF NOT EXISTS INFORMATION_SCHEMA_KEY_COLUMN_USAGE (TABLE_NAME nvarchar(128) COLLATE NOCASE, CONSTRAINT_NAME nvarchar(128) COLLATE NOCASE, COLUMN_NAME nvarchar(128), ORDINAL_POSITION int);
        CREATE TEMP TABLE IF NOT EXISTS INFORMATION_SCHEMA_REFERENTIAL_CONSTRAINTS (CONSTRAINT_NAME nvarchar(128) COLLATE NOCASE, UNIQUE_CONSTRAINT_NAME nvarchar(128) COLLATE NOCASE);
        CREATE TEMP TABLE IF NOT EXISTS sys_tables (object_id int, name nvarchar(128));
        CREATE TEMP TABLE IF NOT EXISTS sys_columns (object_id int, column_id int, name nvarchar(128));
        CREATE TEMP TABLE IF NOT EXISTS sys_identity_columns (object_id int, column_id int, name nvarchar(128));
        CREATE TEMP TABLE IF NOT EXISTS sys_indexes (object_id int, index_id int, name nvarchar(128), type tinyint, is_unique bit, is_primary_key bit, is_unique_constraint bit);
        CREATE TEMP TABLE IF NOT EXISTS sys_index_columns (object_id int, index_id int, column_id int, key_ordinal tinyint, is_descending_key bit);
        DELETE FROM INFORMATION_SCHEMA_TABLES; DELETE FROM INFORMATION_SCHEMA_COLUMNS; DELETE FROM INFORMATION_SCHEMA_TABLE_CONSTRAINTS;
        DELETE FROM INFORMATION_SCHEMA_KEY_COLUMN_USAGE; DELETE FROM INFORMATION_SCHEMA_REFERENTIAL_CONSTRAINTS; DELETE FROM sys_tables;
        DELETE FROM sys_columns; DELETE FROM sys_identity_columns; DELETE FROM sys_indexes; DELETE FROM sys_index_columns;"

    Private ReadOnly m_scConnection As SqliteConnection
    Private ReadOnly m_strDatabase As String
    Private ReadOnly m_dicObjectNames As New Dictionary(Of Long, String)

    Public Sub New(strFile As String, strDatabase As String)
        m_strDatabase = strDatabase
        Dim scsbConnection As New SqliteConnectionStringBuilder With {.DataSource = strFile, .ForeignKeys = True, .DefaultTimeout = 30, .Pooling = False}
        m_scConnection = New SqliteConnection(scsbConnection.ToString())
        m_scConnection.Open()
        ' WAL lets readers go on beside a writer; the busy timeout makes sessions wait for each other.
        Exec("PRAGMA journal_mode=WAL; PRAGMA busy_timeout=30000")
        ' OBJECT_NAME only knows the ids handed out by the last catalog refresh, so before any
        ' INFORMATION_SCHEMA or sys query it gives NULL for every id; SQL Server resolves any
        ' existing object's id.
        m_scConnection.CreateFunction(Of Long, String)("OBJECT_NAME", Function(lngId) If(m_dicObjectNames.ContainsKey(lngId), m_dicObjectNames(lngId), Nothing))
    End Sub

    Public ReadOnly Property InTransaction As Boolean
        Get
            Return raw.sqlite3_get_autocommit(m_scConnection.Handle) = 0
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        m_scConnection.Dispose()
    End Sub

#Region "Statements"

    Public Function ExecuteStatement(strStatement As String, dicParams As Dictionary(Of String, Object)) As ResultSet
        Dim strSql As String = Regex.Replace(strStatement.Trim(), "(\[dbo\]|\bdbo)\.", String.Empty, RegexOptions.IgnoreCase)
        ' SET statements are dropped, so intCount is still filled after SET NOCOUNT ON, whereas
        ' SQL Server stops sending row counts under that option.
        Dim strVerb As String = Regex.Match(strSql, "^\w+").Value.ToUpperInvariant()

        ' Session options (SET NOCOUNT, SET TRANSACTION ISOLATION LEVEL ...) have nothing to do here.
        If strVerb = "SET" Then Return New ResultSet()
        If Regex.IsMatch(strSql, "^CREATE\s+TABLE\b", RO) Then
            CreateTable(strSql)
            Return New ResultSet()
        End If
        If strVerb = "ALTER" Then
            AlterTable(strSql)
            Return New ResultSet()
        End If
        ' CLUSTERED and NONCLUSTERED are removed, so every index is an ordinary SQLite index; in
        ' SQL Server a clustered index sets the order in which the table's rows are stored.
        strSql = Regex.Replace(strSql, "^(CREATE\s+(?:UNIQUE\s+)?)(?:NON)?CLUSTERED\s+", "$1", RO)
        strSql = Regex.Replace(strSql, "^(DROP\s+INDEX\s+[\[\]\w]+)\s+ON\s+[\[\]\w]+$", "$1", RO)

        ' INSERT ... OUTPUT inserted.[c] VALUES (...) becomes INSERT ... VALUES (...) RETURNING [c].
        Dim mOutput As Match = Regex.Match(strSql, "\s+OUTPUT\s+(inserted\.[\[\]\w]+(?:\s*,\s*inserted\.[\[\]\w]+)*)\s+", RO)
        ' Only an OUTPUT list made of inserted columns is rewritten; deleted columns and OUTPUT
        ' INTO, which SQL Server accepts, reach SQLite untranslated and fail as syntax errors.
        If mOutput.Success Then
            strSql = strSql.Remove(mOutput.Index, mOutput.Length).Insert(mOutput.Index, " ") & " RETURNING " & Regex.Replace(mOutput.Groups(1).Value, "inserted\.", String.Empty, RO)
        End If

        ' DELETE a FROM T a LEFT JOIN R b ON ... WHERE b.x IS NULL becomes DELETE FROM T WHERE NOT EXISTS (...).
        Dim mDelete As Match = Regex.Match(strSql, "^DELETE\s+(\w+)\s+FROM\s+([\[\]\w]+)\s+(?:AS\s+)?\1\s+LEFT\s+(?:OUTER\s+)?JOIN\s+([\[\]\w]+)\s+(?:AS\s+)?(\w+)\s+ON\s+(.+?)\s+WHERE\s+\4\.[\[\]\w]+\s+IS\s+NULL\s*$", RO)
        If mDelete.Success Then
            Dim strOn As String = Regex.Replace(mDelete.Groups(5).Value, "\b" & mDelete.Groups(1).Value & "\.", mDelete.Groups(2).Value & ".")
            strSql = $"DELETE FROM {mDelete.Groups(2).Value} WHERE NOT EXISTS (SELECT 1 FROM {mDelete.Groups(3).Value} AS {mDelete.Groups(4).Value} WHERE {strOn})"
        End If

        ' Outside string literals: getdate(), and the catalog views as refreshed TEMP tables.
        Dim blnCatalog As Boolean = False
        Dim astrParts As String() = Regex.Split(strSql, "((?:(?<!\w)N)?'(?:[^']|'')*')", RegexOptions.IgnoreCase)
        For intPart As Integer = 0 To astrParts.Length - 1
            If intPart Mod 2 = 1 Then
                If astrParts(intPart).StartsWith("N", StringComparison.OrdinalIgnoreCase) Then astrParts(intPart) = astrParts(intPart).Substring(1)
            Else
                ' getdate() becomes local time as text in the form yyyy-MM-dd HH:mm:ss.fff, where
                ' SQL Server returns a datetime value.
                astrParts(intPart) = Regex.Replace(astrParts(intPart), "\bgetdate\s*\(\s*\)", NOW_EXPR, RO)
                blnCatalog = blnCatalog OrElse Regex.IsMatch(astrParts(intPart), "\b(INFORMATION_SCHEMA|sys)\.", RO)
                astrParts(intPart) = Regex.Replace(astrParts(intPart), "\b(INFORMATION_SCHEMA|sys)\.(\w+)", "$1_$2", RO)
            End If
        Next
        strSql = String.Concat(astrParts)
        If blnCatalog Then RefreshCatalog()

        Return RunQuery(strSql, dicParams, strVerb)
    End Function

    Private Function RunQuery(strSql As String, dicParams As Dictionary(Of String, Object), strVerb As String) As ResultSet
        Dim rsResult As New ResultSet()

        Using scCommand As New SqliteCommand(strSql, m_scConnection)
            If dicParams IsNot Nothing Then
                For Each kvParam In dicParams
                    If strSql.IndexOf(kvParam.Key, StringComparison.OrdinalIgnoreCase) >= 0 Then scCommand.Parameters.AddWithValue(kvParam.Key, ToSqliteValue(kvParam.Value))
                Next
            End If

            Using sdrReader As SqliteDataReader = scCommand.ExecuteReader()
                If sdrReader.FieldCount > 0 Then
                    Dim dtSchema As DataTable = Nothing
                    Dim dicModels As New Dictionary(Of String, TableModel)(StringComparer.OrdinalIgnoreCase)
                    ReDim rsResult.astrNames(sdrReader.FieldCount - 1)
                    ReDim rsResult.astrTypes(sdrReader.FieldCount - 1)
                    For intColumn As Integer = 0 To sdrReader.FieldCount - 1
                        rsResult.astrNames(intColumn) = sdrReader.GetName(intColumn)
                        rsResult.astrTypes(intColumn) = ResolveType(sdrReader, intColumn, dtSchema, dicModels)
                    Next
                    Do While sdrReader.Read()
                        Dim aoRow(sdrReader.FieldCount - 1) As Object
                        sdrReader.GetValues(aoRow)
                        rsResult.lstRows.Add(aoRow)
                    Loop
                End If
                sdrReader.Close()

                If strVerb = "INSERT" OrElse strVerb = "UPDATE" OrElse strVerb = "DELETE" Then
                    rsResult.intCount = sdrReader.RecordsAffected
                ElseIf rsResult.astrNames IsNot Nothing Then
                    rsResult.intCount = rsResult.lstRows.Count
                End If
            End Using
        End Using

        Return rsResult
    End Function

    ''' <summary>
    ''' The SQL Server type of a result column: from the model of the table it comes from (SQLite
    ''' reports declared types without their sizes), else its declared type, else Nothing so the
    ''' values decide.
    ''' </summary>
    Private Function ResolveType(sdrReader As SqliteDataReader, intColumn As Integer, ByRef dtSchema As DataTable, dicModels As Dictionary(Of String, TableModel)) As String
        Try
            If dtSchema Is Nothing Then dtSchema = sdrReader.GetSchemaTable()
            Dim strTable As String = TryCast(dtSchema.Rows(intColumn)("BaseTableName"), String)
            Dim strColumn As String = TryCast(dtSchema.Rows(intColumn)("BaseColumnName"), String)
            If Not String.IsNullOrEmpty(strTable) AndAlso Not strTable.StartsWith("INFORMATION_SCHEMA_") AndAlso Not strTable.StartsWith("sys_") Then
                If Not dicModels.ContainsKey(strTable) Then dicModels(strTable) = LoadModel(strTable)
                Dim cmColumn As ColumnModel = dicModels(strTable).Columns.FirstOrDefault(Function(cm) cm.Name.Equals(strColumn, StringComparison.OrdinalIgnoreCase))
                If cmColumn IsNot Nothing Then Return cmColumn.SqlType
            End If
        Catch ex As Exception
        End Try

        Dim strDeclared As String = Nothing
        Try
            strDeclared = sdrReader.GetDataTypeName(intColumn)
        Catch ex As Exception
        End Try
        If {"INTEGER", "REAL", "TEXT", "BLOB"}.Contains(strDeclared) Then Return Nothing
        Return strDeclared
    End Function

    ''' <summary>Dates go in as sortable text, bits as 0/1, decimals as REAL.</summary>
    Private Shared Function ToSqliteValue(oValue As Object) As Object
        If oValue Is Nothing Then Return DBNull.Value
        If TypeOf oValue Is Boolean Then Return If(CBool(oValue), 1L, 0L)
        If TypeOf oValue Is DateTime Then Return CDate(oValue).ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
        ' Decimal parameters are stored as double, so values with more than about 15 significant
        ' digits lose precision, unlike SQL Server's exact decimal type.
        If TypeOf oValue Is Decimal Then Return CDbl(oValue)
        Return oValue
    End Function

    Public Function Exec(strSql As String, ParamArray aoValues As Object()) As Integer
        Using scCommand As SqliteCommand = MakeCommand(strSql, aoValues)
            Return scCommand.ExecuteNonQuery()
        End Using
    End Function

    Private Function Query(strSql As String, ParamArray aoValues As Object()) As List(Of Object())
        Dim lstRows As New List(Of Object())
        Using scCommand As SqliteCommand = MakeCommand(strSql, aoValues)
            Using sdrReader As SqliteDataReader = scCommand.ExecuteReader()
                Do While sdrReader.Read()
                    Dim aoRow(sdrReader.FieldCount - 1) As Object
                    sdrReader.GetValues(aoRow)
                    lstRows.Add(aoRow)
                Loop
            End Using
        End Using
        Return lstRows
    End Function

    Private Function MakeCommand(strSql As String, aoValues As Object()) As SqliteCommand
        Dim scCommand As New SqliteCommand(strSql, m_scConnection)
        For intValue As Integer = 0 To aoValues.Length - 1
            scCommand.Parameters.AddWithValue("@p" & intValue, If(aoValues(intValue), DBNull.Value))
        Next
        Return scCommand
    End Function

    ''' <summary>Splits at top-level separators, outside quotes, brackets and parentheses.</summary>
    Public Shared Function SplitTopLevel(strText As String, chSeparator As Char) As List(Of String)
        Dim lstParts As New List(Of String)
        Dim intDepth As Integer = 0, intStart As Integer = 0
        Dim chQuote As Char = Nothing

        For intPos As Integer = 0 To strText.Length - 1
            Dim ch As Char = strText(intPos)
            If chQuote <> Nothing Then
                If ch = chQuote Then chQuote = Nothing
            ElseIf ch = "'"c Then
                chQuote = "'"c
            ElseIf ch = "["c Then
                chQuote = "]"c
            ElseIf ch = "("c Then
                intDepth += 1
            ElseIf ch = ")"c Then
                intDepth -= 1
            ElseIf ch = chSeparator AndAlso intDepth = 0 Then
                lstParts.Add(strText.Substring(intStart, intPos - intStart))
                intStart = intPos + 1
            End If
        Next
        lstParts.Add(strText.Substring(intStart))
        Return lstParts
    End Function

    ''' <summary>The SQL Server error number and message for an exception from a statement.</summary>
    Public Shared Function MapError(ex As Exception, ByRef strMessage As String) As Integer
        If TypeOf ex Is StandInException Then
            strMessage = ex.Message
            Return CType(ex, StandInException).Number
        End If
        strMessage = ex.Message
        If TypeOf ex IsNot SqliteException Then Return 50000

        Dim mText As Match = Regex.Match(ex.Message, "^SQLite Error \d+: '(.*)'\.?$", RegexOptions.Singleline)
        If mText.Success Then strMessage = mText.Groups(1).Value
        Dim strText As String = strMessage
        Dim mError As Match

        mError = Regex.Match(strText, "no such table: (?:\w+\.)?(\S+)")
        If mError.Success Then strMessage = $"Invalid object name '{mError.Groups(1).Value}'." : Return 208
        mError = Regex.Match(strText, "no such column: (?:\S+\.)?(\S+)")
        If mError.Success Then strMessage = $"Invalid column name '{mError.Groups(1).Value}'." : Return 207
        mError = Regex.Match(strText, "UNIQUE constraint failed: (\w+)")
        ' Every SQLite UNIQUE failure, unique indexes included, maps to 2627; SQL Server gives
        ' 2627 for PRIMARY KEY and UNIQUE constraints but 2601 for a duplicate in a unique index.
        If mError.Success Then strMessage = $"Violation of PRIMARY KEY or UNIQUE KEY constraint. Cannot insert duplicate key in object 'dbo.{mError.Groups(1).Value}'. ({strText})" : Return 2627
        If strText.Contains("FOREIGN KEY constraint failed") Then strMessage = "The statement conflicted with the FOREIGN KEY constraint." : Return 547
        mError = Regex.Match(strText, "NOT NULL constraint failed: (\w+)\.(\w+)")
        If mError.Success Then strMessage = $"Cannot insert the value NULL into column '{mError.Groups(2).Value}', table '{mError.Groups(1).Value}'; column does not allow nulls." : Return 515
        mError = Regex.Match(strText, "(?:table|index) (\S+) already exists")
        If mError.Success Then strMessage = $"There is already an object named '{mError.Groups(1).Value.Trim("["c, "]"c)}' in the database." : Return 2714
        If strText.Contains("syntax error") OrElse strText.Contains("incomplete input") Then strMessage = $"Incorrect syntax: {strText}" : Return 102
        If strText.Contains("database is locked") OrElse strText.Contains("database table is locked") Then strMessage = "Lock request time out period exceeded." : Return 1222
        Return 50000
    End Function

#End Region

#Region "Tables"

    Private Shared Function UnBracket(strSql As String) As String
        Return Regex.Replace(strSql, "\[(\w+)\]", "$1")
    End Function

    Private Sub CreateTable(strSql As String)
        Dim mCreate As Match = Regex.Match(UnBracket(strSql), "^CREATE\s+TABLE\s+(\w+)\s*\((.*)\)\s*$", RO)
        If Not mCreate.Success Then Throw New StandInException(102, "Incorrect syntax in CREATE TABLE.")
        Exec(ToSqlite(ParseTable(mCreate.Groups(1).Value, mCreate.Groups(2).Value)))
    End Sub

    ''' <summary>D2 to D6: ADD column/DEFAULT ... FOR/PRIMARY KEY/FOREIGN KEY, DROP CONSTRAINT; all by a rebuild.</summary>
    Private Sub AlterTable(strSql As String)
        Dim mAlter As Match = Regex.Match(UnBracket(strSql), "^ALTER\s+TABLE\s+(\w+)\s+(ADD|DROP\s+CONSTRAINT)\s+(.*)$", RO)
        ' Only ADD and DROP CONSTRAINT are handled; ALTER COLUMN, DROP COLUMN and the other forms
        ' SQL Server accepts raise error 50000 here.
        If Not mAlter.Success Then Throw New StandInException(50000, "This ALTER TABLE form is not supported by the stand-in.")
        Dim tmTable As TableModel = LoadModel(mAlter.Groups(1).Value)
        Dim strRest As String = mAlter.Groups(3).Value.Trim()

        If mAlter.Groups(2).Value.ToUpperInvariant().StartsWith("DROP") Then
            Dim intRemoved As Integer = tmTable.ForeignKeys.RemoveAll(Function(fk) fk.Name.Equals(strRest, StringComparison.OrdinalIgnoreCase))
            If strRest.Equals(tmTable.PkName, StringComparison.OrdinalIgnoreCase) Then
                tmTable.PkName = Nothing
                tmTable.PkColumns.Clear()
                intRemoved += 1
            End If
            For Each cmColumn In tmTable.Columns.Where(Function(cm) strRest.Equals(cm.DefaultName, StringComparison.OrdinalIgnoreCase))
                cmColumn.DefaultName = Nothing
                cmColumn.DefaultExpr = Nothing
                intRemoved += 1
            Next
            If intRemoved = 0 Then Throw New StandInException(3728, $"'{strRest}' is not a constraint.")
        Else
            Dim mDefault As Match = Regex.Match(strRest, "^CONSTRAINT\s+(\w+)\s+DEFAULT\s*(.*?)\s+FOR\s+(\w+)$", RO)
            If mDefault.Success Then
                Dim cmColumn As ColumnModel = tmTable.Columns.FirstOrDefault(Function(cm) cm.Name.Equals(mDefault.Groups(3).Value, StringComparison.OrdinalIgnoreCase))
                If cmColumn Is Nothing Then Throw New StandInException(1752, $"Column '{mDefault.Groups(3).Value}' in table '{tmTable.Name}' is invalid for creating a default constraint.")
                cmColumn.DefaultName = mDefault.Groups(1).Value
                cmColumn.DefaultExpr = CoreExpr(mDefault.Groups(2).Value)
            Else
                For Each strItem As String In SplitTopLevel(strRest, ","c)
                    If Not ApplyConstraint(tmTable, strItem) Then tmTable.Columns.Add(ParseColumn(tmTable, strItem))
                Next
            End If
        End If
        RebuildTable(tmTable)
    End Sub

    Private Shared Function ParseTable(strName As String, strBody As String) As TableModel
        Dim tmTable As New TableModel With {.Name = strName}
        For Each strItem As String In SplitTopLevel(strBody, ","c)
            If Not ApplyConstraint(tmTable, strItem) Then tmTable.Columns.Add(ParseColumn(tmTable, strItem))
        Next
        Return tmTable
    End Function

    ''' <summary>Table-level PRIMARY KEY / FOREIGN KEY item; False when the item is a column.</summary>
    Private Shared Function ApplyConstraint(tmTable As TableModel, strItem As String) As Boolean
        Dim mConstraint As Match = Regex.Match(strItem.Trim(), "^(?:CONSTRAINT\s+(\w+)\s+)?(PRIMARY\s+KEY|FOREIGN\s+KEY|UNIQUE|CHECK)(?:\s+(?:NON)?CLUSTERED)?\s*\(([^)]*)\)(?:\s*REFERENCES\s+(\w+)\s*\(([^)]*)\))?", RO)
        If Not mConstraint.Success Then Return False
        Dim strName As String = mConstraint.Groups(1).Value

        Select Case Char.ToUpperInvariant(mConstraint.Groups(2).Value(0))
            Case "P"c
                ' An unnamed key is called PK_ plus the table name, where SQL Server generates a
                ' name of the form PK__Table__ with a hex suffix.
                tmTable.PkName = If(strName = String.Empty, "PK_" & tmTable.Name, strName)
                tmTable.PkColumns = ColumnList(mConstraint.Groups(3).Value)
                ' Key columns never hold NULL in SQL Server.
                For Each cmColumn In tmTable.Columns.Where(Function(cm) tmTable.PkColumns.Contains(cm.Name, StringComparer.OrdinalIgnoreCase))
                    cmColumn.IsNullable = False
                Next
            Case "F"c
                tmTable.ForeignKeys.Add(New ForeignKeyModel With {
                    .Name = If(strName = String.Empty, $"FK_{tmTable.Name}_{mConstraint.Groups(4).Value}", strName),
                    .Columns = ColumnList(mConstraint.Groups(3).Value),
                    .RefTable = mConstraint.Groups(4).Value,
                    .RefColumns = ColumnList(mConstraint.Groups(5).Value)})
            Case Else
                ' UNIQUE and CHECK table constraints, which SQL Server supports, are rejected with
                ' error 50000.
                Throw New StandInException(50000, "UNIQUE and CHECK constraints are not supported by the stand-in.")
        End Select
        Return True
    End Function

    Private Shared Function ColumnList(strColumns As String) As List(Of String)
        Return SplitTopLevel(strColumns, ","c).Select(Function(str) Regex.Replace(str.Trim(), "\s+(ASC|DESC)$", String.Empty, RO)).ToList()
    End Function

    ''' <summary>name type[(size)] [IDENTITY(1,1)] [NOT] NULL [CONSTRAINT name] DEFAULT (expr) [PRIMARY KEY]</summary>
    Private Shared Function ParseColumn(tmTable As TableModel, strItem As String) As ColumnModel
        ' Column-level UNIQUE, CHECK and COLLATE clauses in the rest of the item are ignored,
        ' while SQL Server enforces them.
        Dim mColumn As Match = Regex.Match(strItem.Trim(), "^(\w+)\s+(\w+)(?:\s*\(([^)]*)\))?(.*)$", RO)
        If Not mColumn.Success Then Throw New StandInException(102, $"Incorrect syntax near '{strItem.Trim()}'.")
        Dim strSize As String = Regex.Replace(mColumn.Groups(3).Value, "\s", String.Empty).ToLowerInvariant()
        Dim strRest As String = mColumn.Groups(4).Value
        ' IDENTITY is only detected: its seed and increment are ignored and numbering follows
        ' SQLite AUTOINCREMENT, whereas SQL Server honours IDENTITY(seed, increment).
        Dim cmColumn As New ColumnModel With {
            .Name = mColumn.Groups(1).Value,
            .SqlType = mColumn.Groups(2).Value.ToLowerInvariant() & If(strSize = String.Empty, String.Empty, $"({strSize})"),
            .IsIdentity = Regex.IsMatch(strRest, "\bIDENTITY\b", RO),
            .IsNullable = Not Regex.IsMatch(strRest, "\bNOT\s+NULL\b", RO)}

        Dim mDefault As Match = Regex.Match(strRest, "(?:\bCONSTRAINT\s+(\w+)\s+)?\bDEFAULT\s*(.*)$", RO)
        If mDefault.Success Then
            ' An unnamed default is called DF_ plus table and column, where SQL Server generates a
            ' DF__ name with a hex suffix.
            cmColumn.DefaultName = If(mDefault.Groups(1).Value = String.Empty, $"DF_{tmTable.Name}_{cmColumn.Name}", mDefault.Groups(1).Value)
            cmColumn.DefaultExpr = CoreExpr(ExtractExpr(mDefault.Groups(2).Value))
        End If
        Dim mKey As Match = Regex.Match(strRest, "(?:\bCONSTRAINT\s+(\w+)\s+)?\bPRIMARY\s+KEY\b", RO)
        If mKey.Success Then
            tmTable.PkName = If(mKey.Groups(1).Value = String.Empty, "PK_" & tmTable.Name, mKey.Groups(1).Value)
            tmTable.PkColumns = New List(Of String) From {cmColumn.Name}
            cmColumn.IsNullable = False
        End If
        Return cmColumn
    End Function

    ''' <summary>The default expression at the start of the text: (...), a string literal, a number or getdate().</summary>
    Private Shared Function ExtractExpr(strText As String) As String
        strText = strText.TrimStart()
        If strText.StartsWith("(") Then Return strText.Substring(0, MatchingParen(strText) + 1)
        Return Regex.Match(strText, "^(N?'(?:[^']|'')*'|[-+]?[\w.]+(?:\s*\(\s*\))?)", RO).Value
    End Function

    Private Shared Function MatchingParen(strText As String) As Integer
        Dim intDepth As Integer = 0
        Dim blnQuoted As Boolean = False
        For intPos As Integer = 0 To strText.Length - 1
            If strText(intPos) = "'"c Then
                blnQuoted = Not blnQuoted
            ElseIf Not blnQuoted AndAlso strText(intPos) = "("c Then
                intDepth += 1
            ElseIf Not blnQuoted AndAlso strText(intPos) = ")"c Then
                intDepth -= 1
                If intDepth = 0 Then Return intPos
            End If
        Next
        Return strText.Length - 1
    End Function

    ''' <summary>The expression without its wrapping parentheses: ((0)) gives 0.</summary>
    Private Shared Function CoreExpr(strExpr As String) As String
        strExpr = strExpr.Trim()
        Do While strExpr.StartsWith("(") AndAlso MatchingParen(strExpr) = strExpr.Length - 1
            strExpr = strExpr.Substring(1, strExpr.Length - 2).Trim()
        Loop
        Return strExpr
    End Function

    ''' <summary>The default as SQL Server shows it in INFORMATION_SCHEMA.COLUMNS: ((0)), (getdate()), (N'x').</summary>
    Private Shared Function SqlServerDefault(strCore As String) As String
        If strCore Is Nothing Then Return Nothing
        If Regex.IsMatch(strCore, "^[-+]?\d+(\.\d+)?$") Then Return $"(({strCore}))"
        If Regex.IsMatch(strCore, "^getdate\s*\(\s*\)$", RO) Then Return "(getdate())"
        Return $"({strCore})"
    End Function

    Private Shared Function IsText(strSqlType As String) As Boolean
        Return Regex.IsMatch(strSqlType, "^n?(var)?char\b|^n?text\b", RO)
    End Function

    ''' <summary>
    ''' The SQLite CREATE TABLE for a model, with the model itself as a JSON comment. An identity
    ''' column is SQLite's INTEGER PRIMARY KEY AUTOINCREMENT; another key then becomes UNIQUE.
    ''' Text columns compare case-insensitively, as SQL Server's default collation does.
    ''' </summary>
    Private Shared Function ToSqlite(tmTable As TableModel) As String
        Dim lstItems As New List(Of String)
        Dim cmIdentity As ColumnModel = tmTable.Columns.FirstOrDefault(Function(cm) cm.IsIdentity)

        For Each cmColumn In tmTable.Columns
            If cmColumn.IsIdentity Then
                ' The identity column always becomes the SQLite primary key, so a separate
                ' declared key is kept only as UNIQUE; SQL Server lets an identity column sit
                ' outside the primary key.
                lstItems.Add($"[{cmColumn.Name}] INTEGER NOT NULL PRIMARY KEY AUTOINCREMENT")
                Continue For
            End If
            ' Sizes stay in the model, but SQLite does not enforce them, so a value longer than
            ' nvarchar(10) is stored whole, where SQL Server rejects it with a truncation error.
            Dim strItem As String = $"[{cmColumn.Name}] {Regex.Replace(cmColumn.SqlType, "\(max\)", String.Empty)}"
            ' NOCASE folds only ASCII letters, so non-ASCII letters that differ in case compare
            ' unequal here but equal under SQL Server's default case-insensitive collation.
            If IsText(cmColumn.SqlType) Then strItem &= " COLLATE NOCASE"
            strItem &= If(cmColumn.IsNullable, " NULL", " NOT NULL")
            If cmColumn.DefaultExpr IsNot Nothing Then
                Dim strDefault As String = cmColumn.DefaultExpr
                If Regex.IsMatch(strDefault, "^getdate\s*\(\s*\)$", RO) Then strDefault = NOW_EXPR
                If strDefault.StartsWith("N'", StringComparison.OrdinalIgnoreCase) Then strDefault = strDefault.Substring(1)
                strItem &= $" DEFAULT ({strDefault})"
            End If
            lstItems.Add(strItem)
        Next
        If tmTable.PkColumns.Count > 0 AndAlso Not (cmIdentity IsNot Nothing AndAlso tmTable.PkColumns.Count = 1 AndAlso tmTable.PkColumns(0).Equals(cmIdentity.Name, StringComparison.OrdinalIgnoreCase)) Then
            lstItems.Add($"{If(cmIdentity Is Nothing, "PRIMARY KEY", "UNIQUE")} ({Bracketed(tmTable.PkColumns)})")
        End If
        For Each fkKey In tmTable.ForeignKeys
            lstItems.Add($"FOREIGN KEY ({Bracketed(fkKey.Columns)}) REFERENCES [{fkKey.RefTable}] ({Bracketed(fkKey.RefColumns)})")
        Next

        Return $"CREATE TABLE [{tmTable.Name}] (/*MODEL:{JsonSerializer.Serialize(tmTable)}*/ {String.Join(", ", lstItems)})"
    End Function

    Private Shared Function Bracketed(lstNames As List(Of String)) As String
        Return String.Join(", ", lstNames.Select(Function(str) $"[{str}]"))
    End Function

    Private Function LoadModel(strTable As String) As TableModel
        Dim lstRows As List(Of Object()) = Query("SELECT name, sql FROM sqlite_master WHERE type = 'table' AND name = @p0 COLLATE NOCASE", strTable)
        If lstRows.Count = 0 Then Throw New StandInException(208, $"Invalid object name '{strTable}'.")
        Return ModelFromSql(CStr(lstRows(0)(0)), CStr(lstRows(0)(1)))
    End Function

    Private Function LoadModels() As List(Of TableModel)
        Return Query("SELECT name, sql FROM sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite!_%' ESCAPE '!' ORDER BY name").
            Select(Function(aoRow) ModelFromSql(CStr(aoRow(0)), CStr(aoRow(1)))).ToList()
    End Function

    ''' <summary>The stored JSON model; a table made some other way is parsed from its CREATE text.</summary>
    Private Shared Function ModelFromSql(strName As String, strSql As String) As TableModel
        Dim mModel As Match = Regex.Match(strSql, "/\*MODEL:(.*?)\*/", RegexOptions.Singleline)
        If mModel.Success Then Return JsonSerializer.Deserialize(Of TableModel)(mModel.Groups(1).Value)
        Dim mCreate As Match = Regex.Match(UnBracket(strSql), "^CREATE\s+TABLE\s+\S+\s*\((.*)\)\s*$", RO)
        Return ParseTable(strName, mCreate.Groups(1).Value)
    End Function

    ''' <summary>
    ''' Replaces a table by one made from the changed model, keeping its rows and indexes, inside
    ''' a savepoint of the current transaction. Foreign keys are checked at the end instead of
    ''' while the table is briefly gone.
    ''' </summary>
    Private Sub RebuildTable(tmTable As TableModel)
        Dim lstIndexes As List(Of Object()) = Query("SELECT sql FROM sqlite_master WHERE type = 'index' AND tbl_name = @p0 COLLATE NOCASE AND sql IS NOT NULL", tmTable.Name)
        Dim lstOldColumns As List(Of String) = Query("SELECT name FROM pragma_table_info(@p0)", tmTable.Name).Select(Function(aoRow) CStr(aoRow(0))).ToList()
        Dim strCommon As String = Bracketed(tmTable.Columns.Select(Function(cm) cm.Name).Where(Function(str) lstOldColumns.Contains(str, StringComparer.OrdinalIgnoreCase)).ToList())

        Exec("SAVEPOINT standin_rebuild")
        Try
            Exec("PRAGMA defer_foreign_keys = ON")
            Exec("DROP TABLE IF EXISTS temp.standin_copy")
            Exec($"CREATE TEMP TABLE standin_copy AS SELECT * FROM main.[{tmTable.Name}]")
            Exec($"DROP TABLE main.[{tmTable.Name}]")
            Exec(ToSqlite(tmTable))
            ' Only common columns are copied, so an added column takes its DEFAULT in existing
            ' rows even when nullable; SQL Server puts NULL in a nullable added column unless WITH
            ' VALUES is given.
            Exec($"INSERT INTO main.[{tmTable.Name}] ({strCommon}) SELECT {strCommon} FROM temp.standin_copy")
            Exec("DROP TABLE temp.standin_copy")
            For Each aoIndex In lstIndexes
                Exec(CStr(aoIndex(0)))
            Next
            If Query($"PRAGMA foreign_key_check([{tmTable.Name}])").Count > 0 Then Throw New StandInException(547, $"The ALTER TABLE statement conflicted with a FOREIGN KEY constraint in table '{tmTable.Name}'.")
            Exec("PRAGMA defer_foreign_keys = OFF")
            Exec("RELEASE standin_rebuild")
        Catch
            Exec("ROLLBACK TO standin_rebuild")
            Exec("RELEASE standin_rebuild")
            Exec("PRAGMA defer_foreign_keys = OFF")
            Throw
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Fills the TEMP tables that the INFORMATION_SCHEMA and sys views are rewritten to, from
    ''' the table models and SQLite's own index lists.
    ''' </summary>
    Private Sub RefreshCatalog()
        Exec(CATALOG_DDL)
        m_dicObjectNames.Clear()
        Dim lstModels As List(Of TableModel) = LoadModels()
        ' Object ids are given out from 1001 in name order on every refresh, so a table's id can
        ' shift when other tables appear or go; SQL Server keeps an object's object_id fixed.
        Dim lngObjectId As Long = 1000

        For Each tmTable In lstModels
            lngObjectId += 1
            m_dicObjectNames(lngObjectId) = tmTable.Name
            Exec("INSERT INTO INFORMATION_SCHEMA_TABLES VALUES (@p0, 'dbo', @p1, 'BASE TABLE')", m_strDatabase, tmTable.Name)
            Exec("INSERT INTO sys_tables VALUES (@p0, @p1)", lngObjectId, tmTable.Name)

            For intColumn As Integer = 0 To tmTable.Columns.Count - 1
                Dim cmColumn As ColumnModel = tmTable.Columns(intColumn)
                Dim mType As Match = Regex.Match(cmColumn.SqlType, "^(\w+)(?:\((\w+)(?:,(\d+))?\))?")
                Dim oLength As Object = Nothing, oPrecision As Object = Nothing, oScale As Object = Nothing
                ' Only text and decimal or numeric types get a length or precision; SQL Server
                ' also reports precision for integer, float and money types and lengths for binary
                ' types, and 2147483647 or 1073741823 rather than -1 for text and ntext.
                If IsText(cmColumn.SqlType) Then
                    oLength = If(mType.Groups(2).Value = String.Empty OrElse mType.Groups(2).Value = "max", -1, CInt(mType.Groups(2).Value))
                ElseIf mType.Groups(1).Value = "decimal" OrElse mType.Groups(1).Value = "numeric" Then
                    oPrecision = If(mType.Groups(2).Value = String.Empty, 18, CInt(mType.Groups(2).Value))
                    oScale = If(mType.Groups(3).Value = String.Empty, 0, CInt(mType.Groups(3).Value))
                End If
                Exec("INSERT INTO INFORMATION_SCHEMA_COLUMNS VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8)",
                     tmTable.Name, cmColumn.Name, intColumn + 1, SqlServerDefault(cmColumn.DefaultExpr), If(cmColumn.IsNullable, "YES", "NO"),
                     mType.Groups(1).Value, oLength, oPrecision, oScale)
                Exec("INSERT INTO sys_columns VALUES (@p0, @p1, @p2)", lngObjectId, intColumn + 1, cmColumn.Name)
                If cmColumn.IsIdentity Then Exec("INSERT INTO sys_identity_columns VALUES (@p0, @p1, @p2)", lngObjectId, intColumn + 1, cmColumn.Name)
            Next

            If tmTable.PkColumns.Count > 0 Then AddKey(tmTable.Name, tmTable.PkName, "PRIMARY KEY", tmTable.PkColumns)
            For Each fkKey In tmTable.ForeignKeys
                AddKey(tmTable.Name, fkKey.Name, "FOREIGN KEY", fkKey.Columns)
                Dim tmReferenced As TableModel = lstModels.FirstOrDefault(Function(tm) tm.Name.Equals(fkKey.RefTable, StringComparison.OrdinalIgnoreCase))
                Exec("INSERT INTO INFORMATION_SCHEMA_REFERENTIAL_CONSTRAINTS VALUES (@p0, @p1)", fkKey.Name, If(tmReferenced?.PkName, "PK_" & fkKey.RefTable))
            Next

            ' Only indexes made by CREATE INDEX; SQLite's automatic ones stand for keys.
            Dim intIndexId As Integer = 1
            ' Only CREATE INDEX indexes appear, all as nonclustered with ids from 2; SQL Server
            ' also lists the indexes behind primary keys and a row with index_id 0 or 1 for the
            ' heap or clustered index.
            For Each aoIndex In Query("SELECT name, [unique] FROM pragma_index_list(@p0) WHERE origin = 'c' ORDER BY name", tmTable.Name)
                intIndexId += 1
                Exec("INSERT INTO sys_indexes VALUES (@p0, @p1, @p2, 2, @p3, 0, 0)", lngObjectId, intIndexId, aoIndex(0), aoIndex(1))
                For Each aoKey In Query("SELECT seqno, cid, [desc] FROM pragma_index_xinfo(@p0) WHERE key = 1 ORDER BY seqno", aoIndex(0))
                    Exec("INSERT INTO sys_index_columns VALUES (@p0, @p1, @p2, @p3, @p4)", lngObjectId, intIndexId, CLng(aoKey(1)) + 1, CLng(aoKey(0)) + 1, aoKey(2))
                Next
            Next
        Next
    End Sub

    Private Sub AddKey(strTable As String, strName As String, strType As String, lstColumns As List(Of String))
        Exec("INSERT INTO INFORMATION_SCHEMA_TABLE_CONSTRAINTS VALUES (@p0, @p1, @p2)", strTable, strName, strType)
        For intColumn As Integer = 0 To lstColumns.Count - 1
            Exec("INSERT INTO INFORMATION_SCHEMA_KEY_COLUMN_USAGE VALUES (@p0, @p1, @p2, @p3)", strTable, strName, lstColumns(intColumn), intColumn + 1)
        Next
    End Sub
End Class
