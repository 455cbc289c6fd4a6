' Builds replenishment orders at a remote site and sends them to an HQ web service, working either
' from recent sales or from stock levels. The sales variant sums, for each species, what sold in
' the two hours before a given time and sends each species' totals as its own order. The levels
' variant reads min/max levels and current stock from the PCS database and keeps products whose
' configured order days include the weekday of the given date. It rounds their quantities up to
' whole packs when a pack size is set, then posts them either as one order or as one order per
' species. After an accepted levels order it can record the replenishment on the same open
' connection, and both methods rethrow CascadedException unchanged while wrapping any other
' exception in one.
#Region " Imports "

Imports System.Data
Imports System.Data.SqlClient
Imports System.ServiceProcess
Imports Valtatia.Logging

#End Region

Partial Public Module modMainProcedures

#Region "Remote Site To HQ Stuff"

    ''' <summary>
    ''' Sends one order per species that had qualifying sales in the window ending at dtDate. A
    ''' species with no such sales sends nothing.
    ''' </summary>
    Public Sub SendRemoteSiteOrderToHQBasedOnSales(ByVal dtDate As DateTime)
        Try
            ' One web service proxy is reused for every species' call and disposed when the loop
            ' ends.
            Using objPCSWebServices As New PCSWS.PCSWebServices()
                Log.LogDebug("Gathering species data")
                ' Each species is queried and sent on its own, so an exception thrown for one
                ' species escapes the loop and the remaining species are not sent in this run.
                Using tblSpecie As DataTable = Database.ExecuteDataTablePCS("SELECT * FROM SPECIE")
                    For Each rowSpecie As DataRow In tblSpecie.Rows
                        Log.LogDebug("Processing species: " & rowSpecie("fldSpecieDescription"))

                        Dim dtDateStart, dtDateEnd As DateTime
                        ' The window is the two hours up to dtDate, start included and end left
                        ' out, so a sale stamped exactly on a boundary is counted in one window
                        ' when runs are two hours apart.
                        dtDateStart = DateAdd(DateInterval.Hour, -2, dtDate)
                        dtDateEnd = dtDate

                        ' Grouping by the code alone gives one order line per EAN, whatever
                        ' descriptions it was sold under.
                        Using ds As DataSet = Database.ExecuteDataSetPCS("SELECT dbo.SALESPRODUCTS.fldSaleProductCode AS EAN, SUM(dbo.SALESPRODUCTS.fldSaleProductQuantity) AS QTY FROM dbo.SALES INNER JOIN dbo.SALESPRODUCTS ON dbo.SALES.fldSaleID = dbo.SALESPRODUCTS.fldSaleID INNER JOIN dbo.PRODUCT ON dbo.SalesProducts.fldSaleProductCode = dbo.PRODUCT.fldProductEANBarcode WHERE (dbo.SALES.fldSaleDateTime >= @DateStart AND dbo.SALES.fldSaleDateTime < @DateEnd) AND (dbo.PRODUCT.fldSpecieCode = @fldSpecieCode) AND ISNULL(dbo.PRODUCT.[fldProductHideReplenishment], 0) = 0 GROUP BY dbo.SalesProducts.fldSaleProductCode",
                                                            Database.Param("@DateStart", SqlDbType.DateTime, dtDateStart),
                                                            Database.Param("@DateEnd", SqlDbType.DateTime, dtDateEnd),
                                                            Database.Param("@fldSpecieCode", SqlDbType.Int, rowSpecie("fldSpecieCode")))
                            ' An empty result sends no order at all, rather than an empty one.
                            If ds.Tables(0).Rows.Count > 0 Then
                                Log.LogDebug("Sending " & ds.Tables(0).Rows.Count & " order lines to HQ")
                                ' The URL is set before each call, but it is the same configured
                                ' HQ address every time.
                                objPCSWebServices.Url = Config.DefaultHQWebService
                                ' The whole DataSet is sent as returned, with its two columns EAN
                                ' and QTY. The order goes under the configured remote company ID.
                                objPCSWebServices.InsertNewOrder(ds, Config.RemoteOrdersRemoteSMSCompanyID)
                            End If
                        End Using
                    Next
                End Using
            End Using
        Catch ex As CascadedException
            ' A bare Throw keeps the original stack trace, and an exception that is already a
            ' CascadedException is not wrapped a second time.
            Throw
        Catch ex As Exception
            ' Every other exception type is wrapped, so callers of this method only see
            ' CascadedException.
            Throw New CascadedException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Orders stock up to the configured maximum levels for products whose order days include the
    ''' weekday of dtDate. dtDate is used for nothing else; the requested delivery date is taken
    ''' from the clock.
    ''' </summary>
    Public Sub SendRemoteSiteOrderToHQBasedOnLevels(ByVal dtDate As DateTime)
        Try

            ' A single proxy serves every order this call sends, whether one combined order or one
            ' per species.
            Using objPCSWebServices As New PCSWS.PCSWebServices()
                Dim sql As String
                Dim newOrderInfo As PCSWS.OrderInsertDetails

                ' One connection is shared by the shelf-size update, the product queries and
                ' RecordReplenishment, and it stays open for the whole method.
                Using conPCS As New SqlConnection(Settings.SQLConnectionPCS)
                    conPCS.Open()

                    'fix any old products, just incase
                    Log.LogDebug("Fixing Product.fldProductShelfSize defaults")
                    ' This update is written back to the database on every run, before any product
                    ' is read. Stored shelf sizes therefore come back as 0 rather than Null,
                    ' although the reads below still pass PackSize through ConvertNullToZero.
                    Database.ExecuteNonQuery(conPCS, "UPDATE [PRODUCT] SET [fldProductShelfSize] = 0 WHERE [fldProductShelfSize] IS NULL")

                    ' True sends every product in a single order; False runs the same rules once
                    ' per species, and each species gets its own order and its own success check.
                    Dim useSingleOrderAndDelivery As Boolean = Config.DefaultAutoReplenishmentSingleOrder
                    Log.LogDebug("DefaultAutoReplenishmentSingleOrder is " & Config.DefaultAutoReplenishmentSingleOrder.ToString)
                    If useSingleOrderAndDelivery Then
                        ' Current is clamped to 0 when the stock level is negative, and QTY and
                        ' QTY2 are computed from that clamped value. With Max 20, a level of -4
                        ' gives Current 0 and QTY 20, while a level of 5 gives QTY 15. Only active
                        ' products with a positive max that are not hidden from replenishment are
                        ' read.
                        sql = "SELECT dbo.PRODUCT.fldProductEANBarcode AS EAN, dbo.PRODUCT.fldProductDescription AS Product, " & _
                              " dbo.PRODUCT.fldProductMinLevel AS [Min], dbo.PRODUCT.fldProductMinLevel2 AS [Min2], dbo.PRODUCT.fldProductMaxLevel AS [Max], dbo.PRODUCT.fldProductMaxLevel2 AS [Max2], CASE WHEN dbo.PRODUCT.fldProductLevel < 0 THEN 0 ELSE dbo.PRODUCT.fldProductLevel END AS [Current], dbo.PRODUCT.fldProductMaxLevel - dbo.PRODUCT.fldProductMinLevel AS Produce, dbo.PRODUCT.fldProductMaxLevel - (CASE WHEN dbo.PRODUCT.fldProductLevel < 0 THEN 0 ELSE dbo.PRODUCT.fldProductLevel END) AS QTY, dbo.PRODUCTTYPE.fldProductTypeDescription AS Type, dbo.PRODUCT.fldProductLastPrint AS [Print], dbo.PRODUCT.fldProductLastWarning AS [Warning], " & _
                              " dbo.PRODUCT.fldProductMaxLevel2 - dbo.PRODUCT.fldProductMinLevel2 AS Produce2, dbo.PRODUCT.fldProductMaxLevel2 - (CASE WHEN dbo.PRODUCT.fldProductLevel < 0 THEN 0 ELSE dbo.PRODUCT.fldProductLevel END) AS QTY2, dbo.PRODUCT.fldProductLevelDays AS Days1, dbo.PRODUCT.fldProductLevelDays2 AS Days2, dbo.PRODUCT.fldProductShelfSize AS PackSize" & _
                              " FROM  dbo.PRODUCT INNER JOIN" & _
                              " dbo.PRODUCTTYPE ON dbo.PRODUCT.fldProductTypeID = dbo.PRODUCTTYPE.fldProductTypeID" & _
                              " WHERE (dbo.PRODUCT.fldProductMaxLevel > 0) AND (dbo.PRODUCT.fldProductActive = 1) AND ISNULL(dbo.PRODUCT.[fldProductHideReplenishment], 0) = 0 ORDER BY dbo.PRODUCT.fldSpecieCode, dbo.PRODUCT.fldProductDescription"
                        Using ds As DataSet = Database.ExecuteDataSet(conPCS, sql)
                            If ds.Tables(0).Rows.Count > 0 Then
                                ' The copy has the same column names as the query. The columns are
                                ' created without a type, so a DataColumn built this way holds
                                ' strings, and the later numeric comparison on QTY relies on VB
                                ' converting that string back to a number.
                                Using tblProducts As New DataTable("tblProducts")
                                    ' With Sunday as the first day, Weekday gives Sunday 1 through
                                    ' Saturday 7. The digit is then searched for in the Days
                                    ' strings, so a Days1 value of "246" matches Monday, Wednesday
                                    ' and Friday.
                                    Dim intDayOfWeek As Integer = Weekday(dtDate, FirstDayOfWeek.Sunday)
                                    Dim row As DataRow
                                    Dim xCol As Integer
                                    Dim xRow As Integer
                                    For xCol = 0 To ds.Tables(0).Columns.Count - 1
                                        tblProducts.Columns.Add(New DataColumn(ds.Tables(0).Columns(xCol).ColumnName))
                                    Next
                                    ' Each source row is copied in full, and QTY is then
                                    ' recomputed on the copy.
                                    For xRow = 0 To ds.Tables(0).Rows.Count - 1
                                        row = tblProducts.NewRow
                                        For xCol = 0 To ds.Tables(0).Columns.Count - 1
                                            row(xCol) = ds.Tables(0).Rows(xRow).Item(xCol)
                                        Next
                                        ' Only a day listed in Days1 or Days2 orders anything.
                                        row("QTY") = 0
                                        'add products based on first set of days
                                        If InStr(1, ds.Tables(0).Rows(xRow).Item("Days1"), intDayOfWeek.ToString) > 0 Then
                                            'is current level less than min and produce more than min?
                                            If Config.DefaultAutoReplenishmentUseMin Then
                                                ' With the min rule on, an order is placed only when
                                                ' stock is at or below Min. For example, Min 5 and
                                                ' Current 5 orders QTY (Max minus Current), but
                                                ' Current 6 orders nothing from this set.
                                                If ds.Tables(0).Rows(xRow).Item("Min") >= ds.Tables(0).Rows(xRow).Item("Current") Then
                                                    If ConvertNullToZero(ds.Tables(0).Rows(xRow).Item("PackSize")) > 0 Then
                                                        ' Rounds up to whole packs: QTY 10 with pack 6 gives
                                                        ' Ceiling(1.67) = 2, 2 * 6 = 12, and an exact QTY 12
                                                        ' stays 12.
                                                        row("QTY") = Math.Ceiling(ds.Tables(0).Rows(xRow).Item("QTY") / ds.Tables(0).Rows(xRow).Item("PackSize")) * ds.Tables(0).Rows(xRow).Item("PackSize")
                                                    Else
                                                        ' With no pack size set, the raw QTY from the query
                                                        ' is used, and it may be a number that is not a
                                                        ' whole pack.
                                                        row("QTY") = ds.Tables(0).Rows(xRow).Item("QTY")
                                                    End If
                                                Else
                                                    row("QTY") = 0
                                                End If
                                            Else
                                                ' With the min rule off, every listed day orders up
                                                ' to Max, whatever the current level.
                                                If ConvertNullToZero(ds.Tables(0).Rows(xRow).Item("PackSize")) > 0 Then
                                                    row("QTY") = Math.Ceiling(ds.Tables(0).Rows(xRow).Item("QTY") / ds.Tables(0).Rows(xRow).Item("PackSize")) * ds.Tables(0).Rows(xRow).Item("PackSize")
                                                Else
                                                    row("QTY") = ds.Tables(0).Rows(xRow).Item("QTY")
                                                End If
                                            End If
                                        End If
                                        ' The Days2 check runs after Days1 and overwrites row QTY.
                                        ' On a day listed in both sets, the second set's result
                                        ' wins, even when that result is 0.
                                        If InStr(1, ds.Tables(0).Rows(xRow).Item("Days2"), intDayOfWeek.ToString) > 0 Then
                                            'is current level less than min and produce more than min?
                                            If Config.DefaultAutoReplenishmentUseMin Then
                                                ' The second set uses Min2 for the threshold and
                                                ' QTY2 (Max2 minus Current) for the amount. The
                                                ' rounding to whole packs is the same as in the
                                                ' first set.
                                                If ds.Tables(0).Rows(xRow).Item("Min2") >= ds.Tables(0).Rows(xRow).Item("Current") Then
                                                    If ConvertNullToZero(ds.Tables(0).Rows(xRow).Item("PackSize")) > 0 Then
                                                        row("QTY") = Math.Ceiling(ds.Tables(0).Rows(xRow).Item("QTY2") / ds.Tables(0).Rows(xRow).Item("PackSize")) * ds.Tables(0).Rows(xRow).Item("PackSize")
                                                    Else
                                                        row("QTY") = ds.Tables(0).Rows(xRow).Item("QTY2")
                                                    End If
                                                Else
                                                    row("QTY") = 0
                                                End If
                                            Else
                                                If ConvertNullToZero(ds.Tables(0).Rows(xRow).Item("PackSize")) > 0 Then
                                                    row("QTY") = Math.Ceiling(ds.Tables(0).Rows(xRow).Item("QTY2") / ds.Tables(0).Rows(xRow).Item("PackSize")) * ds.Tables(0).Rows(xRow).Item("PackSize")
                                                Else
                                                    row("QTY") = ds.Tables(0).Rows(xRow).Item("QTY2")
                                                End If
                                            End If
                                        End If
                                        ' A row whose QTY ends at 0 or below is never added, for
                                        ' example when stock is above Max. Its detached NewRow is
                                        ' simply discarded.
                                        If row("QTY") > 0 Then
                                            tblProducts.Rows.Add(row)
                                        End If
                                    Next
                                    If tblProducts.Rows.Count > 0 Then
                                        Log.LogInfo("Uploading order to remote site")
                                        Log.LogDebugTable("Data being sent:", tblProducts)

                                        ' Every column of the kept rows is sent, not only EAN and
                                        ' QTY. The requested date is Date.Now plus
                                        ' RemoteOrdersCheckoutAddDays, so a run on Monday with 2
                                        ' configured asks for Wednesday at the current time of
                                        ' day.
                                        objPCSWebServices.Url = Config.DefaultHQWebService
                                        'send remote order
                                        newOrderInfo = objPCSWebServices.InsertNewOrderWithDate(tblProducts, Config.RemoteOrdersRemoteSMSCompanyID, Date.Now.AddDays(Config.RemoteOrdersCheckoutAddDays))

                                        ' Success needs both a non-null reply and its Success
                                        ' flag. A failed import is only logged: nothing is
                                        ' recorded, and the method returns normally.
                                        If Not newOrderInfo Is Nothing AndAlso newOrderInfo.Success Then

                                            'record replenishment
                                            If Config.EnableReplenishmentRecording Then
                                                ' The record uses the local company ID, while the
                                                ' order was sent under the remote one. The order ID,
                                                ' PO number and ordered date come from the HQ reply.
                                                RecordReplenishment(conPCS, tblProducts, Config.RemoteOrdersLocalSMSCompanyID, newOrderInfo.OrderID, newOrderInfo.PONumber, newOrderInfo.OrderedDate)
                                            End If

                                            Log.LogInfo(CStr(tblProducts.Rows.Count) & " order lines uploaded")
                                        Else
                                            Log.LogError("Order failed to import on remote system")
                                        End If
                                    Else
                                        Log.LogInfo("No items to replenish")
                                    End If
                                End Using
                            End If
                        End Using
                    Else
                        ' Per-species mode applies the same day and pack rules to each species in
                        ' turn, and each species that has something to order makes a separate web
                        ' call.
                        Using tblSpecie As DataTable = Database.ExecuteDataTable(conPCS, "SELECT * FROM SPECIE")
                            For Each rowSpecie As DataRow In tblSpecie.Rows

                                ' Unlike the single-order query, Current here is not clamped. With
                                ' Max 20 and a level of -4, QTY is 24, not 20.
                                sql = "SELECT dbo.PRODUCT.fldProductEANBarcode AS EAN, dbo.PRODUCT.fldProductDescription AS Product, " & _
                                      " dbo.PRODUCT.fldProductMinLevel AS [Min], dbo.PRODUCT.fldProductMaxLevel AS [Max], dbo.PRODUCT.fldProductLevel AS [Current], dbo.PRODUCT.fldProductMaxLevel - dbo.PRODUCT.fldProductMinLevel AS Produce, dbo.PRODUCT.fldProductMaxLevel - dbo.PRODUCT.fldProductLevel AS QTY, dbo.PRODUCTTYPE.fldProductTypeDescription AS Type, dbo.PRODUCT.fldProductLastPrint AS [Print], dbo.PRODUCT.fldProductLastWarning AS [Warning], " & _
                                      " dbo.PRODUCT.fldProductMaxLevel2 - dbo.PRODUCT.fldProductMinLevel2 AS Produce2, dbo.PRODUCT.fldProductMaxLevel2 - dbo.PRODUCT.fldProductLevel AS QTY2, dbo.PRODUCT.fldProductLevelDays AS Days1, dbo.PRODUCT.fldProductLevelDays2 AS Days2, dbo.PRODUCT.fldProductShelfSize AS PackSize" & _
                                      " FROM  dbo.PRODUCT INNER JOIN" & _
                                      " dbo.PRODUCTTYPE ON dbo.PRODUCT.fldProductTypeID = dbo.PRODUCTTYPE.fldProductTypeID" & _
                                      " WHERE (dbo.PRODUCT.fldProductMaxLevel > 0) AND (dbo.PRODUCT.fldProductActive = 1) AND (dbo.PRODUCT.fldSpecieCode = @fldSpecieCode) AND ISNULL(dbo.PRODUCT.[fldProductHideReplenishment], 0) = 0 ORDER BY dbo.PRODUCT.fldSpecieCode, dbo.PRODUCT.fldProductDescription"
                                ' The species code comes from the SPECIE row, so a species with no
                                ' active products returns no rows and is skipped without a log
                                ' line.
                                Using ds As DataSet = Database.ExecuteDataSet(conPCS, sql, Database.Param("@fldSpecieCode", SqlDbType.Int, rowSpecie("fldSpecieCode")))
                                    If ds.Tables(0).Rows.Count > 0 Then
                                        Using tblProducts As New DataTable("tblProducts")
                                            Dim intDayOfWeek As Integer = Weekday(dtDate, FirstDayOfWeek.Sunday)
                                            Dim row As DataRow
                                            Dim xCol As Integer
                                            Dim xRow As Integer
                                            For xCol = 0 To ds.Tables(0).Columns.Count - 1
                                                tblProducts.Columns.Add(New DataColumn(ds.Tables(0).Columns(xCol).ColumnName))
                                            Next
                                            For xRow = 0 To ds.Tables(0).Rows.Count - 1
                                                row = tblProducts.NewRow
                                                For xCol = 0 To ds.Tables(0).Columns.Count - 1
                                                    row(xCol) = ds.Tables(0).Rows(xRow).Item(xCol)
                                                Next
                                                row("QTY") = 0
                                                'add products based on first set of days
                                                If InStr(1, ds.Tables(0).Rows(xRow).Item("Days1"), intDayOfWeek.ToString) > 0 Then
                                                    'is current level less than min and produce more than min?
                                                    If Config.DefaultAutoReplenishmentUseMin Then
                                                        ' QTY >= Produce means Max minus Level is at least
                                                        ' Max minus Min, which holds exactly when Level is
                                                        ' at or below Min. With Max 20, Min 5 and Level 5,
                                                        ' QTY 15 is at least Produce 15, so the product is
                                                        ' ordered.
                                                        If ds.Tables(0).Rows(xRow).Item("QTY") >= ds.Tables(0).Rows(xRow).Item("Produce") Then
                                                            If ConvertNullToZero(ds.Tables(0).Rows(xRow).Item("PackSize")) > 0 Then
                                                                row("QTY") = Math.Ceiling(ds.Tables(0).Rows(xRow).Item("QTY") / ds.Tables(0).Rows(xRow).Item("PackSize")) * ds.Tables(0).Rows(xRow).Item("PackSize")
                                                            Else
                                                                row("QTY") = ds.Tables(0).Rows(xRow).Item("QTY")
                                                            End If
                                                        Else
                                                            row("QTY") = 0
                                                        End If
                                                    Else
                                                        If ConvertNullToZero(ds.Tables(0).Rows(xRow).Item("PackSize")) > 0 Then
                                                            row("QTY") = Math.Ceiling(ds.Tables(0).Rows(xRow).Item("QTY") / ds.Tables(0).Rows(xRow).Item("PackSize")) * ds.Tables(0).Rows(xRow).Item("PackSize")
                                                        Else
                                                            row("QTY") = ds.Tables(0).Rows(xRow).Item("QTY")
                                                        End If
                                                    End If
                                                End If
                                                If InStr(1, ds.Tables(0).Rows(xRow).Item("Days2"), intDayOfWeek.ToString) > 0 Then
                                                    'is current level less than min and produce more than min?
                                                    If Config.DefaultAutoReplenishmentUseMin Then
                                                        ' The same test for the second set: QTY2 >= Produce2
                                                        ' holds when Level is at or below Min2.
                                                        If ds.Tables(0).Rows(xRow).Item("QTY2") >= ds.Tables(0).Rows(xRow).Item("Produce2") Then
                                                            If ConvertNullToZero(ds.Tables(0).Rows(xRow).Item("PackSize")) > 0 Then
                                                                row("QTY") = Math.Ceiling(ds.Tables(0).Rows(xRow).Item("QTY2") / ds.Tables(0).Rows(xRow).Item("PackSize")) * ds.Tables(0).Rows(xRow).Item("PackSize")
                                                            Else
                                                                row("QTY") = ds.Tables(0).Rows(xRow).Item("QTY2")
                                                            End If
                                                        Else
                                                            row("QTY") = 0
                                                        End If
                                                    Else
                                                        If ConvertNullToZero(ds.Tables(0).Rows(xRow).Item("PackSize")) > 0 Then
                                                            row("QTY") = Math.Ceiling(ds.Tables(0).Rows(xRow).Item("QTY2") / ds.Tables(0).Rows(xRow).Item("PackSize")) * ds.Tables(0).Rows(xRow).Item("PackSize")
                                                        Else
                                                            row("QTY") = ds.Tables(0).Rows(xRow).Item("QTY2")
                                                        End If
                                                    End If
                                                End If
                                                ' Rows that end with no positive quantity are
                                                ' dropped, exactly as in the single-order path.
                                                If row("QTY") > 0 Then
                                                    tblProducts.Rows.Add(row)
                                                End If
                                            Next
                                            If tblProducts.Rows.Count > 0 Then
                                                Log.LogInfo("Uploading order for """ & rowSpecie("fldSpecieDescription") & """ to remote site")
                                                Log.LogDebugTable("Data being sent:", tblProducts)

                                                objPCSWebServices.Url = Config.DefaultHQWebService
                                                'send remote order
                                                newOrderInfo = objPCSWebServices.InsertNewOrderWithDate(tblProducts, Config.RemoteOrdersRemoteSMSCompanyID, Date.Now.AddDays(Config.RemoteOrdersCheckoutAddDays))

                                                ' A failed species is only logged, and the loop goes
                                                ' on to the next species. Some species may therefore
                                                ' be ordered and recorded while others are not.
                                                If Not newOrderInfo Is Nothing AndAlso newOrderInfo.Success Then

                                                    'record replenishment
                                                    If Config.EnableReplenishmentRecording Then
                                                        RecordReplenishment(conPCS, tblProducts, Config.RemoteOrdersLocalSMSCompanyID, newOrderInfo.OrderID, newOrderInfo.PONumber, newOrderInfo.OrderedDate)
                                                    End If

                                                    Log.LogInfo(CStr(tblProducts.Rows.Count) & " order lines uploaded")
                                                Else
                                                    Log.LogError("Order failed to import on remote system")
                                                End If
                                            Else
                                                Log.LogInfo("No items to replenish for """ & rowSpecie("fldSpecieDescription") & """")
                                            End If
                                        End Using
                                    End If
                                End Using
                            Next
                        End Using
                    End If

                    ' The connection is closed explicitly here, and End Using would close it in
                    ' any case. An exception skips this line but still disposes the connection.
                    conPCS.Close()
                End Using
            End Using
        Catch ex As CascadedException
            ' An exception that is already a CascadedException is rethrown with its stack trace
            ' intact.
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped once, including failures in the database update, the
            ' queries or RecordReplenishment.
            Throw New CascadedException(ex)
        End Try
    End Sub

#End Region

End Module
