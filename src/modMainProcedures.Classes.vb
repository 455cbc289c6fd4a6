' Holds three unrelated pieces of supporting code. The first is a per-product stock record that
' adds pending increases to the levels it was created with and writes the result as a log row. The
' second is a picking slip that loads one order's items from a stored procedure into a DataSet.
' The third is the settings object, kept as XML in the application data folder. Each successful
' save copies settings.xml to settings_backup.xml, and a failed load of settings.xml falls back to
' that backup and copies it back over the main file.
Imports Valtatia.Logging
Imports Microsoft.Win32
Imports PlantControlSystem.Service
Imports PlantControlSystem.Service.DataContracts
Imports PlantControlSystem.Service.SystemSettings
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports System.IO.Path
Imports System.Drawing.Design

Partial Public Module modMainProcedures

    ''' <summary>
    ''' Pairs a product's stock level as read with increases gathered during processing; the current
    ''' values are fixed at construction, and only the increase properties change, through AddStock
    ''' or direct assignment.
    ''' </summary>
    Private Class UpdatedProduct
        Public ReadOnly Property ProductCode As String
        Public ReadOnly Property Active As Boolean
        Public ReadOnly Property CurrentLevelCount As Decimal
        Public ReadOnly Property CurrentLevelWeight As Decimal
        Public Property IncreaseLevelCount As Decimal
        Public Property IncreaseLevelWeight As Decimal
        Public ReadOnly Property NewLevelCount As Decimal
            Get
                Return CurrentLevelCount + IncreaseLevelCount
            End Get
        End Property
        Public ReadOnly Property NewLevelWeight As Decimal
            Get
                Return CurrentLevelWeight + IncreaseLevelWeight
            End Get
        End Property

        ''' <summary>
        ''' True when either increase is non-zero, so increases that cancel out, such as AddStock(2,
        ''' 0) followed by AddStock(-2, 0), leave the product not dirty.
        ''' </summary>
        Public ReadOnly Property Dirty As Boolean
            Get
                Return IncreaseLevelCount <> 0 OrElse IncreaseLevelWeight <> 0
            End Get
        End Property
        Public Sub New(strProductCode As String, blnActive As Boolean, decCurrentCount As Decimal, decCurrentWeight As Decimal)
            _ProductCode = strProductCode
            _Active = blnActive
            _CurrentLevelCount = decCurrentCount
            _CurrentLevelWeight = decCurrentWeight
        End Sub

        ''' <summary>
        ''' Accumulates rather than replaces: with a current count of 10, calling AddStock(3, 0)
        ''' twice gives IncreaseLevelCount 6 and NewLevelCount 16.
        ''' </summary>
        Public Sub AddStock(decCount As Decimal, decWeight As Decimal)
            IncreaseLevelCount += decCount
            IncreaseLevelWeight += decWeight
        End Sub

        ''' <summary>
        ''' Appends one row to the given table, which must already define the seven columns written
        ''' here; the new levels are computed from the properties at the moment of the call.
        ''' </summary>
        Public Sub AddLogRow(dtLog As DataTable)
            Dim drNew As DataRow
            drNew = dtLog.NewRow
            drNew("ProductCode") = ProductCode
            drNew("OrigCount") = CurrentLevelCount
            drNew("OrigWeight") = CurrentLevelWeight
            drNew("AddCount") = IncreaseLevelCount
            drNew("AddWeight") = IncreaseLevelWeight
            drNew("NewCount") = NewLevelCount
            drNew("NewWeight") = NewLevelWeight
            dtLog.Rows.Add(drNew)
        End Sub

    End Class

End Module

''' <summary>
''' Loads the items of one order when constructed and exposes them through Dataset as a table named
''' Items.
''' </summary>
Public Class PickingSlip
    Private m_dsItems As New DataSet

    Public ReadOnly Property Dataset As DataSet
        Get
            Return m_dsItems
        End Get
    End Property

    Public Sub New(lngOrderID As Long)

        ' Exceptions already of the cascaded type are rethrown unchanged so they are not wrapped
        ' twice; any other failure is wrapped once.
        Try
            Using conSQL As New SqlClient.SqlConnection(Config.SQLConnectionSMS)
                conSQL.Open()

                Using cmdSQL As New SqlClient.SqlCommand("FillPickingSlip", conSQL)

                    cmdSQL.CommandType = CommandType.StoredProcedure
                    cmdSQL.Parameters.Add(New SqlClient.SqlParameter("@OrderID", SqlDbType.Int)).Value = lngOrderID

                    ' The connection is opened before filling, so the adapter leaves it open and
                    ' the explicit Close and the Using block release it.
                    Using daFiller As New SqlClient.SqlDataAdapter(cmdSQL)
                        daFiller.Fill(Me.m_dsItems, "Items")
                    End Using

                End Using

                conSQL.Close()
            End Using

        Catch ex As CascadedException
            Throw
        Catch ex As Exception
            Throw New CascadedException(ex)
        End Try

    End Sub

End Class

''' <summary>
''' Serialized with XmlSerializer under a Settings root element, so the public properties and their
''' defaults define the file layout; the Description and Editor attributes describe the properties
''' for design-time editors.
''' </summary>
<Serializable(), XmlRoot("Settings")>
Public Class clsSettings

    ''' <summary>
    ''' Gets or sets the SQL connection string for the Plant Control System database.
    ''' </summary>
    <Description("Connection string used to connect to the Plant Control System database. All other configurations are loaded from there")>
    <Editor(GetType(UIConnectionStringEditor), GetType(UITypeEditor))>
    Public Property SQLConnectionPCS As String = String.Empty

    <Description("How much logging to do.")>
    Public Property LogLevel As LogLevel = LogLevel.Standard

    ''' <summary>
    ''' Gets or sets where we will look for plugins.
    ''' </summary>
    <Description("Where the plugin DLLs are stored.")>
    Public Property PluginsPath As String = String.Empty

    <Description("Where to find the Bartender executable.")>
    <Editor(GetType(UIBartenderPathEditor), GetType(UITypeEditor))>
    Public Property BartenderPath As String = "C:\Program Files\Seagull\BarTender\7.76\Bartend.exe"

    ''' <summary>
    ''' Saves the curent settings to an XML file.
    ''' </summary>
    Public Sub SaveSettings()
        ' Writes to settings.xml in the application data folder, creating the folder first if it
        ' is missing.
        Dim strFilePath As String = IO.Path.Combine(ApplicationDataFolder, "settings.xml")
        Dim fiSettingsFile As New IO.FileInfo(strFilePath)

        If Not fiSettingsFile.Directory.Exists Then
            fiSettingsFile.Directory.Create()
        End If
        Try
            ' FileMode.Create overwrites any existing file; because the backup copy below runs
            ' only after the write finishes, an interrupted write leaves the previous backup
            ' intact.
            Using fsSettingsFile As New IO.FileStream(fiSettingsFile.FullName, IO.FileMode.Create)
                Dim xsSerializer As New XmlSerializer(GetType(clsSettings))
                xsSerializer.Serialize(fsSettingsFile, Me)
                fsSettingsFile.Flush()
                fsSettingsFile.Close()
            End Using
            'Enable roll back to previous settings:
            IO.File.Copy(IO.Path.Combine(ApplicationDataFolder, "settings.xml"), IO.Path.Combine(ApplicationDataFolder, "settings_backup.xml"), True)
        Catch ex As Exception
            ' Save errors are logged and not rethrown, so callers get no signal that saving
            ' failed.
            Log.LogError("Error saving settings", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns settings from settings.xml; if that load throws for any reason, including a missing
    ''' or unreadable file, it loads settings_backup.xml instead. If the backup load also throws,
    ''' that exception reaches the caller.
    ''' </summary>
    Public Shared Function LoadSettings() As clsSettings
        ' Folder creation errors are swallowed here; any lasting problem resurfaces when the file
        ' is read below.
        Try
            If Not System.IO.Directory.Exists(ApplicationDataFolder) Then
                System.IO.Directory.CreateDirectory(ApplicationDataFolder)
            End If
        Catch
        End Try
        Try
            Return LoadSettings(System.IO.Path.Combine(ApplicationDataFolder, "settings.xml"))
        Catch
            Dim csSettings As clsSettings = LoadSettings(System.IO.Path.Combine(ApplicationDataFolder, "settings_backup.xml"))
            ' Restoring the main file from the backup is best effort; the backup settings are
            ' returned even if the copy fails.
            Try
                System.IO.File.Copy(System.IO.Path.Combine(ApplicationDataFolder, "settings_backup.xml"), System.IO.Path.Combine(ApplicationDataFolder, "settings.xml"), True)
            Catch
            End Try
            Return csSettings
        End Try
    End Function

    ''' <summary>
    ''' Reads one settings file; a missing file raises FileNotFoundException so the public overload
    ''' can switch to the backup.
    ''' </summary>
    Private Shared Function LoadSettings(strPath As String) As clsSettings
        Dim fiSourceFile As New System.IO.FileInfo(strPath)

        If Not fiSourceFile.Directory.Exists Then
            fiSourceFile.Directory.Create()
        End If
        If fiSourceFile.Exists Then
            Using fsSettingsFile = New System.IO.FileStream(fiSourceFile.FullName, IO.FileMode.Open)
                Dim xsSerializer As New System.Xml.Serialization.XmlSerializer(GetType(clsSettings))
                Dim csSettings As clsSettings = CType(xsSerializer.Deserialize(fsSettingsFile), clsSettings)
                fsSettingsFile.Close()
                Return csSettings
            End Using
        Else
            Throw New IO.FileNotFoundException("Settings file not found.", strPath)
        End If
    End Function

End Class
