' Builds a remote-site sales summary PDF for a period and mails it. There are daily, weekly and
' monthly variants, which differ mainly in how the period is worked out, in the report name and in
' the date formats. Each method reads the sales headers for the period into a SalesSummaryDataSet
' for one subreport and reads per-product totals into a DataTable for a second subreport. It then
' sets the main report's SalesAccount parameter from GetSaleAccountDateRange, exports
' rptSalesSummaryMain to a PDF under C:\Plant Control System Reports, attaches that file to a mail
' sent to Config.DefaulEmailShopSales, and deletes the file once the mail has gone. Both data
' sources and the parameter must be in place before Export, and the file must exist before it is
' attached. Any failure in the Try leaves as a CascadedException, and the Finally closes and
' disposes the report objects that were created.
Imports System.Data.SqlClient
Imports System.IO

Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Imports Chilkat

Imports Valtatia.Logging
Imports PlantControlSystem.Service.DataContracts

Partial Public Module modMainProcedures


    ''' <summary>
    ''' Takes the period exactly as passed in. The header query keeps both bounds with their times
    ''' and includes both ends. The product query further down drops the times and runs from the
    ''' start date's midnight up to, but not including, the midnight after the end date. So a caller
    ''' sending the 5th 00:00 to the 6th 00:00 gets headers up to 00:00 on the 6th, and product
    ''' lines for all of the 5th and the 6th.
    ''' </summary>
    Public Sub SendRemoteSiteSalesReport(dteStartDate As Date, dteEndDate As Date)

        ' Declared ahead of the Try, so that the Finally can release them when the export or the
        ' send throws.
        Dim DailyReport As rptSalesSummaryMain = Nothing
        Dim DailyDetailsSubreportDoc As ReportDocument = Nothing
        Dim ProductDetailsSubreportDoc As ReportDocument = Nothing

        Try

            ' Does Path Exist
            If Not Directory.Exists("C:\Plant Control System Reports") Then
                ' Create Directory
                Directory.CreateDirectory("C:\Plant Control System Reports")
            End If

            ' Check Start Date Is Not Equal To End Date
            Dim strFileName As String = ""
            ' strReportName feeds the file name, the mail subject and the body, so changing it
            ' changes all three.
            Dim strReportName As String = "Plant Control System Remote Site Daily Sales Summary"
            ' Only the date parts are compared. So 08:00 to 18:00 on one day gives a name with the
            ' single start date, while a span over two or more days gives start "to" end, both as
            ' dd-MM-yyyy.
            If dteStartDate.Date = dteEndDate.Date Then
                ' The path has no extension; ".pdf" is appended at every use, so the export, the
                ' attachment and both deletions all name the same file.
                strFileName = "C:\Plant Control System Reports\" & strReportName & " " & dteStartDate.ToString("dd-MM-yyyy")
            Else
                strFileName = "C:\Plant Control System Reports\" & strReportName & " " & dteStartDate.ToString("dd-MM-yyyy") & " to " & dteEndDate.ToString("dd-MM-yyyy")
            End If

            ' strSQL is reused: it holds the header query first and is overwritten with the
            ' product query before the second read.
            Dim strSQL As String = ""

            ' -------------------------------------------------------------------------------------------
            ' Load Data From The Database
            ' -------------------------------------------------------------------------------------------
            Dim objReportData As New SalesSummaryDataSet

            ' Open The Database Connection
            Using SQLConnection As New SqlConnection(Settings.SQLConnectionPCS)
                ' The header query returns one row per sale in the period. The LEFT JOIN keeps
                ' sales whose operator code has no Operator row, with a null operator name. The
                ' INNER JOIN leaves out any sale whose customer ID has no Customer row.
                SQLConnection.Open()

                ' Populate The Dataset With The Sales
                strSQL = "SELECT " &
                 "T1.[fldSaleID], " &
                 "T1.[fldSaleDateTime], " &
                 "T1.[fldCustomerID], " &
                 "T3.[fldCustomerName], " &
                 "T1.[fldOperatorCode], " &
                 "T2.[fldOperatorName], " &
                 "T1.[fldSaleInvoiceNumber], " &
                 "T1.[fldSaleMoneyReceived], " &
                 "T1.[fldSaleDiscount], " &
                 "T1.[fldSaleMarkDown], " &
                 "T1.[fldSaleComputerName], " &
                 "T1.[fldSaleGrandTotalEx] " &
                 "FROM (([Sales] T1 " &
                 "LEFT JOIN [Operator] T2 ON T2.[fldOperatorCode] = T1.[fldOperatorCode]) " &
                 "INNER JOIN [Customer] T3 ON T3.[fldCustomerID] = T1.[fldCustomerID]) " &
                 "WHERE T1.[fldSaleDateTime] >= @dteStartDate and T1.[fldSaleDateTime] <= @dteEndDate"

                ' Obtain The Data
                Using sqlCommand As New SqlCommand(strSQL, SQLConnection)

                    ' Add Parameters
                    sqlCommand.Parameters.Add(New SqlParameter("@dteStartDate", SqlDbType.DateTime)).Value = dteStartDate
                    ' Both bounds are inclusive here (>= and <=), unlike the product query, whose
                    ' end is exclusive.
                    sqlCommand.Parameters.Add(New SqlParameter("@dteEndDate", SqlDbType.DateTime)).Value = dteEndDate

                    Using sqlAdaptor As New SqlDataAdapter(sqlCommand)
                        ' The rows go into objReportData, the typed dataset that becomes the first
                        ' subreport's data source; a period with no sales leaves it without rows.
                        sqlAdaptor.Fill(objReportData)
                    End Using

                End Using

                ' Close The Connection
                SQLConnection.Close()

            End Using
            ' -------------------------------------------------------------------------------------------

            ' Open The Main Report
            DailyReport = New rptSalesSummaryMain
            DailyReport.PrintOptions.PaperOrientation = PaperOrientation.Portrait

            ' Pass The Dates
            CType(DailyReport.ReportDefinition.ReportObjects("txtStartDate"), TextObject).Text = dteStartDate.ToString("dd/MM/yyyy")
            ' The report texts use dd/MM/yyyy here, while the file name and mail subject use
            ' dd-MM-yyyy. Each name looked up must exist as a TextObject in rptSalesSummaryMain's
            ' design, or the failing lookup or cast reaches the caller as a CascadedException.
            CType(DailyReport.ReportDefinition.ReportObjects("txtEndDate"), TextObject).Text = dteEndDate.ToString("dd/MM/yyyy")
            CType(DailyReport.ReportDefinition.ReportObjects("txtLicenseCompany"), TextObject).Text = Config.LicensedCompany

            ' Open Subreport
            DailyDetailsSubreportDoc = New ReportDocument()
            ' OpenSubreport finds the subreport embedded in the main report under this name.
            ' SetDataSource then feeds it the sales headers read above, so the name must match the
            ' one in the main report's design.
            Dim DailyDetailsSubreport = DailyReport.OpenSubreport("rptSalesSummarySubreport1.rpt")
            DailyDetailsSubreport.SetDataSource(objReportData)

            ' -------------------------------------------------------------------------------------------
            ' Load Data From The Database
            ' -------------------------------------------------------------------------------------------
            strSQL = "SELECT TOP 100 PERCENT " &
                    "dbo.SPECIE.fldSpecieDescription, dbo.PRODUCT.fldProductCode, " &
                    "dbo.SALESPRODUCTS.fldSaleProductCode, dbo.SALESPRODUCTS.fldSaleProductDescription, " &
                     "COUNT(dbo.SALESPRODUCTS.fldSaleProductCode) AS ItemCount, " &
                    "dbo.PRODUCT.fldProductPrice, " &
                    " dbo.PRODUCT.fldProductValue, " &
                     "SUM(dbo.SALESPRODUCTS.fldSaleProductWeight) AS TotalWeight, " &
                      "AVG(dbo.SALESPRODUCTS.fldSaleProductPrice)  AS ItemAveSell, " &
                    "SUM(dbo.PRODUCT.fldProductValue) AS ItemCost, " &
                    "SUM(dbo.SALESPRODUCTS.fldSaleProductPrice) AS ItemSell, " &
                    "SUM(dbo.SALESPRODUCTS.fldSaleProductPriceOrg) AS ItemSellOrg, " &
                    "dbo.PRODUCT.fldProductWeightBase " &
                    "FROM dbo.SALESPRODUCTS " &
                    "INNER JOIN dbo.PRODUCT ON dbo.SALESPRODUCTS.fldSaleProductCode = dbo.PRODUCT.fldProductEANBarcode " &
                    "INNER JOIN dbo.SPECIE ON dbo.PRODUCT.fldSpecieCode = dbo.SPECIE.fldSpecieCode " &
                    "INNER JOIN dbo.SALES ON dbo.SALESPRODUCTS.fldSaleID = dbo.SALES.fldSaleID " &
                    "WHERE dbo.SALES.fldSaleDateTime >= @StartDate AND dbo.SALES.fldSaleDateTime < @EndDate " &
                    "AND dbo.SALESPRODUCTS.fldSaleProductCode <> @fldSaleProductCode " &
                    "GROUP BY dbo.SPECIE.fldSpecieDescription, dbo.PRODUCT.fldProductCode, dbo.SALESPRODUCTS.fldSaleProductCode, " &
                    " dbo.SALESPRODUCTS.fldSaleProductDescription, dbo.PRODUCT.fldProductValue, dbo.PRODUCT.fldProductPrice, " &
                    "dbo.PRODUCT.fldProductWeightBase " &
                    "ORDER BY dbo.SALESPRODUCTS.fldSaleProductDescription"

            ' The product query gives one row per product grouping over whole days. A start on the
            ' 5th and an end on the 6th cover the 5th 00:00 up to, not including, the 7th 00:00.
            ' Lines whose code equals Config.DefaultSaleAccountProduct are left out. Lines whose
            ' code matches no PRODUCT EAN barcode, or whose product has no SPECIE row, drop out
            ' through the inner joins. ItemCost sums the product's stored value once per line, so
            ' three lines of a product valued 2.50 give 7.50; ItemSell is the sum of the prices
            ' actually charged.
            Dim objReportData_Sales As DataTable

            ' Obtain The Data
            objReportData_Sales = Database.ExecuteDataTablePCS(strSQL, Database.Param("@StartDate", SqlDbType.DateTime, dteStartDate.Date),
                                                                   Database.Param("@EndDate", SqlDbType.DateTime, dteEndDate.Date.AddDays(1)),
                                                                   Database.Param("@fldSaleProductCode", SqlDbType.VarChar, Config.DefaultSaleAccountProduct))

            ' Set Table Name
            objReportData_Sales.TableName = "vwSalesProductSummary"
            ' -------------------------------------------------------------------------------------------

            ' Populate Productwise Subreport
            ProductDetailsSubreportDoc = New ReportDocument()
            ' The DataTable carries the name vwSalesProductSummary, set just above, when it is
            ' handed to this second subreport.
            Dim ProductDetailsSubreport = DailyReport.OpenSubreport("rptSalesSummarySubreport2.rpt")

            ProductDetailsSubreport.SetDataSource(objReportData_Sales)

            ' -----------------------------------------------------------------------------------------
            ' Add Parameters
            Dim parameters As New CrystalDecisions.Shared.ParameterValues
            Dim paramDailySales As New CrystalDecisions.Shared.ParameterDiscreteValue

            ' GetSaleAccountDateRange turns the full period, times included, into the single value
            ' that the main report's SalesAccount parameter receives.
            paramDailySales.Value = GetSaleAccountDateRange(dteStartDate, dteEndDate)

            ' The parameter's current values are cleared before the one new value is added, so
            ' ApplyCurrentValues commits exactly one discrete value. This, like both data sources,
            ' has to be done before Export renders the report.
            Dim parameterSalesAccount As ParameterFieldDefinition = DailyReport.DataDefinition.ParameterFields("SalesAccount")
            parameters = parameterSalesAccount.CurrentValues
            parameters.Clear()
            parameters.Add(paramDailySales)

            parameterSalesAccount.ApplyCurrentValues(parameters)
            ' -----------------------------------------------------------------------------------------

            If File.Exists(strFileName & ".pdf") Then
                ' Removes a PDF left by an earlier run with the same name, for instance one whose
                ' send failed before the final deletion, so the export starts with no file in
                ' place.
                File.Delete(strFileName & ".pdf")
            End If

            ' Export The Report
            Dim DiskOpts As New DiskFileDestinationOptions
            ' The target is the base name plus ".pdf", written to disk in PDF format; Export then
            ' renders the main report with both subreports into that file.
            With DailyReport.ExportOptions
                DiskOpts.DiskFileName = strFileName & ".pdf"
                .DestinationOptions = DiskOpts
                .ExportDestinationType = ExportDestinationType.DiskFile
                .ExportFormatType = ExportFormatType.PortableDocFormat
            End With

            ' Export The Report
            DailyReport.Export()

            ' -------------------------------------------------------------------------------------------
            ' Send Email
            ' -------------------------------------------------------------------------------------------
            Dim objMail As New Mail

            ' The subject always takes the "start to end" form with Config.SiteName, even when the
            ' file name carries one date. The body repeats the report name.
            objMail.To = Config.DefaulEmailShopSales
            objMail.Subject = strReportName & " " & Config.SiteName & " " & dteStartDate.ToString("dd-MM-yyyy") & " to " & dteEndDate.ToString("dd-MM-yyyy")
            objMail.Body = strReportName & " - See Attached PDF File For Further Information"

            ' Add Attachments
            objMail.Attachments.Add(strFileName & ".pdf")

            ' Send The Mail
            objMail.Send()
            ' -------------------------------------------------------------------------------------------

            If File.Exists(strFileName & ".pdf") Then
                ' The PDF is removed only after Send returns. If the send throws, control goes
                ' straight to the Catch and the file stays until the next run's deletion before
                ' export.
                File.Delete(strFileName & ".pdf")
            End If

        Catch ex As CascadedException
            ' A CascadedException raised deeper down is rethrown unchanged, so it is not wrapped a
            ' second time.
            Throw

        Catch ex As Exception
            ' Any other exception is wrapped once, so callers receive a CascadedException for
            ' every failure inside the Try.
            Throw New CascadedException(ex)
        Finally
            ' The reports' engine jobs and temporary files are released, also when the export or the
            ' send throws.
            DailyReport?.Close()
            ' The null-conditional calls skip objects that were never created because the failure
            ' came earlier; the main report is closed before it is disposed.
            DailyReport?.Dispose()
            DailyDetailsSubreportDoc?.Dispose()
            ProductDetailsSubreportDoc?.Dispose()
        End Try

    End Sub


    ''' <summary>
    ''' Covers seven whole days ending on dtDate's date, whatever its time. A dtDate on the 10th at
    ''' 14:30 gives a start of the 4th at 00:00 and an end of the 10th at 23:59:59.9999999, the last
    ''' tick of that day. The rest follows the daily method, but with hyphenated dates on the report
    ''' and the header end bound sent as DateTime2.
    ''' </summary>
    Public Sub SendRemoteSiteSalesWeeklyReport(dtDate As Date)

        ' Declared ahead of the Try, so that the Finally can release them when the export or the
        ' send throws.
        Dim DailyReport As rptSalesSummaryMain = Nothing
        Dim DailyDetailsSubreportDoc As ReportDocument = Nothing
        Dim ProductDetailsSubreportDoc As ReportDocument = Nothing

        Try

            ' Set dteEndDate To The End Of The Day And dteStartDate To Six Days Before
            Dim dteEndDate As Date = dtDate.Date.AddDays(1).AddTicks(-1)
            ' Subtracting six days rather than seven from the date part makes the period seven
            ' days, counting the end day itself.
            Dim dteStartDate As Date = dtDate.Date.AddDays(-6)

            ' Does Path Exist
            If Not Directory.Exists("C:\Plant Control System Reports") Then
                ' Create Directory
                Directory.CreateDirectory("C:\Plant Control System Reports")
            End If

            ' Check Start Date Is Not Equal To End Date
            Dim strFileName As String = ""
            Dim strReportName As String = "Plant Control System Remote Site Weekly Sales Summary"
            ' The start is always six days before the end's date, so this test always fails here
            ' and the name always has the "to" form.
            If dteStartDate.Date = dteEndDate.Date Then
                strFileName = "C:\Plant Control System Reports\" & strReportName & " " & dteStartDate.ToString("dd-MM-yyyy")
            Else
                strFileName = "C:\Plant Control System Reports\" & strReportName & " " & dteStartDate.ToString("dd-MM-yyyy") & " to " & dteEndDate.ToString("dd-MM-yyyy")
            End If

            Dim strSQL As String = ""

            ' -------------------------------------------------------------------------------------------
            ' Load Data From The Database
            ' -------------------------------------------------------------------------------------------
            Dim objReportData As New SalesSummaryDataSet

            ' Open The Database Connection
            Using SQLConnection As New SqlConnection(Settings.SQLConnectionPCS)
                ' Same header query as the daily method; here the two bounds together span the
                ' seven days exactly.
                SQLConnection.Open()

                ' Populate The Dataset With The Sales
                strSQL = "SELECT " &
                 "T1.[fldSaleID], " &
                 "T1.[fldSaleDateTime], " &
                 "T1.[fldCustomerID], " &
                 "T3.[fldCustomerName], " &
                 "T1.[fldOperatorCode], " &
                 "T2.[fldOperatorName], " &
                 "T1.[fldSaleInvoiceNumber], " &
                 "T1.[fldSaleMoneyReceived], " &
                 "T1.[fldSaleDiscount], " &
                 "T1.[fldSaleMarkDown], " &
                 "T1.[fldSaleComputerName], " &
                 "T1.[fldSaleGrandTotalEx] " &
                 "FROM (([Sales] T1 " &
                 "LEFT JOIN [Operator] T2 ON T2.[fldOperatorCode] = T1.[fldOperatorCode]) " &
                 "INNER JOIN [Customer] T3 ON T3.[fldCustomerID] = T1.[fldCustomerID]) " &
                 "WHERE T1.[fldSaleDateTime] >= @dteStartDate and T1.[fldSaleDateTime] <= @dteEndDate"

                ' Obtain The Data
                Using sqlCommand As New SqlCommand(strSQL, SQLConnection)

                    ' Add Parameters
                    sqlCommand.Parameters.Add(New SqlParameter("@dteStartDate", SqlDbType.DateTime)).Value = dteStartDate
                    ' DateTime2 keeps the end's last tick; as DateTime it would round up to the next midnight.
                    sqlCommand.Parameters.Add(New SqlParameter("@dteEndDate", SqlDbType.DateTime2)).Value = dteEndDate

                    Using sqlAdaptor As New SqlDataAdapter(sqlCommand)
                        ' objReportData receives one row per sale of the week, for the first
                        ' subreport.
                        sqlAdaptor.Fill(objReportData)
                    End Using

                End Using

                ' Close The Connection
                SQLConnection.Close()

            End Using
            ' -------------------------------------------------------------------------------------------

            ' Open The Main Report
            DailyReport = New rptSalesSummaryMain
            DailyReport.PrintOptions.PaperOrientation = PaperOrientation.Portrait

            ' Pass The Dates
            CType(DailyReport.ReportDefinition.ReportObjects("txtStartDate"), TextObject).Text = dteStartDate.ToString("dd-MM-yyyy")
            ' The end text shows dtDate's own date, since the last tick still falls on that day.
            CType(DailyReport.ReportDefinition.ReportObjects("txtEndDate"), TextObject).Text = dteEndDate.ToString("dd-MM-yyyy")
            CType(DailyReport.ReportDefinition.ReportObjects("txtLicenseCompany"), TextObject).Text = Config.LicensedCompany

            ' Open Subreport
            DailyDetailsSubreportDoc = New ReportDocument()
            ' Subreport names and data sources are the same as in the daily method.
            Dim DailyDetailsSubreport = DailyReport.OpenSubreport("rptSalesSummarySubreport1.rpt")
            DailyDetailsSubreport.SetDataSource(objReportData)

            ' -------------------------------------------------------------------------------------------
            ' Load Data From The Database
            ' -------------------------------------------------------------------------------------------
            strSQL = "SELECT TOP 100 PERCENT " &
                    "dbo.SPECIE.fldSpecieDescription, dbo.PRODUCT.fldProductCode, " &
                    "dbo.SALESPRODUCTS.fldSaleProductCode, dbo.SALESPRODUCTS.fldSaleProductDescription, " &
                     "COUNT(dbo.SALESPRODUCTS.fldSaleProductCode) AS ItemCount, " &
                    "dbo.PRODUCT.fldProductPrice, " &
                    " dbo.PRODUCT.fldProductValue, " &
                     "SUM(dbo.SALESPRODUCTS.fldSaleProductWeight) AS TotalWeight, " &
                      "AVG(dbo.SALESPRODUCTS.fldSaleProductPrice)  AS ItemAveSell, " &
                    "SUM(dbo.PRODUCT.fldProductValue) AS ItemCost, " &
                    "SUM(dbo.SALESPRODUCTS.fldSaleProductPrice) AS ItemSell, " &
                    "SUM(dbo.SALESPRODUCTS.fldSaleProductPriceOrg) AS ItemSellOrg, " &
                    "dbo.PRODUCT.fldProductWeightBase " &
                    "FROM dbo.SALESPRODUCTS " &
                    "INNER JOIN dbo.PRODUCT ON dbo.SALESPRODUCTS.fldSaleProductCode = dbo.PRODUCT.fldProductEANBarcode " &
                    "INNER JOIN dbo.SPECIE ON dbo.PRODUCT.fldSpecieCode = dbo.SPECIE.fldSpecieCode " &
                    "INNER JOIN dbo.SALES ON dbo.SALESPRODUCTS.fldSaleID = dbo.SALES.fldSaleID " &
                    "WHERE dbo.SALES.fldSaleDateTime >= @StartDate AND dbo.SALES.fldSaleDateTime < @EndDate " &
                    "AND dbo.SALESPRODUCTS.fldSaleProductCode <> @fldSaleProductCode " &
                    "GROUP BY dbo.SPECIE.fldSpecieDescription, dbo.PRODUCT.fldProductCode, dbo.SALESPRODUCTS.fldSaleProductCode, " &
                    " dbo.SALESPRODUCTS.fldSaleProductDescription, dbo.PRODUCT.fldProductValue, dbo.PRODUCT.fldProductPrice, " &
                    "dbo.PRODUCT.fldProductWeightBase " &
                    "ORDER BY dbo.SALESPRODUCTS.fldSaleProductDescription"

            ' For the product query the end becomes the midnight after dtDate. With dtDate on the
            ' 10th, lines run from the 4th 00:00 up to, not including, the 11th 00:00, the same
            ' seven days as the header query.
            Dim objReportData_Sales As DataTable

            ' Obtain The Data
            objReportData_Sales = Database.ExecuteDataTablePCS(strSQL,
                                                               Database.Param("@StartDate", SqlDbType.DateTime, dteStartDate.Date),
                                                               Database.Param("@EndDate", SqlDbType.DateTime, dteEndDate.Date.AddDays(1)),
                                                               Database.Param("@fldSaleProductCode", SqlDbType.VarChar, Config.DefaultSaleAccountProduct))

            ' Set Table Name
            objReportData_Sales.TableName = "vwSalesProductSummary"
            ' -------------------------------------------------------------------------------------------

            ' Populate Productwise Subreport
            ProductDetailsSubreportDoc = New ReportDocument()
            ' The second subreport gets the grouped product rows under the table name
            ' vwSalesProductSummary.
            Dim ProductDetailsSubreport = DailyReport.OpenSubreport("rptSalesSummarySubreport2.rpt")

            ProductDetailsSubreport.SetDataSource(objReportData_Sales)

            ' -----------------------------------------------------------------------------------------
            ' Add Parameters
            Dim parameters As New CrystalDecisions.Shared.ParameterValues
            Dim paramDailySales As New CrystalDecisions.Shared.ParameterDiscreteValue

            ' GetSaleAccountDateRange receives the start midnight and the end's last tick, not
            ' dtDate itself.
            paramDailySales.Value = GetSaleAccountDateRange(dteStartDate, dteEndDate)

            ' As in the daily method, only the new value stays in the SalesAccount parameter
            ' before ApplyCurrentValues.
            Dim parameterSalesAccount As ParameterFieldDefinition = DailyReport.DataDefinition.ParameterFields("SalesAccount")
            parameters = parameterSalesAccount.CurrentValues
            parameters.Clear()
            parameters.Add(paramDailySales)

            parameterSalesAccount.ApplyCurrentValues(parameters)
            ' -----------------------------------------------------------------------------------------

            If File.Exists(strFileName & ".pdf") Then
                ' Removes a PDF left by an earlier run for the same week before exporting afresh.
                File.Delete(strFileName & ".pdf")
            End If

            ' Export The Report
            Dim DiskOpts As New DiskFileDestinationOptions
            ' Exports the whole report to the base name plus ".pdf"; this is the file the mail
            ' attaches.
            With DailyReport.ExportOptions
                DiskOpts.DiskFileName = strFileName & ".pdf"
                .DestinationOptions = DiskOpts
                .ExportDestinationType = ExportDestinationType.DiskFile
                .ExportFormatType = ExportFormatType.PortableDocFormat
            End With

            ' Export The Report
            DailyReport.Export()

            ' -------------------------------------------------------------------------------------------
            ' Send Email
            ' -------------------------------------------------------------------------------------------
            Dim objMail As New Mail

            objMail.To = Config.DefaulEmailShopSales
            ' The subject's end date comes from the last tick and so shows dtDate's date.
            objMail.Subject = strReportName & " " & Config.SiteName & " " & dteStartDate.ToString("dd-MM-yyyy") & " to " & dteEndDate.ToString("dd-MM-yyyy")
            objMail.Body = strReportName & " - See Attached PDF File For Further Information"

            ' Add Attachments
            objMail.Attachments.Add(strFileName & ".pdf")

            ' Send The Mail
            objMail.Send()
            ' -------------------------------------------------------------------------------------------

            If File.Exists(strFileName & ".pdf") Then
                ' The file is deleted only after a successful send.
                File.Delete(strFileName & ".pdf")
            End If

        Catch ex As CascadedException
            ' Failures are rethrown or wrapped as in the daily method, so callers see a
            ' CascadedException.
            Throw

        Catch ex As Exception
            Throw New CascadedException(ex)
        Finally
            ' The reports' engine jobs and temporary files are released, also when the export or the
            ' send throws.
            DailyReport?.Close()
            ' Releases whatever was created, in the same order as the daily method.
            DailyReport?.Dispose()
            DailyDetailsSubreportDoc?.Dispose()
            ProductDetailsSubreportDoc?.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Covers the month in which the day before dtDate falls, from its 1st up to the last tick
    ''' before dtDate's midnight. Called with dtDate on the 1st of a month, at any time, it reports
    ''' the whole previous month. Called mid-month, say on the 15th, it reports the 1st to the 14th
    ''' of the current month.
    ''' </summary>
    Public Sub SendRemoteSiteSalesMonthlyReport(dtDate As Date)

        ' Declared ahead of the Try, so that the Finally can release them when the export or the
        ' send throws.
        Dim DailyReport As rptSalesSummaryMain = Nothing
        Dim DailyDetailsSubreportDoc As ReportDocument = Nothing
        Dim ProductDetailsSubreportDoc As ReportDocument = Nothing

        Try

            ' Set Date To Last Day Of Prvious Month
            Dim dteEndDate As Date = dtDate.Date.AddTicks(-1)
            ' Both dates derive from the day before dtDate, so a year boundary is handled. A
            ' dtDate on the 1st of January gives a start on the 1st of December before it, and an
            ' end on the 31st of December at 23:59:59.9999999.
            Dim dteStartDate As Date = New Date(dtDate.Date.AddDays(-1).Year, dtDate.Date.AddDays(-1).Month, 1)

            ' Does Path Exist
            If Not Directory.Exists("C:\Plant Control System Reports") Then
                ' Create Directory
                Directory.CreateDirectory("C:\Plant Control System Reports")
            End If

            ' Check Start Date Is Not Equal To End Date
            Dim strFileName As String = ""
            Dim strReportName As String = "Plant Control System Remote Site Monthly Sales Summary"
            ' When dtDate is the 2nd of a month, start and end both fall on the 1st, so the file
            ' name carries that single date; on any other day they differ.
            If dteStartDate.Date = dteEndDate.Date Then
                strFileName = "C:\Plant Control System Reports\" & strReportName & " " & dteStartDate.ToString("dd-MM-yyyy")
            Else
                strFileName = "C:\Plant Control System Reports\" & strReportName & " " & dteStartDate.ToString("dd-MM-yyyy") & " to " & dteEndDate.ToString("dd-MM-yyyy")
            End If

            Dim strSQL As String = ""

            ' -------------------------------------------------------------------------------------------
            ' Load Data From The Database
            ' -------------------------------------------------------------------------------------------
            Dim objReportData As New SalesSummaryDataSet

            ' Open The Database Connection
            Using SQLConnection As New SqlConnection(Settings.SQLConnectionPCS)
                SQLConnection.Open()

                ' Populate The Dataset With The Sales
                strSQL = "SELECT " &
                 "T1.[fldSaleID], " &
                 "T1.[fldSaleDateTime], " &
                 "T1.[fldCustomerID], " &
                 "T3.[fldCustomerName], " &
                 "T1.[fldOperatorCode], " &
                 "T2.[fldOperatorName], " &
                 "T1.[fldSaleInvoiceNumber], " &
                 "T1.[fldSaleMoneyReceived], " &
                 "T1.[fldSaleDiscount], " &
                 "T1.[fldSaleMarkDown], " &
                 "T1.[fldSaleComputerName], " &
                 "T1.[fldSaleGrandTotalEx] " &
                 "FROM (([Sales] T1 " &
                 "LEFT JOIN [Operator] T2 ON T2.[fldOperatorCode] = T1.[fldOperatorCode]) " &
                 "INNER JOIN [Customer] T3 ON T3.[fldCustomerID] = T1.[fldCustomerID]) " &
                 "WHERE T1.[fldSaleDateTime] >= @dteStartDate and T1.[fldSaleDateTime] <= @dteEndDate"

                ' Obtain The Data
                Using sqlCommand As New SqlCommand(strSQL, SQLConnection)

                    ' Add Parameters
                    sqlCommand.Parameters.Add(New SqlParameter("@dteStartDate", SqlDbType.DateTime)).Value = dteStartDate
                    ' DateTime2 keeps the end's last tick; as DateTime it would round up to the next midnight.
                    sqlCommand.Parameters.Add(New SqlParameter("@dteEndDate", SqlDbType.DateTime2)).Value = dteEndDate

                    Using sqlAdaptor As New SqlDataAdapter(sqlCommand)
                        ' For a full month this fills objReportData with every sale of that month,
                        ' one row per sale.
                        sqlAdaptor.Fill(objReportData)
                    End Using

                End Using

                ' Close The Connection
                SQLConnection.Close()

            End Using
            ' -------------------------------------------------------------------------------------------

            ' Open The Main Report
            DailyReport = New rptSalesSummaryMain
            DailyReport.PrintOptions.PaperOrientation = PaperOrientation.Portrait

            ' Pass The Dates
            CType(DailyReport.ReportDefinition.ReportObjects("txtStartDate"), TextObject).Text = dteStartDate.ToString("dd-MM-yyyy")
            ' The end text shows the day before dtDate, since the last tick falls on that day.
            CType(DailyReport.ReportDefinition.ReportObjects("txtEndDate"), TextObject).Text = dteEndDate.ToString("dd-MM-yyyy")
            CType(DailyReport.ReportDefinition.ReportObjects("txtLicenseCompany"), TextObject).Text = Config.LicensedCompany

            ' Open Subreport
            DailyDetailsSubreportDoc = New ReportDocument()
            Dim DailyDetailsSubreport = DailyReport.OpenSubreport("rptSalesSummarySubreport1.rpt")
            DailyDetailsSubreport.SetDataSource(objReportData)

            ' -------------------------------------------------------------------------------------------
            ' Load Data From The Database
            ' -------------------------------------------------------------------------------------------
            strSQL = "SELECT TOP 100 PERCENT " &
                    "dbo.SPECIE.fldSpecieDescription, dbo.PRODUCT.fldProductCode, " &
                    "dbo.SALESPRODUCTS.fldSaleProductCode, dbo.SALESPRODUCTS.fldSaleProductDescription, " &
                     "COUNT(dbo.SALESPRODUCTS.fldSaleProductCode) AS ItemCount, " &
                    "dbo.PRODUCT.fldProductPrice, " &
                    " dbo.PRODUCT.fldProductValue, " &
                     "SUM(dbo.SALESPRODUCTS.fldSaleProductWeight) AS TotalWeight, " &
                      "AVG(dbo.SALESPRODUCTS.fldSaleProductPrice)  AS ItemAveSell, " &
                    "SUM(dbo.PRODUCT.fldProductValue) AS ItemCost, " &
                    "SUM(dbo.SALESPRODUCTS.fldSaleProductPrice) AS ItemSell, " &
                    "SUM(dbo.SALESPRODUCTS.fldSaleProductPriceOrg) AS ItemSellOrg, " &
                    "dbo.PRODUCT.fldProductWeightBase " &
                    "FROM dbo.SALESPRODUCTS " &
                    "INNER JOIN dbo.PRODUCT ON dbo.SALESPRODUCTS.fldSaleProductCode = dbo.PRODUCT.fldProductEANBarcode " &
                    "INNER JOIN dbo.SPECIE ON dbo.PRODUCT.fldSpecieCode = dbo.SPECIE.fldSpecieCode " &
                    "INNER JOIN dbo.SALES ON dbo.SALESPRODUCTS.fldSaleID = dbo.SALES.fldSaleID " &
                    "WHERE dbo.SALES.fldSaleDateTime >= @StartDate AND dbo.SALES.fldSaleDateTime < @EndDate " &
                    "AND dbo.SALESPRODUCTS.fldSaleProductCode <> @fldSaleProductCode " &
                    "GROUP BY dbo.SPECIE.fldSpecieDescription, dbo.PRODUCT.fldProductCode, dbo.SALESPRODUCTS.fldSaleProductCode, " &
                    " dbo.SALESPRODUCTS.fldSaleProductDescription, dbo.PRODUCT.fldProductValue, dbo.PRODUCT.fldProductPrice, " &
                    "dbo.PRODUCT.fldProductWeightBase " &
                    "ORDER BY dbo.SALESPRODUCTS.fldSaleProductDescription"

            ' For the product query the end becomes dtDate's own midnight, exclusive. With dtDate
            ' on the 1st, lines run from the previous month's 1st at 00:00 to the current 1st at
            ' 00:00, matching the header period.
            Dim objReportData_Sales As DataTable

            ' Obtain The Data
            objReportData_Sales = Database.ExecuteDataTablePCS(strSQL, Database.Param("@StartDate", SqlDbType.DateTime, dteStartDate.Date),
                                                                   Database.Param("@EndDate", SqlDbType.DateTime, dteEndDate.Date.AddDays(1)),
                                                                   Database.Param("@fldSaleProductCode", SqlDbType.VarChar, Config.DefaultSaleAccountProduct))

            ' Set Table Name
            objReportData_Sales.TableName = "vwSalesProductSummary"
            ' -------------------------------------------------------------------------------------------

            ' Populate Productwise Subreport
            ProductDetailsSubreportDoc = New ReportDocument()
            ' The second subreport shows the period's product totals.
            Dim ProductDetailsSubreport = DailyReport.OpenSubreport("rptSalesSummarySubreport2.rpt")

            ProductDetailsSubreport.SetDataSource(objReportData_Sales)

            ' -----------------------------------------------------------------------------------------
            ' Add Parameters
            Dim parameters As New CrystalDecisions.Shared.ParameterValues
            Dim paramDailySales As New CrystalDecisions.Shared.ParameterDiscreteValue

            ' The parameter value is built from the same first-of-month start and last-tick end as
            ' the header query.
            paramDailySales.Value = GetSaleAccountDateRange(dteStartDate, dteEndDate)

            ' Replaces any current SalesAccount values with the single new one, as in the other
            ' methods.
            Dim parameterSalesAccount As ParameterFieldDefinition = DailyReport.DataDefinition.ParameterFields("SalesAccount")
            parameters = parameterSalesAccount.CurrentValues
            parameters.Clear()
            parameters.Add(paramDailySales)

            parameterSalesAccount.ApplyCurrentValues(parameters)
            ' -----------------------------------------------------------------------------------------

            If File.Exists(strFileName & ".pdf") Then
                ' An older monthly PDF with the same name is removed before export.
                File.Delete(strFileName & ".pdf")
            End If

            ' Export The Report
            Dim DiskOpts As New DiskFileDestinationOptions
            ' The same base name plus ".pdf" serves the export, the attachment and the later
            ' deletion.
            With DailyReport.ExportOptions
                DiskOpts.DiskFileName = strFileName & ".pdf"
                .DestinationOptions = DiskOpts
                .ExportDestinationType = ExportDestinationType.DiskFile
                .ExportFormatType = ExportFormatType.PortableDocFormat
            End With

            ' Export The Report
            DailyReport.Export()

            ' -------------------------------------------------------------------------------------------
            ' Send Email
            ' -------------------------------------------------------------------------------------------
            Dim objMail As New Mail

            objMail.To = Config.DefaulEmailShopSales
            ' The subject always shows start to end, here the first of the month to the day before
            ' dtDate.
            objMail.Subject = strReportName & " " & Config.SiteName & " " & dteStartDate.ToString("dd-MM-yyyy") & " to " & dteEndDate.ToString("dd-MM-yyyy")
            objMail.Body = strReportName & " - See Attached PDF File For Further Information"

            ' Add Attachments
            objMail.Attachments.Add(strFileName & ".pdf")

            ' Send The Mail
            objMail.Send()
            ' -------------------------------------------------------------------------------------------

            If File.Exists(strFileName & ".pdf") Then
                ' Deleted only once the mail has gone; a failed send leaves the file for the next
                ' run to remove.
                File.Delete(strFileName & ".pdf")
            End If

        Catch ex As CascadedException
            ' A CascadedException passes through unchanged; anything else is wrapped once.
            Throw

        Catch ex As Exception
            Throw New CascadedException(ex)
        Finally
            ' The reports' engine jobs and temporary files are released, also when the export or the
            ' send throws.
            DailyReport?.Close()
            ' Each report object is released if it was created, whether or not the month's report
            ' was sent.
            DailyReport?.Dispose()
            DailyDetailsSubreportDoc?.Dispose()
            ProductDetailsSubreportDoc?.Dispose()
        End Try

    End Sub

End Module
