Partial Public Module modMainProcedures
    'This module includes autonomous functionality that does not necessarily need WCF to complete it's task.

    ''' <summary> This is a daily routine that generates and sends Remote Site a daily replenishment and sales report.
    ''' 
    ''' Exceptions Handled:
    ''' CascadedException
    ''' Exception handled and re-thrown as CascadedException.
    ''' </summary>
    ''' <param name="dteStartDate">The Date Reporting START Date Range .</param>
    ''' <param name="dteEndDate">The Date Reporting END Date Range .</param>
    ''' <remarks>
    ''' Threading:
    ''' This method is called from WCF Service and used by winform client via WCF webservice.  Can be called from Non-UI thread by any number of clients simultaneously and so MUST BE reentrant, to minimize the chance of creating deadlocks.
    ''' </remarks>
    Public Sub SendRemoteSiteReplenishmentReport(ByVal dteStartDate As Date, ByVal dteEndDate As Date)
        ' Declared ahead of the Try, so that the Finally can release it when the export or the
        ' send throws.
        Dim rptDoc As CrystalDecisions.CrystalReports.Engine.ReportDocument = Nothing
        Try
            System.Windows.Forms.Application.DoEvents()

            'Create Report
            If Not IO.Directory.Exists("C:\Plant Control System Reports") Then
                IO.Directory.CreateDirectory("C:\Plant Control System Reports")
            End If

            Dim strReportName As String = "Plant Control System Remote Site Products Replenishment"
            Dim strReportNameFullPath As String
            ' A single-day range gives a file name with one date. A longer range gives a start
            ' "to" end name, so different ranges do not share a file.
            If (dteStartDate.Date = dteEndDate.Date) Then
                strReportNameFullPath = "C:\Plant Control System Reports\" & strReportName & " " & dteStartDate.ToString("dd-MM-yyyy")
            Else
                strReportNameFullPath = "C:\Plant Control System Reports\" & strReportName & " " & dteStartDate.ToString("dd-MM-yyyy") & " to " & dteEndDate.ToString("dd-MM-yyyy")
            End If
            ' Only products at or below their minimum level, with room left below their maximum,
            ' with both levels non-zero and not hidden from replenishment are listed.
            Dim dtSalesProductSummary As DataTable = Database.ExecuteDataTablePCS("SELECT TOP (100) PERCENT SPECIE.fldSpecieDescription, Product.fldProductCode, Product.fldProductLevel, Product.fldProductDescription, Product.fldProductMaxLevel - Product.fldProductLevel AS ItemCount, Product.fldProductPrice, Product.fldProductValue, Product.fldProductWeightBase, Product.fldProductLevelDays, Product.fldProductMinLevel, Product.fldProductMaxLevel, Product.fldProductLevelDays2, Product.fldProductMinLevel2, Product.fldProductMaxLevel2, Product.fldProductEANBarcode FROM Product INNER JOIN SPECIE ON Product.fldSpecieCode = SPECIE.fldSpecieCode WHERE (Product.fldProductMinLevel >= Product.fldProductLevel) AND (Product.fldProductMaxLevel - Product.fldProductLevel > 0) AND (Product.fldProductMaxLevel <> 0) AND (Product.fldProductMinLevel <> 0) AND (fldProductHideReplenishment <> 1) GROUP BY SPECIE.fldSpecieDescription, Product.fldProductCode, Product.fldProductDescription, Product.fldProductValue, Product.fldProductPrice, Product.fldProductWeightBase, Product.fldProductMaxLevel - Product.fldProductLevel, Product.fldProductLevelDays2, Product.fldProductLevelDays, Product.fldProductMaxLevel, Product.fldProductMinLevel2, Product.fldProductMaxLevel2, Product.fldProductMinLevel, Product.fldProductLevel, Product.fldProductEANBarcode ORDER BY Product.fldProductDescription")
            ' The table name is what the report binds to. Both product reports use
            ' vwSalesProductSummary, so renaming it breaks the data binding.
            dtSalesProductSummary.TableName = "vwSalesProductSummary"

            'get Item Count
            Dim DayOfWeek As Integer = Weekday(dteStartDate)

            ' ItemCount arrives as fldProductMaxLevel - fldProductLevel. It is only overwritten
            ' for products whose day list contains the report day. For example, max 20 and level 4
            ' give 16, or max2 30 and level 4 give 26 on a matching day.
            For Each dr As DataRow In dtSalesProductSummary.Rows
                ' The day lists are matched as text. Weekday uses the default Sunday-first
                ' numbering, so Monday is 2, and a list such as "246" matches it. Only the start
                ' date's weekday is used, even for a multi-day range.
                If InStr(1, dr("fldProductLevelDays"), DayOfWeek.ToString) > 0 Then
                    dr("ItemCount") = dr("fldProductMaxLevel") - dr("fldProductLevel")
                End If
                ' The second level set is checked after the first. When the day appears in both
                ' day lists, the Max2 count wins.
                If InStr(1, dr("fldProductLevelDays2"), DayOfWeek.ToString) > 0 Then
                    dr("ItemCount") = dr("fldProductMaxLevel2") - dr("fldProductLevel")
                End If
            Next

            rptDoc = New rptSaleProducts3
            rptDoc.PrintOptions.PaperOrientation = CrystalDecisions.Shared.PaperOrientation.Portrait
            rptDoc.SetDataSource(dtSalesProductSummary)
            System.Windows.Forms.Application.DoEvents()

            CType(rptDoc.ReportDefinition.ReportObjects("txtStartDate"), CrystalDecisions.CrystalReports.Engine.TextObject).Text = dteStartDate.ToString("dd/MM/yyyy")
            CType(rptDoc.ReportDefinition.ReportObjects("txtEndDate"), CrystalDecisions.CrystalReports.Engine.TextObject).Text = dteEndDate.ToString("dd/MM/yyyy")
            CType(rptDoc.ReportDefinition.ReportObjects("txtLicenseCompany"), CrystalDecisions.CrystalReports.Engine.TextObject).Text = Config.LicensedCompany

            ' Any file left from an earlier run with the same range is removed, so the export
            ' writes fresh.
            If IO.File.Exists(strReportNameFullPath & ".pdf") Then
                IO.File.Delete(strReportNameFullPath & ".pdf")
            End If

            Dim DiskOpts As New CrystalDecisions.Shared.DiskFileDestinationOptions
            With rptDoc.ExportOptions
                DiskOpts.DiskFileName = strReportNameFullPath & ".pdf"
                .DestinationOptions = DiskOpts
                .ExportDestinationType = CrystalDecisions.Shared.ExportDestinationType.DiskFile
                .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.PortableDocFormat
                rptDoc.Export()
            End With

            Dim mail As New Mail
            mail.To = Config.DefaulEmailShopProduction
            ' The subject always shows start "to" end, even when the file name holds a single
            ' date.
            mail.Subject = strReportName & " " & Config.SiteName & " " & dteStartDate.ToString("dd-MM-yyyy") & " to " & dteEndDate.ToString("dd-MM-yyyy")
            mail.Body = strReportName & " - See Attached PDF File For Further Information"

            mail.Attachments.Add(strReportNameFullPath & ".pdf")
            mail.Send()

            ' The PDF is removed once the mail is sent. If sending throws, this step is skipped
            ' and the file stays until the next run for the same range.
            If IO.File.Exists(strReportNameFullPath & ".pdf") Then
                IO.File.Delete(strReportNameFullPath & ".pdf")
            End If

        Catch ex As CascadedException
            ' A CascadedException is rethrown as is, so it is not wrapped a second time.
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped once in CascadedException before it leaves the
            ' method.
            Throw New CascadedException(ex)
        Finally
            ' The report's engine job and temporary files are released, also when the export or the
            ' send throws.
            rptDoc?.Close()
            rptDoc?.Dispose()
        End Try
    End Sub

    ''' <summary> This is a daily routine that generates and sends Remote Site a daily sales product report.
    ''' 
    ''' Exceptions Handled:
    ''' CascadedException
    ''' Exception handled and re-thrown as CascadedException.
    ''' </summary>
    ''' <param name="dteStartDate">The Date Reporting START Date Range .</param>
    ''' <param name="dteEndDate">The Date Reporting END Date Range .</param>
    ''' <remarks>
    ''' Threading:
    ''' This method is called from WCF Service and used by winform client via WCF webservice.  Can be called from Non-UI thread by any number of clients simultaneously and so MUST BE reentrant, to minimize the chance of creating deadlocks.
    ''' </remarks>
    Public Sub SendRemoteSiteProductSalesReport(ByVal dteStartDate As Date, ByVal dteEndDate As Date)
        ' Declared ahead of the Try, so that the Finally can release it when the export or the
        ' send throws.
        Dim rptDoc As CrystalDecisions.CrystalReports.Engine.ReportDocument = Nothing
        Try
            ' Runs before the query below reads the product price and value columns.
            FixProductPricingBeforeReportExecution()
            System.Windows.Forms.Application.DoEvents()

            'Create Report
            If Not IO.Directory.Exists("C:\Plant Control System Reports") Then
                IO.Directory.CreateDirectory("C:\Plant Control System Reports")
            End If

            Dim strReportName As String = "Plant Control System Remote Site Products Sales"
            Dim strReportNameFullPath As String
            If (dteStartDate.Date = dteEndDate.Date) Then
                strReportNameFullPath = "C:\Plant Control System Reports\" & strReportName & " " & dteStartDate.ToString("dd-MM-yyyy")
            Else
                strReportNameFullPath = "C:\Plant Control System Reports\" & strReportName & " " & dteStartDate.ToString("dd-MM-yyyy") & " to " & dteEndDate.ToString("dd-MM-yyyy")
            End If
            ' Sales lines are matched to products by EAN barcode, not product code. Lines carrying
            ' the configured sale account product code are left out.
            Dim dtSalesProducts As DataTable = Database.ExecuteDataTablePCS("SELECT TOP 100 PERCENT dbo.SPECIE.fldSpecieDescription, dbo.PRODUCT.fldProductCode, dbo.SalesProducts.fldSaleProductCode, COUNT(dbo.PRODUCT.fldProductCode) AS ItemCount, dbo.PRODUCT.fldProductDescription, dbo.PRODUCT.fldProductPrice, dbo.PRODUCT.fldProductValue, SUM(dbo.SalesProducts.fldSaleProductWeight) AS TotalWeight, AVG(dbo.SalesProducts.fldSaleProductPrice) AS ItemAveSell, SUM(dbo.PRODUCT.fldProductValue) AS ItemCost, SUM(dbo.SalesProducts.fldSaleProductPrice) AS ItemSell, SUM(dbo.SalesProducts.fldSaleProductPriceOrg) AS ItemSellOrg, dbo.PRODUCT.fldProductWeightBase " &
                                                                                "FROM dbo.SalesProducts INNER JOIN " &
                                                                                    "dbo.PRODUCT ON dbo.SalesProducts.fldSaleProductCode = dbo.PRODUCT.fldProductEANBarcode INNER JOIN " &
                                                                                    "dbo.SPECIE ON dbo.PRODUCT.fldSpecieCode = dbo.SPECIE.fldSpecieCode INNER JOIN " &
                                                                                    "dbo.SALES ON dbo.SalesProducts.fldSaleID = dbo.SALES.fldSaleID " &
                                                                                    "WHERE dbo.SALES.fldSaleDateTime >= @DateStart AND dbo.SALES.fldSaleDateTime < @DateEnd AND dbo.SALESPRODUCTS.fldSaleProductCode <> @fldSaleProductCode " &
                                                                                    "GROUP BY dbo.SPECIE.fldSpecieDescription, dbo.PRODUCT.fldProductCode, dbo.SALESPRODUCTS.fldSaleProductCode, " &
                                                                                    " dbo.PRODUCT.fldProductDescription, dbo.PRODUCT.fldProductValue, dbo.PRODUCT.fldProductPrice, dbo.PRODUCT.fldProductWeightBase " &
                                                                                    "ORDER BY dbo.PRODUCT.fldProductDescription",
                                                                                Database.Param("@DateStart", SqlDbType.DateTime, dteStartDate.Date),
                                                                                Database.Param("@DateEnd", SqlDbType.DateTime, dteEndDate.Date.AddDays(1)),
                                                                                Database.Param("@fldSaleProductCode", SqlDbType.VarChar, Config.DefaultSaleAccountProduct))
            ' Same table name as the replenishment report, as rptSaleProducts2 expects.
            dtSalesProducts.TableName = "vwSalesProductSummary"

            rptDoc = New rptSaleProducts2
            rptDoc.PrintOptions.PaperOrientation = CrystalDecisions.Shared.PaperOrientation.Portrait
            rptDoc.SetDataSource(dtSalesProducts)
            System.Windows.Forms.Application.DoEvents()

            CType(rptDoc.ReportDefinition.ReportObjects("txtStartDate"), CrystalDecisions.CrystalReports.Engine.TextObject).Text = dteStartDate.ToString("dd/MM/yyyy")
            CType(rptDoc.ReportDefinition.ReportObjects("txtEndDate"), CrystalDecisions.CrystalReports.Engine.TextObject).Text = dteEndDate.ToString("dd/MM/yyyy")
            CType(rptDoc.ReportDefinition.ReportObjects("txtLicenseCompany"), CrystalDecisions.CrystalReports.Engine.TextObject).Text = Config.LicensedCompany

            If IO.File.Exists(strReportNameFullPath & ".pdf") Then
                IO.File.Delete(strReportNameFullPath & ".pdf")
            End If

            Dim DiskOpts As New CrystalDecisions.Shared.DiskFileDestinationOptions
            With rptDoc.ExportOptions
                DiskOpts.DiskFileName = strReportNameFullPath & ".pdf"
                .DestinationOptions = DiskOpts
                .ExportDestinationType = CrystalDecisions.Shared.ExportDestinationType.DiskFile
                .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.PortableDocFormat
                rptDoc.Export()
            End With

            System.Windows.Forms.Application.DoEvents()

            Dim mail As New Mail
            mail.To = Config.DefaulEmailShopSales
            mail.Subject = strReportName & " " & Config.SiteName & " " & dteStartDate.ToString("dd-MM-yyyy") & " to " & dteEndDate.ToString("dd-MM-yyyy")
            mail.Body = strReportName & " - See Attached PDF File For Further Information"

            mail.Attachments.Add(strReportNameFullPath & ".pdf")
            mail.Send()

            If IO.File.Exists(strReportNameFullPath & ".pdf") Then
                IO.File.Delete(strReportNameFullPath & ".pdf")
            End If

        Catch ex As CascadedException
            Throw
        Catch ex As Exception
            Throw New CascadedException(ex)
        Finally
            ' The report's engine job and temporary files are released, also when the export or the
            ' send throws.
            rptDoc?.Close()
            rptDoc?.Dispose()
        End Try
    End Sub

    ''' <summary> This is a daily routine that generates and sends Remote Site a daily sales shift report.
    ''' 
    ''' Exceptions Handled:
    ''' CascadedException
    ''' Exception handled and re-thrown as CascadedException.
    ''' </summary>
    ''' <param name="dteStartDate">The Date Reporting START Date Range .</param>
    ''' <param name="dteEndDate">The Date Reporting END Date Range .</param>
    ''' <remarks>
    ''' Threading:
    ''' This method is called from WCF Service and used by winform client via WCF webservice.  Can be called from Non-UI thread by any number of clients simultaneously and so MUST BE reentrant, to minimize the chance of creating deadlocks.
    ''' </remarks>
    Public Sub SendRemoteSiteSalesShiftReport(ByVal dteStartDate As Date, ByVal dteEndDate As Date)
        Try
            System.Windows.Forms.Application.DoEvents()

            'Create Report
            If Not IO.Directory.Exists("C:\Plant Control System Reports") Then
                IO.Directory.CreateDirectory("C:\Plant Control System Reports")
            End If

            Dim strReportName As String = "Plant Control System Remote Site Sales Shifts"

            Dim mail As New Mail
            mail.To = Config.DefaulEmailShopSales
            ' The subject is set before the loop, so it keeps the generic name even though
            ' strReportName changes for each shift.
            mail.Subject = strReportName & " " & Config.SiteName
            mail.Body = strReportName & " - See Attached PDF File For Further Information"

            Dim lngShiftID As Long
            Dim dtSalesShifts As DataTable = Database.ExecuteDataTablePCS("SELECT * FROM SalesShift WHERE fldSalesShiftOpenDate >= @DateStart AND fldSalesShiftOpenDate < @DateEnd",
                                                                            Database.Param("@DateStart", SqlDbType.DateTime, dteStartDate.Date),
                                                                            Database.Param("@DateEnd", SqlDbType.DateTime, dteEndDate.Date.AddDays(1)))
            Using dtSalesShifts
                ' One PDF per shift is attached to the single mail. If no shift opened in the
                ' range, the mail is still sent with no attachments.
                For Each drShift As DataRow In dtSalesShifts.Rows
                    lngShiftID = CLng(drShift("fldSalesShiftID"))

                    ' The shift ID makes each shift's file name unique within the run.
                    strReportName = "Plant Control System Remote Site Sales Shift  " & lngShiftID
                    Dim strReportNameFullPath As String
                    strReportNameFullPath = "C:\Plant Control System Reports\" & strReportName
                    'sales sumamry shift
                    Call UpdateShiftDifference(lngShiftID)
                    Dim rptSalesSummary As New rptSalesShift
                    rptSalesSummary.PrintOptions.PaperOrientation = CrystalDecisions.Shared.PaperOrientation.Portrait
                    CType(rptSalesSummary.ReportDefinition.ReportObjects("txtLicenseCompany"), CrystalDecisions.CrystalReports.Engine.TextObject).Text = Config.LicensedCompany

                    Dim rptSubReportSalesDetails As CrystalDecisions.CrystalReports.Engine.ReportDocument
                    Dim rptSubReportSalesPayments As CrystalDecisions.CrystalReports.Engine.ReportDocument

                    'Sales Details
                    rptSubReportSalesDetails = rptSalesSummary.OpenSubreport("rptSalesShiftSubreport1.rpt")
                    'Sales Payments
                    rptSubReportSalesPayments = rptSalesSummary.OpenSubreport("rptSalesShiftSubreport2.rpt")

                    ' Payment ID 0 makes this the shift's grand total of sales rather than a
                    ' single payment type.
                    CType(rptSubReportSalesDetails.ReportDefinition.ReportObjects("txtShiftTotal"), CrystalDecisions.CrystalReports.Engine.TextObject).Text = GetShiftPaymentTypeTotal(lngShiftID, 0).ToString("C")

                    Dim dsSales As New SalesSummaryShiftDataSet
                    Dim dsSalesPayments As New SalesSummaryShiftDetailsDataSet
                    Using dbConnectionPOS As New SqlClient.SqlConnection(Settings.SQLConnectionPCS)
                        dbConnectionPOS.Open()
                        '-----------------------------------------
                        '  QUERY SQL:POSdata - SalesSumamry
                        '-----------------------------------------
                        Dim strSQLCriteria As String = "SELECT T1.[fldSaleID], T3.[fldSaleDateTime], T3.[fldOperatorCode], T5.[fldOperatorName], T3.[fldSaleMoneyReceived], T3.[fldSaleDiscount], T3.[fldSaleMarkDown], T3.[fldSaleComputerName], T3.[fldSaleGrandTotalEx], T2.[fldPaymentDescription], T1.[fldPaymentAmount], T3.[fldSalesShiftID], T4.[fldSalesShiftOpenDate], T4.[fldSalesShiftCloseDate], T4.[fldSalesShiftcomputerName], T4.[fldSalesShiftNote], T1.[fldPaymentID] FROM (((([SalesPayments] T1 INNER JOIN [Payments] T2 ON T2.[fldPaymentID] = T1.[fldPaymentID]) INNER JOIN [Sales] T3 ON T3.[fldSaleID] = T1.[fldSaleID]) LEFT JOIN [SalesShift] T4 ON T4.[fldSalesShiftID] = T3.[fldSalesShiftID]) LEFT JOIN [Operator] T5 ON T5.[fldOperatorCode] = T3.[fldOperatorCode]) WHERE T3.[fldSalesShiftID] = @lngShiftID"
                        Using POScmd As New SqlClient.SqlCommand(strSQLCriteria, dbConnectionPOS)
                            ' The shift ID is sent as an Int parameter although it is held as
                            ' Long.
                            POScmd.Parameters.Add(New SqlClient.SqlParameter("@lngShiftID", SqlDbType.Int)).Value = lngShiftID
                            '-------------
                            ' Get POSdata
                            '-------------
                            Using POSDta As New SqlClient.SqlDataAdapter(POScmd)
                                POSDta.Fill(dsSales)
                            End Using
                        End Using
                        rptSubReportSalesDetails.SetDataSource(dsSales)
                        '-----------------------------------------
                        '  QUERY SQL:POSdata - SalesDetailsData
                        '-----------------------------------------
                        strSQLCriteria = "SELECT T1.[fldSalesShiftID], T2.[fldPaymentDescription], T1.[fldSalesShiftPaymentAmount], T1.[fldSalesShiftCountedAmount], T1.[fldSalesShiftPaymentDiffrence], T1.[fldPaymentID] FROM ([SalesShiftPayments] T1 INNER JOIN [Payments] T2 ON T2.[fldPaymentID] = T1.[fldPaymentID]) WHERE T1.[fldSalesShiftID] = @lngShiftID"
                        Using POScmd As New SqlClient.SqlCommand(strSQLCriteria, dbConnectionPOS)
                            POScmd.Parameters.Add(New SqlClient.SqlParameter("@lngShiftID", SqlDbType.Int)).Value = lngShiftID
                            Using POSDta As New SqlClient.SqlDataAdapter(POScmd)
                                POSDta.Fill(dsSalesPayments)
                            End Using
                        End Using
                        rptSubReportSalesPayments.SetDataSource(dsSalesPayments)
                        ' The connection is also closed by the Using block. Both fills above share
                        ' this one open connection.
                        dbConnectionPOS.Close()
                    End Using

                    'Change
                    Dim paramVals As New CrystalDecisions.Shared.ParameterValues
                    Dim paramDiscVal As New CrystalDecisions.Shared.ParameterDiscreteValue
                    paramDiscVal.Value = GetShiftChange(lngShiftID)
                    With rptSalesSummary.DataDefinition.ParameterFields("sngTotalShiftChange")
                        paramVals = .CurrentValues
                        ' The current values are cleared first so the parameter holds exactly one
                        ' value, the change of this shift.
                        paramVals.Clear()
                        paramVals.Add(paramDiscVal)
                        .ApplyCurrentValues(paramVals)
                    End With

                    If IO.File.Exists(strReportNameFullPath & ".pdf") Then
                        IO.File.Delete(strReportNameFullPath & ".pdf")
                    End If

                    Dim DiskOpts As New CrystalDecisions.Shared.DiskFileDestinationOptions
                    With rptSalesSummary.ExportOptions
                        DiskOpts.DiskFileName = strReportNameFullPath & ".pdf"
                        .DestinationOptions = DiskOpts
                        .ExportDestinationType = CrystalDecisions.Shared.ExportDestinationType.DiskFile
                        .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.PortableDocFormat
                        rptSalesSummary.Export()
                    End With

                    System.Windows.Forms.Application.DoEvents()

                    mail.Attachments.Add(strReportNameFullPath & ".pdf")

                    ' The shift PDF is deleted straight after it is added as an attachment, before
                    ' the mail is sent.
                    If IO.File.Exists(strReportNameFullPath & ".pdf") Then
                        IO.File.Delete(strReportNameFullPath & ".pdf")
                    End If
                    ' The report's engine job and temporary files are released.
                    rptSalesSummary.Close()
                    rptSalesSummary.Dispose()
                Next
            End Using

            ' Sent only after every shift has been attached. An exception in any shift skips the
            ' mail entirely.
            mail.Send()

        Catch ex As CascadedException
            Throw
        Catch ex As Exception
            Throw New CascadedException(ex)
        End Try
    End Sub

    ''' <summary> Calculates and update difference between what the system expects and what the operator counted .
    ''' 
    ''' Exceptions Handled:
    ''' CascadedException
    ''' Exception handled and re-thrown as CascadedException.
    ''' </summary>
    ''' <param name="lngShiftID">Shift Identifier.</param>
    ''' <remarks>
    ''' Threading:
    ''' This method is called from WCF Service and used by winform client via WCF webservice.  Can be called from Non-UI thread by any number of clients simultaneously and so MUST BE reentrant, to minimize the chance of creating deadlocks.
    ''' </remarks>
    Public Sub UpdateShiftDifference(ByVal lngShiftID As Long)
        Try
            Dim strSQLCriteria As String
            Dim sngExpectedAmount As Single
            Dim sngActualAmount As Single
            Dim sngCountedAmount As Single

            Using dbConnectionPOS As New SqlClient.SqlConnection(Settings.SQLConnectionPCS)
                dbConnectionPOS.Open()
                ' Every payment row of the shift is zeroed first. If the loop below throws
                ' partway, the rows not yet reached keep 0 rather than an earlier difference.
                Call Database.ExecuteNonQuery(dbConnectionPOS, "UPDATE SalesShiftPayments SET fldSalesShiftPaymentDiffrence = 0 WHERE fldSalesShiftID = @fldSalesShiftID", Database.Param("@fldSalesShiftID", SqlDbType.Int, lngShiftID))
                '-----------------------------------------
                '  QUERY SQL:POSdata - SalesDetailsData
                '-----------------------------------------
                strSQLCriteria = "SELECT * FROM SalesShiftPayments WHERE fldSalesShiftID = @fldSalesShiftID"
                Using dtSalesShiftPayments As DataTable = Database.ExecuteDataTable(dbConnectionPOS, strSQLCriteria, Database.Param("@fldSalesShiftID", SqlDbType.Int, lngShiftID))
                    For Each drPayment As DataRow In dtSalesShiftPayments.Rows
                        ' Only payment type 1 has the shift change subtracted from its expected
                        ' total; every other type is compared against its full payment total.
                        If drPayment("fldPaymentID") = 1 Then
                            ' GetShiftChange is queried again for every row of type 1 rather than
                            ' once per shift.
                            sngExpectedAmount = GetShiftPaymentTypeTotal(lngShiftID, CInt(drPayment("fldPaymentID"))) - GetShiftChange(lngShiftID)
                        Else
                            sngExpectedAmount = GetShiftPaymentTypeTotal(lngShiftID, CInt(drPayment("fldPaymentID")))
                        End If
                        sngActualAmount = CSng(drPayment("fldSalesShiftPaymentAmount"))
                        sngCountedAmount = CSng(drPayment("fldSalesShiftCountedAmount"))
                        strSQLCriteria = "UPDATE SalesShiftPayments SET fldSalesShiftPaymentDiffrence = @fldSalesShiftPaymentDiffrence WHERE fldSalesShiftID = @fldSalesShiftID AND fldPaymentID = @fldPaymentID"
                        ' The stored difference is (fldSalesShiftPaymentAmount + expected) -
                        ' counted, computed in Single and sent as Decimal. For example, amount 50,
                        ' expected 200 and counted 245 store 5.
                        Call Database.ExecuteNonQuery(dbConnectionPOS, strSQLCriteria,
                                                        Database.Param("@fldSalesShiftPaymentDiffrence", SqlDbType.Decimal, (sngActualAmount + sngExpectedAmount) - sngCountedAmount),
                                                        Database.Param("@fldSalesShiftID", SqlDbType.Int, lngShiftID),
                                                        Database.Param("@fldPaymentID", SqlDbType.Int, drPayment("fldPaymentID")))
                    Next
                End Using
                dbConnectionPOS.Close()
            End Using
        Catch ex As CascadedException
            Throw
        Catch ex As Exception
            Throw New CascadedException(ex)
        End Try
    End Sub

    ''' <summary>Calculates the total a shift should have for a specified payment type
    ''' </summary>
    ''' <param name="lngShiftID">This is the shift ID.</param>
    ''' <param name="intPaymentID">This is the ID of the payment type</param>
    ''' <returns>Returns the total as a single number</returns>
    ''' <remarks></remarks>
    Public Function GetShiftPaymentTypeTotal(ByVal lngShiftID As Long, ByVal intPaymentID As Integer) As Single
        Try
            Dim objRes As Object
            ' Payment ID 0 is not a payment type here. It returns the sum of the shift's sale
            ' grand totals instead of a payments sum.
            If intPaymentID = 0 Then
                objRes = Database.ExecuteScalarPCS("SELECT SUM(fldSaleGrandTotalEx) FROM SALES WHERE fldSalesShiftID = @fldSalesShiftID", Database.Param("@fldSalesShiftID", SqlDbType.Int, lngShiftID))
            Else
                objRes = Database.ExecuteScalarPCS(
                            "SELECT SUM(sp.fldPaymentAmount)" &
                            " FROM SalesPayments sp" &
                            " INNER JOIN SALES s ON sp.fldSaleID = s.fldSaleID" &
                            " WHERE s.fldSalesShiftID = @fldSalesShiftID AND sp.fldPaymentID = @fldPaymentID",
                            Database.Param("@fldSalesShiftID", SqlDbType.Int, lngShiftID),
                            Database.Param("@fldPaymentID", SqlDbType.Int, intPaymentID))
            End If

            ' SUM over no rows returns DBNull, so a shift with no matching sales or payments
            ' yields 0.
            If objRes Is Nothing OrElse TypeOf objRes Is DBNull Then
                Return 0.0!
            Else
                ' CSng narrows the SQL sum to Single, so large totals lose precision in their low
                ' digits.
                Return CSng(objRes)
            End If

        Catch ex As CascadedException
            Throw
        Catch ex As Exception
            Throw New CascadedException(ex)
        End Try
    End Function

    ''' <summary>Calculates the total change for a specified shift
    ''' </summary>
    ''' <param name="lngShiftID">This is the shift ID.</param>
    ''' <returns>Returns the total as a single number</returns>
    ''' <remarks></remarks>
    Public Function GetShiftChange(ByVal lngShiftID As Long) As Single
        Try
            Dim objRes As Object
            ' Change is total money received minus total grand totals across the shift. For
            ' example, received 120 against totals of 100 gives 20. A shift with no sales yields 0
            ' below.
            objRes = Database.ExecuteScalarPCS("SELECT SUM([fldSaleMoneyReceived]) - SUM([fldSaleGrandTotalEx]) FROM [SALES] WHERE [fldSalesShiftID] = @fldSalesShiftID", Database.Param("@fldSalesShiftID", SqlDbType.Int, lngShiftID))
            If objRes Is Nothing OrElse TypeOf objRes Is DBNull Then
                Return 0.0!
            Else
                Return CSng(objRes)
            End If

        Catch ex As CascadedException
            Throw
        Catch ex As Exception
            Throw New CascadedException(ex)
        End Try
    End Function

End Module
