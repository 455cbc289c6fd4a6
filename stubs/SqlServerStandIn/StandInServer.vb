' Stands in for Microsoft SQL Server: accepts System.Data.SqlClient connections over TDS on
' 127.0.0.1 and runs each session's T-SQL, translated, on its own SQLite connection.
' Usage: dotnet SqlServerStandIn.dll <port> <dataFolder>; one <dataFolder>/<database>.sqlite per database.

Imports System.Globalization
Imports System.Net
Imports System.Net.Sockets
Imports System.Numerics
Imports System.Threading

''' <summary>
''' Mimics SQL Server for System.Data.SqlClient clients on loopback, speaking TDS and running each
''' session's T-SQL through SqlTranslator on a SQLite file. Main accepts each TCP client and gives
''' it its own background TdsSession thread. Run reads one whole request message and passes it to a
''' handler by packet type. The handler writes tokens into the shared m_msOut buffer, and
''' SendMessage then splits that buffer into reply packets. A session has to log in before batches,
''' RPCs or transaction requests can reach its translator.
''' </summary>
Public Module StandInServer
    Public Function Main(astrArgs As String()) As Integer
        Dim intPort As Integer = CInt(astrArgs(0))
        Dim strDataFolder As String = Path.GetFullPath(astrArgs(1))
        Directory.CreateDirectory(strDataFolder)

        ' Binds to loopback only, whereas SQL Server listens on the addresses its configuration
        ' enables.
        Dim tlListener As New TcpListener(IPAddress.Loopback, intPort)
        tlListener.Start()
        Console.WriteLine($"Listening on 127.0.0.1:{intPort}")

        Do
            Dim tdsSession As New TdsSession(tlListener.AcceptTcpClient(), strDataFolder)
            Dim thSession As New Thread(AddressOf tdsSession.Run) With {.IsBackground = True}
            thSession.Start()
        Loop
    End Function
End Module

''' <summary>
''' One client connection: answers PRELOGIN (no encryption) and LOGIN7, then runs SQL batches, RPC
''' calls (sp_executesql) and transaction manager requests, writing the TDS token stream back.
''' </summary>
Public Class TdsSession
    Private Const DONE_MORE As UShort = &H1
    Private Const DONE_ERROR As UShort = &H2
    Private Const DONE_COUNT As UShort = &H10
    Private Const DONE_ATTN As UShort = &H20
    ' SQL_Latin1_General_CP1_CI_AS.
    Private Shared ReadOnly m_abCollation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Private ReadOnly m_tcClient As TcpClient
    Private ReadOnly m_nsStream As NetworkStream
    Private ReadOnly m_strDataFolder As String
    Private ReadOnly m_msOut As New MemoryStream
    Private ReadOnly m_bwOut As New BinaryWriter(m_msOut)
    Private m_intPacketSize As Integer = 4096
    Private m_bytPacketId As Byte
    Private m_lngTransaction As Long
    Private m_stTranslator As SqlTranslator

    ''' <summary>How a result column goes on the wire: its TDS kind and size.</summary>
    Private Class TdsColumn
        Public strKind As String
        Public intLength As Integer
        Public intPrecision As Integer
        Public intScale As Integer
    End Class

    Public Sub New(tcClient As TcpClient, strDataFolder As String)
        m_tcClient = tcClient
        m_tcClient.NoDelay = True
        m_nsStream = tcClient.GetStream()
        m_strDataFolder = strDataFolder
    End Sub

    Public Sub Run()
        Try
            Dim bytType As Byte, bytStatus As Byte
            Dim abMessage As Byte() = ReadMessage(bytType, bytStatus)
            Do While abMessage IsNot Nothing
                ' A pooled connection handed to a new user: undo what the last one left open.
                If (bytStatus And &H18) <> 0 AndAlso m_stTranslator IsNot Nothing Then
                    If m_stTranslator.InTransaction Then m_stTranslator.Exec("ROLLBACK")
                    WriteEnvChange(18, New Byte() {}, New Byte() {})
                End If

                Select Case bytType
                    Case 18 : WritePreloginResponse()
                    Case 16 : HandleLogin(abMessage)
                    Case 1 : HandleBatch(abMessage)
                    Case 3 : HandleRpc(abMessage)
                    Case 14 : HandleTransaction(abMessage)
                    Case 6 : WriteDone(&HFD, DONE_ATTN, 0, -1)
                End Select
                SendMessage()
                abMessage = ReadMessage(bytType, bytStatus)
            Loop
        Catch ex As IOException
        Catch ex As SocketException
        Catch ex As Exception
            Console.Error.WriteLine(ex)
        Finally
            m_stTranslator?.Dispose()
            m_tcClient.Close()
        End Try
    End Sub

#Region "Packets"

    ''' <summary>Reads one whole message (all its packets); Nothing when the client has gone.</summary>
    Private Function ReadMessage(ByRef bytType As Byte, ByRef bytStatus As Byte) As Byte()
        Dim msMessage As New MemoryStream
        Dim abHeader(7) As Byte
        Dim blnFirst As Boolean = True

        Do
            If Not ReadExact(abHeader) Then Return Nothing
            If blnFirst Then
                bytType = abHeader(0)
                bytStatus = abHeader(1)
                blnFirst = False
            End If
            Dim abBody((CInt(abHeader(2)) << 8 Or abHeader(3)) - 9) As Byte
            If Not ReadExact(abBody) Then Return Nothing
            msMessage.Write(abBody, 0, abBody.Length)
        Loop Until (abHeader(1) And 1) <> 0

        Return msMessage.ToArray()
    End Function

    Private Function ReadExact(abBuffer As Byte()) As Boolean
        Dim intRead As Integer = 0
        Do While intRead < abBuffer.Length
            Dim intCount As Integer = m_nsStream.Read(abBuffer, intRead, abBuffer.Length - intRead)
            If intCount = 0 Then Return False
            intRead += intCount
        Loop
        Return True
    End Function

    ''' <summary>Sends the buffered tokens as one tabular result message, split into packets.</summary>
    Private Sub SendMessage()
        Dim abData As Byte() = m_msOut.ToArray()
        Dim intPos As Integer = 0
        m_msOut.SetLength(0)

        Do
            Dim intLength As Integer = Math.Min(m_intPacketSize - 8, abData.Length - intPos)
            Dim blnLast As Boolean = intPos + intLength >= abData.Length
            m_bytPacketId = CByte((m_bytPacketId + 1) And &HFF)
            Dim abPacket(intLength + 7) As Byte
            abPacket(0) = 4
            abPacket(1) = CByte(If(blnLast, 1, 0))
            abPacket(2) = CByte((intLength + 8) >> 8)
            abPacket(3) = CByte((intLength + 8) And &HFF)
            ' Bytes 4 and 5 stay zero, while SQL Server puts the session's SPID there.
            abPacket(6) = m_bytPacketId
            Array.Copy(abData, intPos, abPacket, 8, intLength)
            m_nsStream.Write(abPacket, 0, abPacket.Length)
            intPos += intLength
            If blnLast Then Exit Do
        Loop
    End Sub

#End Region

#Region "Requests"

    ''' <summary>
    ''' SQL Server can negotiate TLS, but this always answers that encryption is not supported, so
    ''' the whole session, login included, goes unencrypted.
    ''' </summary>
    Private Sub WritePreloginResponse()
        ' Options VERSION, ENCRYPTION (2 = not supported, so no TLS at all), INSTOPT and MARS,
        ' then their data: version 15.0.2000.0, 2, 0, 0.
        m_bwOut.Write(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF,
                                  15, 0, 7, &HD0, 0, 0, 2, 0, 0})
    End Sub

    Private Sub HandleLogin(abLogin As Byte())
        ' Only the packet size and the database name are read, so any user name and password are
        ' accepted, unlike SQL Server, which authenticates the login.
        Dim intPacketSize As Integer = BitConverter.ToInt32(abLogin, 8)
        ' The database name's offset and length sit at byte 68 of the LOGIN7 fixed part.
        Dim strDatabase As String = Encoding.Unicode.GetString(abLogin, BitConverter.ToUInt16(abLogin, 68), BitConverter.ToUInt16(abLogin, 70) * 2)
        If strDatabase = String.Empty Then strDatabase = "master"
        If intPacketSize < 512 OrElse intPacketSize > 32767 Then intPacketSize = 4096

        Try
            m_stTranslator = New SqlTranslator(Path.Combine(m_strDataFolder, strDatabase & ".sqlite"), strDatabase)
        Catch ex As Exception
            WriteError(4060, $"Cannot open database ""{strDatabase}"" requested by the login. {ex.Message}")
            WriteDone(&HFD, DONE_ERROR, 0, -1)
            Return
        End Try

        WriteEnvChange(1, strDatabase, "master")
        WriteEnvChange(7, m_abCollation, New Byte() {})
        WriteEnvChange(2, "us_english", String.Empty)
        Dim strProgram As String = "Microsoft SQL Server"
        m_bwOut.Write(CByte(&HAD))
        m_bwOut.Write(CUShort(10 + strProgram.Length * 2))
        m_bwOut.Write(New Byte() {1, &H74, 0, 0, 4})
        WriteBVarchar(strProgram)
        m_bwOut.Write(New Byte() {15, 0, 7, &HD0})
        WriteEnvChange(4, intPacketSize.ToString(CultureInfo.InvariantCulture), m_intPacketSize.ToString(CultureInfo.InvariantCulture))
        WriteDone(&HFD, 0, 0, -1)
        m_intPacketSize = intPacketSize
    End Sub

    Private Sub HandleBatch(abBatch As Byte())
        Dim prRequest As New PacketReader(abBatch)
        prRequest.SkipAllHeaders()
        Dim blnOk As Boolean = RunStatements(prRequest.ReadUnicode((abBatch.Length - prRequest.intPos) \ 2), Nothing, &HFD)
        WriteDone(&HFD, If(blnOk, 0US, DONE_ERROR), 0, -1)
    End Sub

    Private Sub HandleRpc(abRpc As Byte())
        Dim prRequest As New PacketReader(abRpc)
        prRequest.SkipAllHeaders()
        Dim strProcedure As String
        Dim intNameLength As Integer = prRequest.ReadUShort()
        If intNameLength = &HFFFF Then
            ' Well-known procedures are sent by number; 10 is sp_executesql.
            Dim intProcId As Integer = prRequest.ReadUShort()
            strProcedure = If(intProcId = 10, "sp_executesql", $"procedure #{intProcId}")
        Else
            strProcedure = prRequest.ReadUnicode(intNameLength)
        End If
        prRequest.ReadUShort()

        Dim lstParams As New List(Of KeyValuePair(Of String, Object))
        Try
            Do While prRequest.intPos < abRpc.Length AndAlso abRpc(prRequest.intPos) < &H80
                Dim strName As String = prRequest.ReadUnicode(prRequest.ReadByte())
                prRequest.ReadByte()
                lstParams.Add(New KeyValuePair(Of String, Object)(strName, prRequest.ReadTypedValue()))
            Loop
        Catch ex As Exception
            WriteError(ex)
            WriteDone(&HFE, DONE_ERROR, 0, -1)
            Return
        End Try

        Dim blnOk As Boolean
        ' sp_executesql is the only procedure run. Any other gets error 2812 even if SQL Server
        ' would have it. The declaration list in the second parameter is never parsed or checked
        ' against the values.
        If strProcedure.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) AndAlso lstParams.Count > 0 Then
            ' The statement and the parameter declarations come first, then the named values.
            Dim dicParams As New Dictionary(Of String, Object)
            For Each kvParam In lstParams.Skip(2)
                dicParams(kvParam.Key) = kvParam.Value
            Next
            blnOk = RunStatements(CStr(lstParams(0).Value), dicParams, &HFF)
            If blnOk Then
                m_bwOut.Write(CByte(&H79))
                m_bwOut.Write(0)
            End If
        Else
            WriteError(2812, $"Could not find stored procedure '{strProcedure}'.")
        End If
        WriteDone(&HFE, If(blnOk, 0US, DONE_ERROR), 0, -1)
    End Sub

    Private Sub HandleTransaction(abRequest As Byte())
        Dim prRequest As New PacketReader(abRequest)
        prRequest.SkipAllHeaders()
        Dim intRequest As Integer = prRequest.ReadUShort()

        Try
            ' Only begin (5), commit (7) and rollback (8) do anything. Any other transaction
            ' manager request, such as a save point, just gets a plain DONE. Nested begins share
            ' the one SQLite transaction.
            Select Case intRequest
                Case 5
                    ' IMMEDIATE takes the write lock now, so two transactions wait rather than deadlock.
                    If Not m_stTranslator.InTransaction Then m_stTranslator.Exec("BEGIN IMMEDIATE")
                    m_lngTransaction += 1
                    WriteEnvChange(8, BitConverter.GetBytes(m_lngTransaction), New Byte() {})
                Case 7, 8
                    If m_stTranslator.InTransaction Then m_stTranslator.Exec(If(intRequest = 7, "COMMIT", "ROLLBACK"))
                    WriteEnvChange(CByte(If(intRequest = 7, 9, 10)), New Byte() {}, BitConverter.GetBytes(m_lngTransaction))
            End Select
            WriteDone(&HFD, 0, 0, -1)
        Catch ex As Exception
            WriteError(ex)
            WriteDone(&HFD, DONE_ERROR, 0, -1)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the statements one by one, each answered with its rows and a DONE (or DONEINPROC)
    ''' token. The first error stops the batch; False then.
    ''' </summary>
    Private Function RunStatements(strSql As String, dicParams As Dictionary(Of String, Object), bytDoneToken As Byte) As Boolean
        For Each strStatement As String In SqlTranslator.SplitTopLevel(strSql, ";"c)
            If strStatement.Trim() = String.Empty Then Continue For
            Dim lngStart As Long = m_msOut.Length
            Try
                Dim rsResult As ResultSet = m_stTranslator.ExecuteStatement(strStatement, dicParams)
                If rsResult.astrNames IsNot Nothing Then WriteResultSet(rsResult)
                WriteDone(bytDoneToken, DONE_MORE, If(rsResult.astrNames IsNot Nothing, &HC1US, 0US), rsResult.intCount)
            Catch ex As Exception
                m_msOut.SetLength(lngStart)
                WriteError(ex)
                ' Every error ends the batch here, whereas in SQL Server many errors end only the
                ' failing statement and the batch goes on.
                Return False
            End Try
        Next
        Return True
    End Function

#End Region

#Region "Tokens"

    Private Sub WriteDone(bytToken As Byte, intStatus As UShort, intCommand As UShort, intCount As Integer)
        m_bwOut.Write(bytToken)
        m_bwOut.Write(If(intCount >= 0, intStatus Or DONE_COUNT, intStatus))
        m_bwOut.Write(intCommand)
        m_bwOut.Write(CLng(Math.Max(intCount, 0)))
    End Sub

    Private Sub WriteError(ex As Exception)
        Dim strMessage As String = Nothing
        Dim intNumber As Integer = SqlTranslator.MapError(ex, strMessage)
        WriteError(intNumber, strMessage)
    End Sub

    Private Sub WriteError(intNumber As Integer, strMessage As String)
        Dim strServer As String = "SqlServerStandIn"
        If strMessage.Length > 4000 Then strMessage = strMessage.Substring(0, 4000)
        m_bwOut.Write(CByte(&HAA))
        m_bwOut.Write(CUShort(4 + 1 + 1 + 2 + strMessage.Length * 2 + 1 + strServer.Length * 2 + 1 + 4))
        m_bwOut.Write(intNumber)
        m_bwOut.Write(CByte(1))
        m_bwOut.Write(CByte(16))
        m_bwOut.Write(CUShort(strMessage.Length))
        m_bwOut.Write(Encoding.Unicode.GetBytes(strMessage))
        WriteBVarchar(strServer)
        WriteBVarchar(String.Empty)
        m_bwOut.Write(1)
    End Sub

    Private Sub WriteEnvChange(bytType As Byte, strNew As String, strOld As String)
        m_bwOut.Write(CByte(&HE3))
        m_bwOut.Write(CUShort(3 + (strNew.Length + strOld.Length) * 2))
        m_bwOut.Write(bytType)
        WriteBVarchar(strNew)
        WriteBVarchar(strOld)
    End Sub

    Private Sub WriteEnvChange(bytType As Byte, abNew As Byte(), abOld As Byte())
        m_bwOut.Write(CByte(&HE3))
        m_bwOut.Write(CUShort(3 + abNew.Length + abOld.Length))
        m_bwOut.Write(bytType)
        m_bwOut.Write(CByte(abNew.Length))
        m_bwOut.Write(abNew)
        m_bwOut.Write(CByte(abOld.Length))
        m_bwOut.Write(abOld)
    End Sub

    Private Sub WriteBVarchar(strValue As String)
        m_bwOut.Write(CByte(strValue.Length))
        m_bwOut.Write(Encoding.Unicode.GetBytes(strValue))
    End Sub

    Private Sub WriteResultSet(rsResult As ResultSet)
        Dim atcColumns(rsResult.astrNames.Length - 1) As TdsColumn

        m_bwOut.Write(CByte(&H81))
        m_bwOut.Write(CUShort(atcColumns.Length))
        For intColumn As Integer = 0 To atcColumns.Length - 1
            Dim tcColumn As TdsColumn = DescribeColumn(rsResult.astrTypes(intColumn), rsResult.lstRows, intColumn)
            atcColumns(intColumn) = tcColumn
            ' Writes user type 0 and flags 1, so every column is described as nullable whatever
            ' its schema says.
            m_bwOut.Write(0)
            m_bwOut.Write(CUShort(1))
            Select Case tcColumn.strKind
                Case "bit" : m_bwOut.Write(New Byte() {&H68, 1})
                Case "tinyint" : m_bwOut.Write(New Byte() {&H26, 1})
                Case "int" : m_bwOut.Write(New Byte() {&H26, 4})
                Case "bigint" : m_bwOut.Write(New Byte() {&H26, 8})
                Case "float" : m_bwOut.Write(New Byte() {&H6D, 8})
                Case "datetime" : m_bwOut.Write(New Byte() {&H6F, 8})
                Case "decimal" : m_bwOut.Write(New Byte() {&H6A, CByte(DecimalSize(tcColumn.intPrecision)), CByte(tcColumn.intPrecision), CByte(tcColumn.intScale)})
                Case Else
                    m_bwOut.Write(CByte(&HE7))
                    m_bwOut.Write(CUShort(If(tcColumn.strKind = "nvarchar", tcColumn.intLength * 2, &HFFFF)))
                    m_bwOut.Write(m_abCollation)
            End Select
            Dim strName As String = rsResult.astrNames(intColumn)
            WriteBVarchar(If(strName.Length > 128, strName.Substring(0, 128), strName))
        Next

        For Each aoRow As Object() In rsResult.lstRows
            m_bwOut.Write(CByte(&HD1))
            For intColumn As Integer = 0 To atcColumns.Length - 1
                WriteValue(atcColumns(intColumn), aoRow(intColumn))
            Next
        Next
    End Sub

    ''' <summary>
    ''' The column's declared SQL Server type decides; expression columns (COUNT(*), literals) are
    ''' typed from their values as SQL Server would: int, bigint, float or nvarchar.
    ''' </summary>
    Private Shared Function DescribeColumn(strType As String, lstRows As List(Of Object()), intColumn As Integer) As TdsColumn
        Dim mType As Match = Regex.Match(If(strType, String.Empty), "^\s*(\w+)\s*(?:\(\s*(\w+)\s*(?:,\s*(\d+)\s*)?\))?")
        Dim strSize As String = mType.Groups(2).Value.ToLowerInvariant()

        ' Types are narrowed to a few wire types: smallint is sent as int, date and datetime2 as
        ' datetime (losing their range and precision), money and numeric as decimal, and char and
        ' varchar as nvarchar. SQL Server describes each column with its own type.
        Select Case mType.Groups(1).Value.ToLowerInvariant()
            Case "bit" : Return New TdsColumn With {.strKind = "bit"}
            Case "tinyint" : Return New TdsColumn With {.strKind = "tinyint"}
            Case "smallint", "int" : Return New TdsColumn With {.strKind = "int"}
            Case "bigint" : Return New TdsColumn With {.strKind = "bigint"}
            Case "float", "real", "double" : Return New TdsColumn With {.strKind = "float"}
            Case "datetime", "datetime2", "smalldatetime", "date" : Return New TdsColumn With {.strKind = "datetime"}
            Case "decimal", "numeric", "money"
                Return New TdsColumn With {.strKind = "decimal", .intPrecision = If(strSize = String.Empty, 18, CInt(strSize)),
                                           .intScale = If(mType.Groups(3).Value = String.Empty, 0, CInt(mType.Groups(3).Value))}
            Case "nvarchar", "varchar", "nchar", "char"
                ' Longer text than declared (SQLite does not check lengths) goes as max too.
                If strSize <> String.Empty AndAlso strSize <> "max" AndAlso CInt(strSize) <= 4000 AndAlso
                   lstRows.All(Function(aoRow) Convert.ToString(aoRow(intColumn), CultureInfo.InvariantCulture).Length <= CInt(strSize)) Then
                    Return New TdsColumn With {.strKind = "nvarchar", .intLength = CInt(strSize)}
                End If
                Return New TdsColumn With {.strKind = "nvarcharmax"}
            Case "text", "ntext" : Return New TdsColumn With {.strKind = "nvarcharmax"}
        End Select

        Dim strKind As String = "int"
        For Each aoRow As Object() In lstRows
            Dim oValue As Object = aoRow(intColumn)
            If TypeOf oValue Is String OrElse TypeOf oValue Is Byte() Then
                Return New TdsColumn With {.strKind = "nvarcharmax"}
            ElseIf TypeOf oValue Is Double Then
                strKind = "float"
            ElseIf TypeOf oValue Is Long AndAlso strKind = "int" AndAlso (CLng(oValue) > Integer.MaxValue OrElse CLng(oValue) < Integer.MinValue) Then
                strKind = "bigint"
            End If
        Next
        Return New TdsColumn With {.strKind = strKind}
    End Function

    Private Shared Function DecimalSize(intPrecision As Integer) As Integer
        Return If(intPrecision <= 9, 5, If(intPrecision <= 19, 9, If(intPrecision <= 28, 13, 17)))
    End Function

    Private Sub WriteValue(tcColumn As TdsColumn, oValue As Object)
        Dim blnNull As Boolean = oValue Is Nothing OrElse TypeOf oValue Is DBNull
        Dim ciInvariant As CultureInfo = CultureInfo.InvariantCulture

        Select Case tcColumn.strKind
            Case "nvarchar", "nvarcharmax"
                Dim abText As Byte() = If(blnNull, Nothing, Encoding.Unicode.GetBytes(If(TypeOf oValue Is Double, CDbl(oValue).ToString("R", ciInvariant), Convert.ToString(oValue, ciInvariant))))
                If tcColumn.strKind = "nvarchar" Then
                    m_bwOut.Write(If(blnNull, &HFFFFUS, CUShort(abText.Length)))
                    If Not blnNull Then m_bwOut.Write(abText)
                ElseIf blnNull Then
                    m_bwOut.Write(ULong.MaxValue)
                Else
                    ' PLP: total length, one chunk, then the zero terminator.
                    m_bwOut.Write(CLng(abText.Length))
                    If abText.Length > 0 Then
                        m_bwOut.Write(abText.Length)
                        m_bwOut.Write(abText)
                    End If
                    m_bwOut.Write(0)
                End If
                Return
        End Select

        If blnNull Then
            m_bwOut.Write(CByte(0))
            Return
        End If

        Select Case tcColumn.strKind
            Case "bit"
                Dim blnValue As Boolean = If(TypeOf oValue Is String, CStr(oValue) <> "0" AndAlso Not CStr(oValue).Equals("false", StringComparison.OrdinalIgnoreCase), Convert.ToDouble(oValue, ciInvariant) <> 0)
                m_bwOut.Write(New Byte() {1, CByte(If(blnValue, 1, 0))})
            Case "tinyint"
                m_bwOut.Write(New Byte() {1, Convert.ToByte(oValue, ciInvariant)})
            Case "int"
                m_bwOut.Write(CByte(4))
                m_bwOut.Write(Convert.ToInt32(oValue, ciInvariant))
            Case "bigint"
                m_bwOut.Write(CByte(8))
                m_bwOut.Write(Convert.ToInt64(oValue, ciInvariant))
            Case "float"
                m_bwOut.Write(CByte(8))
                m_bwOut.Write(Convert.ToDouble(oValue, ciInvariant))
            Case "datetime"
                Dim dValue As DateTime = If(TypeOf oValue Is String, DateTime.Parse(CStr(oValue), ciInvariant), Convert.ToDateTime(oValue, ciInvariant))
                ' Days since 1900-01-01, then the time of day in 1/300 seconds.
                m_bwOut.Write(CByte(8))
                m_bwOut.Write(CInt((dValue.Date - New DateTime(1900, 1, 1)).TotalDays))
                m_bwOut.Write(CUInt(Math.Min(Math.Round(dValue.TimeOfDay.TotalMilliseconds * 0.3), 25919999)))
            Case "decimal"
                Dim decValue As Decimal = Math.Round(Convert.ToDecimal(oValue, ciInvariant), tcColumn.intScale, MidpointRounding.AwayFromZero)
                For intDigit As Integer = 1 To tcColumn.intScale
                    decValue *= 10D
                Next
                Dim intSize As Integer = DecimalSize(tcColumn.intPrecision)
                Dim abMagnitude As Byte() = BigInteger.Abs(New BigInteger(decValue)).ToByteArray()
                Array.Resize(abMagnitude, intSize - 1)
                m_bwOut.Write(CByte(intSize))
                m_bwOut.Write(CByte(If(decValue < 0, 0, 1)))
                m_bwOut.Write(abMagnitude)
        End Select
    End Sub

#End Region

    ''' <summary>Reads the little-endian fields of a request message.</summary>
    Private Class PacketReader
        Public ReadOnly abData As Byte()
        Public intPos As Integer

        Public Sub New(abMessage As Byte())
            abData = abMessage
        End Sub

        ''' <summary>TDS 7.2 and later put ALL_HEADERS (transaction descriptor) first.</summary>
        Public Sub SkipAllHeaders()
            intPos += BitConverter.ToInt32(abData, intPos)
        End Sub

        Public Function ReadByte() As Byte
            intPos += 1
            Return abData(intPos - 1)
        End Function

        Public Function ReadUShort() As Integer
            intPos += 2
            Return BitConverter.ToUInt16(abData, intPos - 2)
        End Function

        Public Function ReadInt() As Integer
            intPos += 4
            Return BitConverter.ToInt32(abData, intPos - 4)
        End Function

        Public Function ReadBytes(intCount As Integer) As Byte()
            Dim abResult As Byte() = abData.Skip(intPos).Take(intCount).ToArray()
            intPos += intCount
            Return abResult
        End Function

        Public Function ReadUnicode(intChars As Integer) As String
            Return Encoding.Unicode.GetString(ReadBytes(intChars * 2))
        End Function

        ''' <summary>Reads an RPC parameter's TYPE_INFO and value; DBNull for NULL.</summary>
        Public Function ReadTypedValue() As Object
            Dim bytType As Byte = ReadByte()

            Select Case bytType
                Case &H26, &H68, &H6D, &H6F, &H24
                    ' INTN, BITN, FLTN, DATETIMN, GUID: maximum length, then length and bytes.
                    ReadByte()
                    Dim intLength As Integer = ReadByte()
                    If intLength = 0 Then Return DBNull.Value
                    Dim abValue As Byte() = ReadBytes(intLength)
                    Select Case bytType
                        Case &H26
                            Select Case intLength
                                Case 1 : Return CLng(abValue(0))
                                Case 2 : Return CLng(BitConverter.ToInt16(abValue, 0))
                                Case 4 : Return CLng(BitConverter.ToInt32(abValue, 0))
                                Case Else : Return BitConverter.ToInt64(abValue, 0)
                            End Select
                        Case &H68 : Return abValue(0) <> 0
                        Case &H6D : Return If(intLength = 4, CDbl(BitConverter.ToSingle(abValue, 0)), BitConverter.ToDouble(abValue, 0))
                        Case &H6F
                            If intLength = 4 Then Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(abValue, 0)).AddMinutes(BitConverter.ToUInt16(abValue, 2))
                            Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(abValue, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(abValue, 4) / 0.3))
                        Case Else : Return New Guid(abValue).ToString()
                    End Select
                Case &H6A, &H6C
                    ' DECIMALN, NUMERICN: length, precision, scale; value is sign then magnitude.
                    ReadByte()
                    ReadByte()
                    Dim intScale As Integer = ReadByte()
                    Dim intLength As Integer = ReadByte()
                    If intLength = 0 Then Return DBNull.Value
                    Dim blnPositive As Boolean = ReadByte() = 1
                    Dim decValue As Decimal = CType(New BigInteger(ReadBytes(intLength - 1).Concat({CByte(0)}).ToArray()), Decimal)
                    For intDigit As Integer = 1 To intScale
                        decValue /= 10D
                    Next
                    Return If(blnPositive, decValue, -decValue)
                Case &H28, &H29, &H2A, &H2B
                    ' DATEN, TIMEN, DATETIME2N, DATETIMEOFFSETN: time in 10^-scale s, then days since 0001-01-01.
                    Dim intScale As Integer = If(bytType = &H28, 0, ReadByte())
                    Dim intLength As Integer = ReadByte()
                    If intLength = 0 Then Return DBNull.Value
                    Dim abValue As Byte() = ReadBytes(intLength)
                    Dim intTimeLength As Integer = If(bytType = &H28, 0, If(intScale <= 2, 3, If(intScale <= 4, 4, 5)))
                    Dim lngTicks As Long = 0
                    For intByte As Integer = intTimeLength - 1 To 0 Step -1
                        lngTicks = lngTicks * 256 + abValue(intByte)
                    Next
                    lngTicks *= CLng(Math.Pow(10, 7 - intScale))
                    If bytType = &H29 Then Return New TimeSpan(lngTicks).ToString()
                    Dim intDays As Integer = abValue(intTimeLength) Or CInt(abValue(intTimeLength + 1)) << 8 Or CInt(abValue(intTimeLength + 2)) << 16
                    Dim dValue As New DateTime(intDays * TimeSpan.TicksPerDay + lngTicks)
                    Return If(bytType = &H2B, dValue.AddMinutes(BitConverter.ToInt16(abValue, intTimeLength + 3)), dValue)
                Case &HE7, &HA7, &HEF, &HAF, &HA5, &HAD, &H63, &H23, &H22
                    ' N/VARCHAR, N/CHAR, VAR/BINARY (2-byte lengths, or PLP for max), NTEXT, TEXT, IMAGE.
                    Dim blnText As Boolean = bytType <> &HA5 AndAlso bytType <> &HAD AndAlso bytType <> &H22
                    Dim blnLong As Boolean = bytType = &H63 OrElse bytType = &H23 OrElse bytType = &H22
                    Dim intMaxLength As Integer = If(blnLong, ReadInt(), ReadUShort())
                    If blnText Then ReadBytes(5)
                    Dim abValue As Byte()
                    If blnLong Then
                        Dim intLength As Integer = ReadInt()
                        If intLength = -1 Then Return DBNull.Value
                        abValue = ReadBytes(intLength)
                    ElseIf intMaxLength = &HFFFF Then
                        Dim lngTotal As Long = BitConverter.ToInt64(ReadBytes(8), 0)
                        If lngTotal = -1 Then Return DBNull.Value
                        Dim msValue As New MemoryStream
                        Dim intChunk As Integer = ReadInt()
                        Do While intChunk > 0
                            msValue.Write(abData, intPos, intChunk)
                            intPos += intChunk
                            intChunk = ReadInt()
                        Loop
                        abValue = msValue.ToArray()
                    Else
                        Dim intLength As Integer = ReadUShort()
                        If intLength = &HFFFF Then Return DBNull.Value
                        abValue = ReadBytes(intLength)
                    End If
                    If Not blnText Then Return abValue
                    Return If(bytType = &HE7 OrElse bytType = &HEF OrElse bytType = &H63, Encoding.Unicode.GetString(abValue), Encoding.Latin1.GetString(abValue))
                Case Else
                    Throw New NotSupportedException($"TDS parameter type 0x{bytType:X2} is not supported by the stand-in.")
            End Select
        End Function
    End Class
End Class
