' Imports completed HQ orders into this site's stock. For each order, it adds the order's summed
' quantities and weights to the local Product levels and then marks the order as done, so a later
' run does not import it again. ProcessHQDeliveriestoRemoteSite drives the flow. It gets pending
' order IDs from GetRemoteSiteCompletedOrderIDs and fetches each order's per-product totals with
' GetRemoteSiteDeliverySMSByOrderID. It can record replenishment receipts through RecordDelivery,
' then writes stock inside a transaction that retries on deadlock before calling
' RecordRemoteSiteOrderComplete. The ID lookup helpers load inactive rows before active ones, so
' an active row wins on a shared key. SendErrorLogEmail separately mails or deletes the service's
' error log file.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Threading
Imports Valtatia.Logging
Imports PlantControlSystem.Service.DataContracts

Partial Public Module modMainProcedures

    ''' <summary>
    ''' Runs one import pass. dtDate sets the HQ checkout window and is also stored as each order's
    ''' completion date. One PCS connection is shared by the ID query, every per-order transaction
    ''' and the completion inserts. A CascadedException is rethrown as it is. Any other exception is
    ''' wrapped in one, so callers see a single exception type.
    ''' </summary>
    Public Sub ProcessHQDeliveriestoRemoteSite(ByVal dtDate As Date)
        Dim sDeliveries As New List(Of Long)
        Dim lngOrderID As Long
        Dim strSQL As String
        Dim sProducts As New Dictionary(Of String, UpdatedProduct)
        Try
            Using connection As New SqlConnection(Settings.SQLConnectionPCS)
                connection.Open()

                Log.LogInfo("Querying HQ for completed orders...")
                ' The returned IDs already exclude orders recorded locally in
                ' CompletedRemoteHQOrders, so running again on the same day skips orders imported
                ' earlier.
                sDeliveries = GetRemoteSiteCompletedOrderIDs(connection, dtDate, Config.RemoteOrdersRemoteSMSCompanyID, Config.RemoteOrdersIgnorePackagedFlag)

                Log.LogInfo("Found " & sDeliveries.Count & " deliveries to process: " & String.Join(", ", sDeliveries))

                For Each lngOrderID In sDeliveries
                    Log.LogInfo("Processing OrderID " & lngOrderID.ToString())

                    ' Rows come back as one row per product code, with summed TotalQTY and
                    ' TotalWeight. If the result is Nothing or empty, the stock update is skipped,
                    ' but the order is still marked complete further down.
                    Using dsDelivery As DataSet = GetRemoteSiteDeliverySMSByOrderID(lngOrderID)

                        If Not dsDelivery Is Nothing AndAlso dsDelivery.Tables.Count > 0 AndAlso dsDelivery.Tables(0).Rows.Count > 0 Then
                            Log.LogInfo("Got " & dsDelivery.Tables(0).Rows.Count & " order lines from remote server.")
                            Log.LogDebugTable("Order data to import:", dsDelivery.Tables(0))

                            ' Replenishment recording runs before and outside the stock
                            ' transaction on its own connection. Its writes stay even if the stock
                            ' update later fails or rolls back.
                            If Config.EnableReplenishmentRecording Then
                                Log.LogInfo("Recording replenishment delivery information...")
                                RecordDelivery(dsDelivery.Tables(0))
                            End If

                            ' Counts deadlock retries for this order only. It is reset for each
                            ' order.
                            Dim transactionTries As Integer = 0

                            Do
                                Try

                                    Using transaction As SqlTransaction = connection.BeginTransaction()
                                        Log.LogInfo("Loading local product data for update...")
                                        ' UPDLOCK,ROWLOCK hold update locks on every Product row
                                        ' read until commit. Other writers therefore cannot change
                                        ' a level between this read and the UPDATE below, which
                                        ' writes values computed from this read.
                                        strSQL = "SELECT [fldProductCode], [fldProductActive], [fldProductLevel], [fldProductLevelWeight] FROM [Product] WITH (UPDLOCK,ROWLOCK)"
                                        Using sc As New SqlCommand(strSQL, connection, transaction)
                                            Using dr As SqlDataReader = sc.ExecuteReader()
                                                ' Cleared on every attempt. After a deadlock, the
                                                ' retry rebuilds the levels from a fresh locked
                                                ' read, so the order is never added twice onto
                                                ' values that were already raised in memory.
                                                sProducts.Clear()
                                                Try
                                                    While dr.Read()
                                                        ' If a product code appears more than once, the
                                                        ' first row read is kept and later rows are ignored.
                                                        If sProducts.ContainsKey(CStr(dr(0))) = False Then
                                                            sProducts.Add(CStr(dr(0)), New UpdatedProduct(CStr(dr(0)), CBool(dr(1)), CDec(dr(2)), CDec(dr(3))))
                                                        End If
                                                    End While
                                                Finally
                                                    dr.Close()
                                                End Try
                                            End Using
                                        End Using

                                        Log.LogInfo("Loaded " & sProducts.Count & " local products. Processing order in-memory...")
                                        Dim qtyTotal As Decimal = 0, weightTotal As Decimal = 0
                                        For Each ln As DataRow In dsDelivery.Tables(0).Rows
                                            ' Order lines whose code is not in the local list are
                                            ' logged and skipped. They do not count toward the
                                            ' logged totals.
                                            If sProducts.ContainsKey(CStr(ln("fldProductCode"))) Then
                                                With sProducts(CStr(ln("fldProductCode")))
                                                    If Not .Active Then
                                                        Log.LogWarning("Product """ & .ProductCode & """ in order is inactive in local product list. Importing anyway.")
                                                    End If
                                                    ' The line's totals are added to the in-memory
                                                    ' product. Only products that end up Dirty are
                                                    ' written back and logged.
                                                    .AddStock(CDec(ln("TotalQTY")), CDec(ln("TotalWeight")))
                                                    ' These running totals only feed the log message
                                                    ' below.
                                                    qtyTotal += ln("TotalQTY")
                                                    weightTotal += ln("TotalWeight")
                                                End With
                                            Else
                                                Log.LogWarning("Product """ & ln("fldProductCode") & """ in order was not found on local product list. Product skipped.")
                                            End If
                                        Next

                                        Log.LogInfo("Added " & qtyTotal & " stock counts and " & weightTotal & " stock weight to in-memory products. Staging changes to database...")

                                        Dim rowCount As Integer = 0
                                        ' Writes absolute levels rather than increments. The new
                                        ' values were computed in memory from the locked read, so
                                        ' they stay consistent only because those locks are held
                                        ' until commit.
                                        strSQL = "UPDATE [Product] SET [fldProductLevel] = @fldProductLevel, [fldProductLevelWeight] = @fldProductLevelWeight WHERE [fldProductCode] = @fldProductCode;"
                                        Using saveCommand As New SqlCommand(strSQL, connection, transaction)
                                            saveCommand.Parameters.Add("@fldProductCode", SqlDbType.VarChar)
                                            saveCommand.Parameters.Add("@fldProductLevel", SqlDbType.Decimal)
                                            saveCommand.Parameters.Add("@fldProductLevelWeight", SqlDbType.Decimal)
                                            ' rowCount counts UPDATE statements executed, not rows
                                            ' the server reports as affected.
                                            For Each kvp As KeyValuePair(Of String, UpdatedProduct) In sProducts
                                                If kvp.Value.Dirty Then
                                                    saveCommand.Parameters("@fldProductCode").Value = kvp.Value.ProductCode
                                                    saveCommand.Parameters("@fldProductLevel").Value = kvp.Value.NewLevelCount
                                                    saveCommand.Parameters("@fldProductLevelWeight").Value = kvp.Value.NewLevelWeight

                                                    saveCommand.ExecuteNonQuery()
                                                    rowCount += 1
                                                End If
                                            Next
                                        End Using

                                        Log.LogInfo("Staged " & rowCount & " local products with new stock. Committing changes...")
                                        ' Commit makes all product updates for the order permanent
                                        ' together. If an exception occurs before this point,
                                        ' disposing the uncommitted transaction rolls it back, so
                                        ' no partial stock change remains.
                                        transaction.Commit()

                                    End Using

                                    ' Leaves the retry loop only after a successful commit.
                                    Exit Do
                                Catch ex As SqlException
                                    ' 1205 is SQL Server's deadlock-victim error. The count starts
                                    ' at 0 and a retry is allowed while it is below 5. That gives
                                    ' five retries, each after 100 ms, and six attempts in all.
                                    ' The sixth deadlock is rethrown.
                                    If ex.Number = 1205 Then
                                        'deadlock
                                        If (transactionTries < 5) Then
                                            Log.LogWarning("Deadlock detected! Waiting 100ms before trying again (try " & (transactionTries + 1).ToString() & " of 5).")
                                            Thread.Sleep(100)
                                            transactionTries += 1
                                        Else
                                            Log.LogWarning("Deadlock detected! Try limit exceeded. Aborting with error...")
                                            Throw
                                        End If
                                    Else
                                        ' Any other SQL error leaves the loop at once and is
                                        ' wrapped at the outer catch. The order is then not marked
                                        ' complete and is picked up on the next run.
                                        Throw
                                    End If
                                End Try
                            Loop

                            ' Builds a debug-only table showing before, added and after values for
                            ' each changed product. It uses the sProducts state left by the
                            ' attempt that committed.
                            Using dtLog As New DataTable()
                                dtLog.Columns.Add("ProductCode", GetType(String))
                                dtLog.Columns.Add("OrigCount", GetType(Decimal))
                                dtLog.Columns.Add("OrigWeight", GetType(Decimal))
                                dtLog.Columns.Add("AddCount", GetType(Decimal))
                                dtLog.Columns.Add("AddWeight", GetType(Decimal))
                                dtLog.Columns.Add("NewCount", GetType(Decimal))
                                dtLog.Columns.Add("NewWeight", GetType(Decimal))

                                For Each kvp As KeyValuePair(Of String, UpdatedProduct) In sProducts
                                    If kvp.Value.Dirty Then
                                        kvp.Value.AddLogRow(dtLog)
                                    End If
                                Next

                                Log.LogDebugTable("Import changes:", dtLog)
                            End Using
                        Else
                            Log.LogInfo("No delivery data to import")
                        End If
                    End Using

                    ' Also runs for orders that returned no delivery data, so an empty HQ result
                    ' is not fetched again on later runs.
                    RecordRemoteSiteOrderComplete(connection, dtDate, lngOrderID)
                Next lngOrderID
                connection.Close()
            End Using
        Catch ex As CascadedException
            Throw
        Catch ex As Exception
            Throw New CascadedException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the HQ query as literal SQL and runs it through the HQ web service. It then removes
    ''' any ID found in the local CompletedRemoteHQOrders table since a slightly earlier cutoff.
    ''' </summary>
    Public Function GetRemoteSiteCompletedOrderIDs(ByVal scConnection As SqlClient.SqlConnection, ByVal dtNow As DateTime, ByVal lngCompanyID As Long, ByVal blnIgnorePackaged As Boolean) As List(Of Long)
        Dim sSQL As String
        Dim sCompleted As New List(Of Long)

        sSQL = "SELECT [OrderID] "
        sSQL &= "FROM [Orders] "
        ' The cutoff is cut to midnight and sent to the HQ as a literal string in yyyyMMdd
        ' HH:mm:ss form, which the server reads the same whatever its date format and this
        ' machine's culture.
        sSQL &= "WHERE [OrderCheckoutDate] >=  '" & dtNow.AddDays(-7 - Config.RemoteOrdersCheckoutAddDays).Date.ToString("yyyyMMdd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "' "
        ' When packaged orders are not ignored, only orders flagged packaged qualify. Otherwise
        ' any order checked out inside the window qualifies.
        If blnIgnorePackaged = False Then
            sSQL &= "AND [OrderPackaged] = 1 "
        End If
        ' The company ID is a Long, so its ToString output contains only digits and an optional
        ' minus sign.
        sSQL &= "AND [CompanyID] = " & lngCompanyID.ToString()

        'get a list of orders just from HQ
        Using paWS As New PCSWS.PCSWebServices() With {.Url = Config.DefaultHQWebService}
            ' Reads only the first table of the result. An HQ result with no rows gives an empty
            ' list.
            Using dsOrders As DataSet = paWS.GetDataSetSMS(sSQL)
                For Each dr As DataRow In dsOrders.Tables(0).Rows
                    sCompleted.Add(CLng(dr(0)))
                Next
            End Using
        End Using

        'remove any orders which have already been completed in the local SMS since the cutoff date
        sSQL = "SELECT [OrderID] FROM [CompletedRemoteHQOrders] WHERE [CompletedDate] >= @CutoffDate"
        Using command As New SqlCommand(sSQL, scConnection)
            ' The local cutoff is one day earlier than the HQ window. For example, with
            ' RemoteOrdersCheckoutAddDays = 2 and dtNow on day D, HQ orders from midnight of D-9
            ' are fetched and local completions from D-10 are checked. The exclusion window
            ' therefore covers the whole fetch window.
            command.Parameters.Add("@CutoffDate", SqlDbType.DateTime2).Value = dtNow.Date.AddDays(-8 - Config.RemoteOrdersCheckoutAddDays)

            Using dr As SqlDataReader = command.ExecuteReader()
                Try
                    While dr.Read()
                        ' IDs completed locally but absent from the HQ list are ignored. Remove
                        ' drops the first matching entry.
                        If sCompleted.Contains(CLng(dr(0))) Then
                            sCompleted.Remove(CLng(dr(0)))
                        End If
                    End While
                Finally
                    dr.Close()
                End Try
            End Using
        End Using

        Return sCompleted
    End Function

    ''' <summary>
    ''' Groups the order's detail lines by PLU code and aliases that code to fldProductCode, so the
    ''' rows key directly into the local Product table and RecordDelivery. The returned DataSet
    ''' belongs to the caller. The web service client is still disposed, because Return inside Using
    ''' runs disposal.
    ''' </summary>
    Public Function GetRemoteSiteDeliverySMSByOrderID(ByVal lngOrderID As Long) As DataSet
        Dim sSQL As String

        sSQL = "SELECT o.[OrderID], p.[ProductPLUCode] AS fldProductCode, SUM(od.[OrderItemQuantity]) AS 'TotalQTY', SUM(od.[OrderItemWeight]) AS 'TotalWeight' " &
               "FROM [Orders] o " &
               "INNER JOIN [OrdersDetails] od ON od.[OrderID] = o.[OrderID] " &
               "INNER JOIN [Product] p ON p.[ProductID] = od.[ProductID] " &
               "WHERE o.[OrderID] = " & lngOrderID.ToString() & " " &
               "GROUP BY o.[OrderID], p.[ProductPLUCode]"

        Using paWS As New PCSWS.PCSWebServices() With {.Url = Config.DefaultHQWebService}
            Return paWS.GetDataSetSMS(sSQL)
        End Using
    End Function

    ''' <summary>
    ''' Inserts the row that GetRemoteSiteCompletedOrderIDs later reads to exclude this order. Only
    ''' the date part is stored, and the insert runs on the shared connection outside any
    ''' transaction.
    ''' </summary>
    Public Sub RecordRemoteSiteOrderComplete(ByVal scConnection As SqlClient.SqlConnection, ByVal dtNow As DateTime, ByVal lngOrderID As Long)
        Using scCommand As New SqlClient.SqlCommand("INSERT INTO [CompletedRemoteHQOrders] ([OrderID], [CompletedDate]) VALUES (@OrderID, @CompletedDate)", scConnection)
            scCommand.Parameters.Add("@OrderID", SqlDbType.BigInt).Value = lngOrderID
            scCommand.Parameters.Add("@CompletedDate", SqlDbType.DateTime2).Value = dtNow.Date

            scCommand.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Adds to the levels inside the UPDATE itself rather than reading and then writing, so two
    ''' calls for the same product both take effect. The Single arguments are sent as Decimal
    ''' parameters. Weight comes before count in the argument list.
    ''' </summary>
    Public Sub UpdateProductLevelCount(ByVal strProductCode As String, ByVal sngWeight As Single, ByVal sngCount As Single)
        Database.ExecuteNonQueryPCS("UPDATE PRODUCT SET fldProductLevelWeight = fldProductLevelWeight + @fldProductLevelWeight, fldProductLevel = fldProductLevel + @fldProductLevel WHERE fldProductCode = @fldProductCode",
                        Database.Param("@fldProductLevelWeight", SqlDbType.Decimal, sngWeight),
                        Database.Param("@fldProductLevel", SqlDbType.Decimal, sngCount),
                        Database.Param("@fldProductCode", SqlDbType.VarChar, strProductCode))
    End Sub

    ''' <summary>
    ''' Opens a separate SMS connection, creates a replenishment header for the order, and then
    ''' records the ordered QTY for each line whose EAN maps to an SMS ProductID. The received
    ''' amount is passed as 0, and lines with an unknown EAN are skipped. The dtOrder table must
    ''' contain EAN and QTY columns.
    ''' </summary>
    Private Sub RecordReplenishment(ByVal scConnectionPCS As SqlConnection, ByVal dtOrder As DataTable,
                                   ByVal intCompanyID As Integer, ByVal intOrderID As Integer,
                                   ByVal strPO As String, ByVal dtOrderDate As DateTime)
        Dim idReplenishment As Guid
        Dim eanToProductID As Dictionary(Of String, Integer)

        Using scConnectionSMS As New SqlClient.SqlConnection(Config.SQLConnectionSMS)
            scConnectionSMS.Open()

            eanToProductID = GetEANToProductIDDictionary(scConnectionPCS, scConnectionSMS)

            idReplenishment = ReplenishmentData.CreateReplenishment(scConnectionSMS, intOrderID, strPO, intCompanyID, dtOrderDate)

            For Each rOrderLine As DataRow In dtOrder.Rows
                If eanToProductID.ContainsKey(rOrderLine("EAN")) Then
                    ReplenishmentData.RecordReplenishmentOrdered(scConnectionSMS, idReplenishment, eanToProductID(rOrderLine("EAN")), rOrderLine("QTY"), 0)
                End If
            Next

            scConnectionSMS.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Collects the distinct order IDs in the delivery table. For each order that already has a
    ''' replenishment, it marks the replenishment received at the current time and records each
    ''' line's received quantity and weight against the SMS ProductID. Orders without a
    ''' replenishment are skipped without logging.
    ''' </summary>
    Private Sub RecordDelivery(ByVal dtDelivery As DataTable)
        Dim sOrders As New List(Of Integer)
        Dim productCodeToProductID As Dictionary(Of String, Integer)
        Dim idReplenishment As Guid

        If dtDelivery.Rows.Count > 0 Then

            For Each rOrder As DataRow In dtDelivery.Rows
                ' Keeps each order ID once. The caller's query is filtered to one OrderID, so in
                ' practice this list has a single entry.
                If sOrders.Contains(CInt(rOrder("OrderID"))) = False Then
                    sOrders.Add(rOrder("OrderID"))
                End If
            Next

            Using scConnectionSMS As New SqlClient.SqlConnection(Config.SQLConnectionSMS)
                scConnectionSMS.Open()

                productCodeToProductID = GetProductCodeToProductIDDictionary(scConnectionSMS)

                For Each intOrderID As Integer In sOrders
                    idReplenishment = ReplenishmentData.GetReplenishmentIDByOrderID(scConnectionSMS, intOrderID)

                    ' An empty Guid is treated as meaning no replenishment exists for the order,
                    ' so nothing is recorded.
                    If idReplenishment <> Guid.Empty Then

                        'mark delivery as complete
                        ReplenishmentData.UpdateReplenishmentReceived(scConnectionSMS, idReplenishment, Date.Now)

                        'add the ACTUAL order lines
                        For Each rOrderLine As DataRow In dtDelivery.Rows
                            ' Skips lines that belong to other orders and lines with a null
                            ' product code. Codes with no SMS product are skipped by the next
                            ' check.
                            If CInt(rOrderLine("OrderID")) = intOrderID AndAlso Not rOrderLine.IsNull("fldProductCode") Then
                                If productCodeToProductID.ContainsKey(CStr(rOrderLine("fldProductCode"))) Then

                                    ' CInt rounds the summed quantity to the nearest integer,
                                    ' sending a value exactly halfway to the even neighbour, so
                                    ' 2.5 becomes 2. The weight keeps its decimals.
                                    ReplenishmentData.RecordReplenishmentReceived(scConnectionSMS, idReplenishment,
                                                 productCodeToProductID(CStr(rOrderLine("fldProductCode"))),
                                                 CInt(rOrderLine("TotalQTY")), CDec(rOrderLine("TotalWeight")))

                                End If
                            End If
                        Next
                    End If
                Next

                scConnectionSMS.Close()
            End Using

        End If
    End Sub

    ''' <summary>
    ''' Inactive rows are loaded before active ones, so where an EAN or PLU code repeats, the active
    ''' row overwrites the inactive one. productCodeToProductID ends up holding both
    ''' inactive and active SMS products. The EAN is then joined to the SMS ProductID through the
    ''' product code.
    ''' </summary>
    Private Function GetEANToProductIDDictionary(ByVal scConnectionPCS As SqlConnection,
                                          ByVal scConnectionSMS As SqlConnection) As Dictionary(Of String, Integer)
        ' Maps EAN to PCS product code, and then PLU code to SMS ProductID. The joined result has
        ' one entry per EAN whose code resolves to an SMS product.
        Dim eanToProductCode As New Dictionary(Of String, String)
        Dim productCodeToProductID As New Dictionary(Of String, Integer)
        Dim eanToProductID As New Dictionary(Of String, Integer)

        Dim sCMD As String = "SELECT [fldProductEANBarcode], [fldProductCode] FROM [PRODUCT] WHERE [fldProductActive] = 0;"
        Using scCommand As New SqlCommand(sCMD, scConnectionPCS)
            Using drReader As SqlDataReader = scCommand.ExecuteReader()
                While drReader.Read()
                    ' A repeated EAN takes the product code of the last row read. Because the
                    ' active query runs second, an active product wins over an inactive one.
                    If eanToProductCode.ContainsKey(CStr(drReader(0))) Then
                        eanToProductCode(CStr(drReader(0))) = CStr(drReader(1))
                    Else
                        eanToProductCode.Add(CStr(drReader(0)), CStr(drReader(1)))
                    End If
                End While
                drReader.Close()
            End Using
        End Using

        sCMD = "SELECT [fldProductEANBarcode], [fldProductCode] FROM [PRODUCT] WHERE [fldProductActive] = 1;"
        Using scCommand As New SqlCommand(sCMD, scConnectionPCS)
            Using drReader As SqlDataReader = scCommand.ExecuteReader()
                While drReader.Read()
                    If eanToProductCode.ContainsKey(CStr(drReader(0))) Then
                        eanToProductCode(CStr(drReader(0))) = CStr(drReader(1))
                    Else
                        eanToProductCode.Add(CStr(drReader(0)), CStr(drReader(1)))
                    End If
                End While
                drReader.Close()
            End Using
        End Using

        ' The same two-pass load is used for SMS products. For example, a PLU with inactive ID 10
        ' and active ID 20 resolves to 20.
        sCMD = "SELECT [ProductPLUCode], [ProductID] FROM [PRODUCT] WHERE [ProductInactive] = 1;"
        Using scCommand As New SqlCommand(sCMD, scConnectionSMS)
            Using drReader As SqlDataReader = scCommand.ExecuteReader()
                While drReader.Read()
                    If productCodeToProductID.ContainsKey(CStr(drReader(0))) Then
                        productCodeToProductID(CStr(drReader(0))) = CInt(drReader(1))
                    Else
                        productCodeToProductID.Add(CStr(drReader(0)), CInt(drReader(1)))
                    End If
                End While
                drReader.Close()
            End Using
        End Using

        sCMD = "SELECT [ProductPLUCode], [ProductID] FROM [PRODUCT] WHERE [ProductInactive] = 0;"
        Using scCommand As New SqlCommand(sCMD, scConnectionSMS)
            Using drReader As SqlDataReader = scCommand.ExecuteReader()
                While drReader.Read()
                    If productCodeToProductID.ContainsKey(CStr(drReader(0))) Then
                        productCodeToProductID(CStr(drReader(0))) = CInt(drReader(1))
                    Else
                        productCodeToProductID.Add(CStr(drReader(0)), CInt(drReader(1)))
                    End If
                End While
                drReader.Close()
            End Using
        End Using

        ' EANs whose product code has no SMS product are left out rather than mapped to a default.
        For Each kvpEAN As KeyValuePair(Of String, String) In eanToProductCode
            If productCodeToProductID.ContainsKey(kvpEAN.Value) Then
                eanToProductID.Add(kvpEAN.Key, productCodeToProductID(kvpEAN.Value))
            End If
        Next

        Return eanToProductID
    End Function

    ''' <summary>
    ''' Loads inactive SMS products first and active ones second, so a PLU code shared by both
    ''' resolves to the active ProductID. Inactive-only codes are still present in the result.
    ''' </summary>
    Private Function GetProductCodeToProductIDDictionary(ByVal scConnectionSMS As SqlConnection) As Dictionary(Of String, Integer)
        Dim sCMD As String
        Dim productCodeToProductID As New Dictionary(Of String, Integer)

        sCMD = "SELECT [ProductPLUCode], [ProductID] FROM [PRODUCT] WHERE [ProductInactive] = 1;"
        Using scCommand As New SqlCommand(sCMD, scConnectionSMS)
            Using drReader As SqlDataReader = scCommand.ExecuteReader()
                While drReader.Read()
                    If productCodeToProductID.ContainsKey(CStr(drReader(0))) Then
                        productCodeToProductID(CStr(drReader(0))) = CInt(drReader(1))
                    Else
                        productCodeToProductID.Add(CStr(drReader(0)), CInt(drReader(1)))
                    End If
                End While
                drReader.Close()
            End Using
        End Using

        sCMD = "SELECT [ProductPLUCode], [ProductID] FROM [PRODUCT] WHERE [ProductInactive] = 0;"
        Using scCommand As New SqlCommand(sCMD, scConnectionSMS)
            Using drReader As SqlDataReader = scCommand.ExecuteReader()
                While drReader.Read()
                    If productCodeToProductID.ContainsKey(CStr(drReader(0))) Then
                        productCodeToProductID(CStr(drReader(0))) = CInt(drReader(1))
                    Else
                        productCodeToProductID.Add(CStr(drReader(0)), CInt(drReader(1)))
                    End If
                End While
                drReader.Close()
            End Using
        End Using

        Return productCodeToProductID
    End Function

    ''' <summary>
    ''' Looks for the error log file next to the executing assembly. When sending is disabled, the
    ''' file is deleted without being sent.
    ''' </summary>
    Public Sub SendErrorLogEmail()
        Dim mlMail As Mail
        Dim strErrorLogPath As String

        Try
            strErrorLogPath = Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location) & "\PlantControlSystemServiceErrorLog.txt"

            If File.Exists(strErrorLogPath) Then
                Log.LogInfo("Sending error log: " & strErrorLogPath)

                If Not Config.ErrorLogSending Then
                    ' Kill is the Visual Basic file-delete function.
                    Kill(strErrorLogPath)
                Else
                    'Send Mail
                    mlMail = New Mail() With {.To = Config.SMTPEmailTo,
                                              .Subject = Config.SMTPEmailSubject,
                                              .Body = "Plant Control System Service Error Log Notification - See attached text file for further information"}
                    mlMail.Attachments.Add(strErrorLogPath)

                    ' The file is deleted only when Send reports success, so a failed send leaves
                    ' the log in place to be sent on a later call.
                    If mlMail.Send() Then
                        Kill(strErrorLogPath)
                    End If
                End If
            Else
                Log.LogInfo("No error log to send")
            End If
        Catch ex As CascadedException
            ' Logs the error before rethrowing. Non-cascaded exceptions are wrapped below, so
            ' callers always receive a CascadedException.
            Log.LogError("Error sending error log", ex)
            Throw
        Catch ex As Exception
            Log.LogError("Error sending error log", ex)
            Throw New CascadedException(ex)
        End Try
    End Sub

End Module
