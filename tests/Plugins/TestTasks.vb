Imports System.Data.SqlClient
Imports PlantControlSystem.Service.DataContracts

''' <summary>
''' Stamps the run into the PCS Config table (key "Stamp", default "LastStampRun"); "Fail=True"
''' makes it throw instead.
''' </summary>
<ScheduledTask("Stamp Config", "Writes the run time into the PCS Config table.")>
Public Class StampConfigTask
    Implements IScheduledTask

    ''' <summary>
    ''' Uses the IScheduledTask shape, which receives the raw connection strings, so the task opens
    ''' its own connection.
    ''' </summary>
    Public Sub RunTask(strPcsConnection As String, strSmsConnection As String, dNow As Date, dicParameters As Dictionary(Of String, String)) Implements IScheduledTask.RunTask
        ' This check comes before any database work, so a failing run leaves the Config table
        ' untouched.
        If dicParameters.ContainsKey("Fail") AndAlso CBool(dicParameters("Fail")) Then Throw New InvalidOperationException("Stamp failed on purpose")
        Dim strKey As String = If(dicParameters.ContainsKey("Stamp"), dicParameters("Stamp"), "LastStampRun")
        Using scConnection As New SqlConnection(strPcsConnection)
            scConnection.Open()
            ' Deleting and then inserting in one batch replaces any earlier stamp, keeping one row
            ' per key.
            Using scComm As New SqlCommand("DELETE FROM [Config] WHERE [fldConfigKey] = @Key; INSERT INTO [Config] ([fldConfigKey], [fldConfigValue]) VALUES (@Key, @Value)", scConnection)
                scComm.Parameters.AddWithValue("@Key", strKey)
                ' The sortable "s" format gives text that does not depend on culture, which the
                ' debug-screen test compares as a string.
                scComm.Parameters.AddWithValue("@Value", dNow.ToString("s"))
                scComm.ExecuteNonQuery()
            End Using
        End Using
    End Sub
End Class

''' <summary>
''' Prints the label named by the PCS Config value "LabelFile" through BarTender and records the
''' print in the SMS Config table; without a label file it logs an error and prints nothing.
''' </summary>
<ScheduledTask("Print Labels", "Prints pallet labels.")>
<ScheduledTask2Param("Quantity", GetType(Integer), Required:=True, Category:="Printing", Description:="Number of labels")>
<ScheduledTask2Param("Batch", GetType(String), Category:="Printing", Description:="Batch printed on the label")>
Public Class PrintLabelsTask
    Implements IScheduledTask2

    ''' <summary>
    ''' These services come in through the constructor, so the IScheduledTask2 shape gets
    ''' configuration, printing and logging without handling connection strings.
    ''' </summary>
    Private ReadOnly m_pcsConfig As IPluginConfigService
    Private ReadOnly m_pbtBarTender As IPluginBarTenderService
    Private ReadOnly m_plsLogger As IPluginLoggerService

    Public Sub New(pcsConfig As IPluginConfigService, pbtBarTender As IPluginBarTenderService, plsLogger As IPluginLoggerService)
        m_pcsConfig = pcsConfig
        m_pbtBarTender = pbtBarTender
        m_plsLogger = plsLogger
    End Sub

    Public Function RunTaskAsync(dNow As Date, dicParameters As Dictionary(Of String, String), spProvider As IServiceProvider) As Task Implements IScheduledTask2.RunTaskAsync
        ' Nothing means the key is missing. That case is logged rather than thrown, so the run
        ' still returns normally.
        Dim strLabelFile As String = m_pcsConfig.PcsConfigValue("LabelFile")
        If strLabelFile Is Nothing Then
            m_plsLogger.LogError("No LabelFile in the PCS Config table")
        Else
            ' Quantity is declared Required and is read without a check, so a missing value throws
            ' KeyNotFoundException. A missing Batch is sent as an empty string.
            m_pbtBarTender.PrintWithParam(strLabelFile, CInt(dicParameters("Quantity")), "Batch", If(dicParameters.ContainsKey("Batch"), dicParameters("Batch"), String.Empty))
            m_pcsConfig.SmsConfigValue("LastLabelPrint") = dNow.ToString("s")
        End If
        ' The work is synchronous, so an already completed task is returned.
        Return Task.CompletedTask
    End Function
End Class
