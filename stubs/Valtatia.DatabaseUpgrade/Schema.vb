' Stand-in for the maker's database upgrade library Valtatia.DatabaseUpgrade: loads and saves a
' schema as XML, reads a live schema through the catalog views, and writes the T-SQL that brings a
' live database up to a target schema without dropping tables or columns.

Public NotInheritable Class Schema

    Private Sub New()
    End Sub

    Public Shared Function LoadSchema(sStream As IO.Stream) As Database
        Return CType(New XmlSerializer(GetType(Database)).Deserialize(sStream), Database)
    End Function

    Public Shared Function SaveSchemaXmlString(dDatabase As Database) As String
        ' No declaration, since a StringWriter's would claim utf-16 for text that is saved as UTF-8.
        Using swWriter As New IO.StringWriter()
            Using xwWriter As Xml.XmlWriter = Xml.XmlWriter.Create(swWriter, New Xml.XmlWriterSettings With {.Indent = True, .OmitXmlDeclaration = True})
                Dim xsSerializer As New XmlSerializer(GetType(Database))
                xsSerializer.Serialize(xwWriter, dDatabase)
            End Using
            Return swWriter.ToString()
        End Using
    End Function

    ''' <summary>
    ''' Reads tables, columns, identities, keys and indexes inside the caller's transaction.
    ''' </summary>
    Public Shared Function GetDatabaseSchema(scConnection As SqlConnection, stTransaction As SqlTransaction) As Database
        Dim dResult As New Database()
        Dim dicTables As New Dictionary(Of String, Table)(StringComparer.OrdinalIgnoreCase)
        Dim dicForeignKeys As New Dictionary(Of String, ForeignKey)(StringComparer.OrdinalIgnoreCase)

        ReadRows("SELECT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_TYPE = 'BASE TABLE' ORDER BY TABLE_NAME", scConnection, stTransaction,
                 Sub(drRow)
                     Dim tTable As New Table With {.Name = CStr(drRow(0))}
                     dicTables(tTable.Name) = tTable
                     dResult.Tables.Add(tTable)
                 End Sub)

        ReadRows("SELECT TABLE_NAME, COLUMN_NAME, ORDINAL_POSITION, DATA_TYPE, CHARACTER_MAXIMUM_LENGTH, NUMERIC_PRECISION, NUMERIC_SCALE, IS_NULLABLE, COLUMN_DEFAULT FROM INFORMATION_SCHEMA.COLUMNS ORDER BY TABLE_NAME, ORDINAL_POSITION", scConnection, stTransaction,
                 Sub(drRow)
                     Dim cColumn As New Column With {.Name = CStr(drRow("COLUMN_NAME")), .Type = CStr(drRow("DATA_TYPE")), .Nullable = CStr(drRow("IS_NULLABLE")) = "YES"}
                     If Not IsDBNull(drRow("CHARACTER_MAXIMUM_LENGTH")) Then cColumn.Length = CInt(drRow("CHARACTER_MAXIMUM_LENGTH"))
                     If Not IsDBNull(drRow("NUMERIC_PRECISION")) Then cColumn.Precision = CInt(drRow("NUMERIC_PRECISION"))
                     If Not IsDBNull(drRow("NUMERIC_SCALE")) Then cColumn.Scale = CInt(drRow("NUMERIC_SCALE"))
                     If Not IsDBNull(drRow("COLUMN_DEFAULT")) Then cColumn.DefaultValue = CStr(drRow("COLUMN_DEFAULT"))
                     If dicTables.ContainsKey(CStr(drRow("TABLE_NAME"))) Then dicTables(CStr(drRow("TABLE_NAME"))).Columns.Add(cColumn)
                 End Sub)

        ReadRows("SELECT OBJECT_NAME(object_id) AS TABLE_NAME, name AS COLUMN_NAME FROM sys.identity_columns", scConnection, stTransaction,
                 Sub(drRow)
                     Dim tTable As Table = Nothing
                     If dicTables.TryGetValue(CStr(drRow(0)), tTable) Then
                         For Each cColumn As Column In tTable.Columns.Where(Function(c) Same(c.Name, CStr(drRow(1))))
                             cColumn.Identity = True
                         Next
                     End If
                 End Sub)

        ReadRows("SELECT tc.TABLE_NAME, tc.CONSTRAINT_NAME, tc.CONSTRAINT_TYPE, kcu.COLUMN_NAME, kcu.ORDINAL_POSITION FROM INFORMATION_SCHEMA.TABLE_CONSTRAINTS tc INNER JOIN INFORMATION_SCHEMA.KEY_COLUMN_USAGE kcu ON kcu.CONSTRAINT_NAME = tc.CONSTRAINT_NAME AND kcu.TABLE_NAME = tc.TABLE_NAME WHERE tc.CONSTRAINT_TYPE IN ('PRIMARY KEY', 'FOREIGN KEY') ORDER BY tc.TABLE_NAME, tc.CONSTRAINT_NAME, kcu.ORDINAL_POSITION", scConnection, stTransaction,
                 Sub(drRow)
                     Dim tTable As Table = Nothing
                     Dim strName As String = CStr(drRow("CONSTRAINT_NAME"))
                     If Not dicTables.TryGetValue(CStr(drRow("TABLE_NAME")), tTable) Then Return
                     If CStr(drRow("CONSTRAINT_TYPE")) = "PRIMARY KEY" Then
                         If tTable.PrimaryKey Is Nothing Then tTable.PrimaryKey = New Key With {.Name = strName}
                         tTable.PrimaryKey.Columns.Add(CStr(drRow("COLUMN_NAME")))
                     Else
                         If Not dicForeignKeys.ContainsKey(strName) Then
                             dicForeignKeys(strName) = New ForeignKey With {.Name = strName}
                             tTable.ForeignKeys.Add(dicForeignKeys(strName))
                         End If
                         dicForeignKeys(strName).Columns.Add(CStr(drRow("COLUMN_NAME")))
                     End If
                 End Sub)

        ReadRows("SELECT rc.CONSTRAINT_NAME, kcu.TABLE_NAME AS REFERENCED_TABLE, kcu.COLUMN_NAME AS REFERENCED_COLUMN, kcu.ORDINAL_POSITION FROM INFORMATION_SCHEMA.REFERENTIAL_CONSTRAINTS rc INNER JOIN INFORMATION_SCHEMA.KEY_COLUMN_USAGE kcu ON kcu.CONSTRAINT_NAME = rc.UNIQUE_CONSTRAINT_NAME ORDER BY rc.CONSTRAINT_NAME, kcu.ORDINAL_POSITION", scConnection, stTransaction,
                 Sub(drRow)
                     Dim fkKey As ForeignKey = Nothing
                     If dicForeignKeys.TryGetValue(CStr(drRow("CONSTRAINT_NAME")), fkKey) Then
                         fkKey.ReferencedTable = CStr(drRow("REFERENCED_TABLE"))
                         fkKey.ReferencedColumns.Add(CStr(drRow("REFERENCED_COLUMN")))
                     End If
                 End Sub)

        ReadRows("SELECT t.name AS TABLE_NAME, i.name AS INDEX_NAME, i.is_unique, c.name AS COLUMN_NAME, ic.key_ordinal, ic.is_descending_key FROM sys.indexes i INNER JOIN sys.tables t ON t.object_id = i.object_id INNER JOIN sys.index_columns ic ON ic.object_id = i.object_id AND ic.index_id = i.index_id INNER JOIN sys.columns c ON c.object_id = ic.object_id AND c.column_id = ic.column_id WHERE i.is_primary_key = 0 AND i.is_unique_constraint = 0 AND i.type > 0 ORDER BY t.name, i.name, ic.key_ordinal", scConnection, stTransaction,
                 Sub(drRow)
                     Dim tTable As Table = Nothing
                     If Not dicTables.TryGetValue(CStr(drRow("TABLE_NAME")), tTable) Then Return
                     Dim iIndex As Index = tTable.Indexes.FirstOrDefault(Function(i) Same(i.Name, CStr(drRow("INDEX_NAME"))))
                     If iIndex Is Nothing Then
                         iIndex = New Index With {.Name = CStr(drRow("INDEX_NAME")), .Unique = CBool(drRow("is_unique"))}
                         tTable.Indexes.Add(iIndex)
                     End If
                     iIndex.Columns.Add(New IndexColumn With {.Name = CStr(drRow("COLUMN_NAME")), .Descending = CBool(drRow("is_descending_key"))})
                 End Sub)

        Return dResult
    End Function

    ''' <summary>
    ''' Statements that bring dOld up to dNew, in the order they must run: new tables, new columns
    ''' and defaults and primary keys, dropped foreign keys and indexes, then added ones. Objects
    ''' only in dOld are left alone.
    ''' </summary>
    Public Shared Function GenerateUpgradeScripts(dOld As Database, dNew As Database, lstWarnings As List(Of String), uoOptions As UpgradeOptions) As List(Of String)
        Dim lstCreates As New List(Of String)
        Dim lstAlters As New List(Of String)
        Dim lstDrops As New List(Of String)
        Dim lstAdds As New List(Of String)

        For Each tNew As Table In dNew.Tables
            Dim tOld As Table = dOld.Tables.FirstOrDefault(Function(t) Same(t.Name, tNew.Name))
            Dim strTable As String = $"[dbo].[{tNew.Name}]"

            If tOld Is Nothing Then
                If Not uoOptions.TablesAddNew Then
                    lstWarnings.Add($"Table {tNew.Name} is missing.")
                    Continue For
                End If
                Dim lstDefinitions As List(Of String) = tNew.Columns.Select(Function(c) ColumnDefinition(tNew, c, uoOptions, lstWarnings)).ToList()
                If tNew.PrimaryKey IsNot Nothing Then
                    If uoOptions.PrimaryKeysAddNew Then
                        lstDefinitions.Add($"CONSTRAINT [{tNew.PrimaryKey.Name}] PRIMARY KEY ({ColumnList(tNew.PrimaryKey.Columns)})")
                    Else
                        lstWarnings.Add($"Primary key {tNew.PrimaryKey.Name} is missing.")
                    End If
                End If
                lstCreates.Add($"CREATE TABLE {strTable} ({String.Join(", ", lstDefinitions)})")
                tOld = New Table()
            Else
                For Each cNew As Column In tNew.Columns
                    Dim cOld As Column = tOld.Columns.FirstOrDefault(Function(c) Same(c.Name, cNew.Name))
                    If cOld Is Nothing Then
                        If uoOptions.ColumnsAddNew Then
                            lstAlters.Add($"ALTER TABLE {strTable} ADD {ColumnDefinition(tNew, cNew, uoOptions, lstWarnings)}")
                        Else
                            lstWarnings.Add($"Column {tNew.Name}.{cNew.Name} is missing.")
                        End If
                        Continue For
                    End If
                    If Not Same(cOld.TypeText(), cNew.TypeText()) OrElse cOld.Nullable <> cNew.Nullable Then
                        lstWarnings.Add($"Column {tNew.Name}.{cNew.Name} is {cOld.TypeText()} {NullText(cOld)}, not {cNew.TypeText()} {NullText(cNew)}; it is left as it is.")
                    End If
                    If cOld.Identity <> cNew.Identity Then
                        lstWarnings.Add($"The identity of column {tNew.Name}.{cNew.Name} cannot be changed.")
                    End If
                    If Not Same(DefaultText(cOld.DefaultValue), DefaultText(cNew.DefaultValue)) Then
                        If cOld.DefaultValue Is Nothing AndAlso uoOptions.ColumnsSetDefaultValue Then
                            lstAlters.Add($"ALTER TABLE {strTable} ADD CONSTRAINT [DF_{tNew.Name}_{cNew.Name}] DEFAULT ({cNew.DefaultValue}) FOR [{cNew.Name}]")
                        Else
                            lstWarnings.Add($"The default of column {tNew.Name}.{cNew.Name} is {If(cOld.DefaultValue, "none")}, not {If(cNew.DefaultValue, "none")}.")
                        End If
                    End If
                Next
                If tNew.PrimaryKey IsNot Nothing Then
                    If tOld.PrimaryKey Is Nothing AndAlso uoOptions.PrimaryKeysAddNew Then
                        lstAlters.Add($"ALTER TABLE {strTable} ADD CONSTRAINT [{tNew.PrimaryKey.Name}] PRIMARY KEY ({ColumnList(tNew.PrimaryKey.Columns)})")
                    ElseIf tOld.PrimaryKey Is Nothing OrElse Not Same(ColumnList(tOld.PrimaryKey.Columns), ColumnList(tNew.PrimaryKey.Columns)) Then
                        lstWarnings.Add($"The primary key of table {tNew.Name} differs from {tNew.PrimaryKey.Name}.")
                    End If
                End If
            End If

            For Each fkNew As ForeignKey In tNew.ForeignKeys
                Dim fkOld As ForeignKey = tOld.ForeignKeys.FirstOrDefault(Function(k) Same(k.Name, fkNew.Name))
                Dim strAdd As String = $"ALTER TABLE {strTable} ADD CONSTRAINT [{fkNew.Name}] FOREIGN KEY ({ColumnList(fkNew.Columns)}) REFERENCES [dbo].[{fkNew.ReferencedTable}] ({ColumnList(fkNew.ReferencedColumns)})"
                If fkOld Is Nothing Then
                    If uoOptions.ForeignKeysAddNew Then lstAdds.Add(strAdd) Else lstWarnings.Add($"Foreign key {fkNew.Name} is missing.")
                ElseIf Not Same(ForeignKeyText(fkOld), ForeignKeyText(fkNew)) Then
                    If uoOptions.ForeignKeysAdjustExisting Then
                        lstDrops.Add($"ALTER TABLE {strTable} DROP CONSTRAINT [{fkOld.Name}]")
                        lstAdds.Add(strAdd)
                    Else
                        lstWarnings.Add($"Foreign key {fkNew.Name} differs.")
                    End If
                End If
            Next

            For Each iNew As Index In tNew.Indexes
                Dim iOld As Index = tOld.Indexes.FirstOrDefault(Function(i) Same(i.Name, iNew.Name))
                Dim strAdd As String = $"CREATE {If(iNew.Unique, "UNIQUE ", "")}NONCLUSTERED INDEX [{iNew.Name}] ON {strTable} ({IndexText(iNew)})"
                If iOld Is Nothing Then
                    If uoOptions.IndexesAddNew Then lstAdds.Add(strAdd) Else lstWarnings.Add($"Index {iNew.Name} is missing.")
                ElseIf iOld.Unique <> iNew.Unique OrElse Not Same(IndexText(iOld), IndexText(iNew)) Then
                    If uoOptions.IndexesAdjustExisting Then
                        lstDrops.Add($"DROP INDEX [{iOld.Name}] ON {strTable}")
                        lstAdds.Add(strAdd)
                    Else
                        lstWarnings.Add($"Index {iNew.Name} differs.")
                    End If
                End If
            Next
        Next

        Return lstCreates.Concat(lstAlters).Concat(lstDrops).Concat(lstAdds).ToList()
    End Function

    Private Shared Function ColumnDefinition(tTable As Table, cColumn As Column, uoOptions As UpgradeOptions, lstWarnings As List(Of String)) As String
        Dim strResult As String = $"[{cColumn.Name}] {cColumn.TypeText()}"

        If cColumn.Identity Then
            If uoOptions.ColumnsSetIdentity Then strResult &= " IDENTITY(1,1)" Else lstWarnings.Add($"Column {tTable.Name}.{cColumn.Name} is added without its identity.")
        End If
        strResult &= " " & NullText(cColumn)
        If cColumn.DefaultValue IsNot Nothing Then
            If uoOptions.ColumnsSetDefaultValue Then strResult &= $" CONSTRAINT [DF_{tTable.Name}_{cColumn.Name}] DEFAULT ({cColumn.DefaultValue})" Else lstWarnings.Add($"Column {tTable.Name}.{cColumn.Name} is added without its default.")
        End If

        Return strResult
    End Function

    Private Shared Sub ReadRows(strSql As String, scConnection As SqlConnection, stTransaction As SqlTransaction, aRow As Action(Of SqlDataReader))
        Using scComm As New SqlCommand(strSql, scConnection, stTransaction)
            Using drReader As SqlDataReader = scComm.ExecuteReader()
                While drReader.Read()
                    aRow(drReader)
                End While
            End Using
        End Using
    End Sub

    Private Shared Function Same(strA As String, strB As String) As Boolean
        Return String.Equals(strA, strB, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function NullText(cColumn As Column) As String
        Return If(cColumn.Nullable, "NULL", "NOT NULL")
    End Function

    ''' <summary>
    ''' SQL Server shows a default of 0 as ((0)), so parentheses are not compared.
    ''' </summary>
    Private Shared Function DefaultText(strDefault As String) As String
        Return If(strDefault, String.Empty).Replace("(", String.Empty).Replace(")", String.Empty).Trim()
    End Function

    Private Shared Function ColumnList(lstColumns As List(Of String)) As String
        Return String.Join(", ", lstColumns.Select(Function(c) $"[{c}]"))
    End Function

    Private Shared Function ForeignKeyText(fkKey As ForeignKey) As String
        Return $"{ColumnList(fkKey.Columns)} {fkKey.ReferencedTable} {ColumnList(fkKey.ReferencedColumns)}"
    End Function

    Private Shared Function IndexText(iIndex As Index) As String
        Return String.Join(", ", iIndex.Columns.Select(Function(c) $"[{c.Name}] {If(c.Descending, "DESC", "ASC")}"))
    End Function

End Class
