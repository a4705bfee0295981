Imports System
Imports System.Data.SqlClient
Imports System.Data.Linq
Imports System.Data.Linq.Mapping
Imports System.Net
Imports System.Net.Sockets
Imports System.ComponentModel
Imports System.Windows.Forms

Imports BrightIdeasSoftware
Imports Renci.SshNet
Imports RenleTro
Imports RenleTro.Threading
Imports RenleTro.RFID.Impinj.LLRP
Imports RenleTro.GalaxyTrack.GE
Imports RenleTro.RFID.EPCglobal

Namespace Warehouse_Inventory
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Declarations"

    'Hub config parameters
    Const PRESENT_ALL As Integer = 2

    'The database connection is saved globally, since it is used in so many different places
    Private mDB As New RFIDWarehouseDB(CreateConnectionString())

    'Store reader information
    Private mDatabaseReaders As SortedList(Of String, ReaderInfo)
    ''' <summary>
    ''' Controls keyed by reader serial number; an entry exists only after that reader's control has
    ''' raised ConnectionStatusChanged, so the double-click handler can start or stop only readers
    ''' that have reported at least once.
    ''' </summary>
    Private mManagers As SortedList(Of String, LLRPControl)
    ''' <summary>
    ''' Row models for ReaderListView, keyed by serial number with the same keys as
    ''' mDatabaseReaders; rows are changed in place and the list is redrawn with BuildList rather
    ''' than rebound.
    ''' </summary>
    Private mDisplayedReaders As SortedList(Of String, ReaderDisplay)

    'UI Variables
    Private mTagManager As TagManager
    ''' <summary>
    ''' Created in OnLoad from the database readers and the tag manager's data queue; stays Nothing
    ''' if OnLoad stops because the database is missing.
    ''' </summary>
    Private mReaderManager As ReaderManager

#End Region

#Region "Constructors and Destructors"

    ''' <summary>
    ''' The field initializer for mDB runs after MyBase.New and before InitializeComponent, so
    ''' CreateConnectionString must not touch any control.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Starts from the stored connection setting, then forces a 30 second connect timeout and
    ''' replaces the data source with this computer's name, so whatever server the setting names,
    ''' the database is always looked for on the local machine.
    ''' </summary>
    Private Function CreateConnectionString() As String
        Dim LocBuilder As System.Data.SqlClient.SqlConnectionStringBuilder

        'Create the connection string
        LocBuilder = New System.Data.SqlClient.SqlConnectionStringBuilder(My.Settings.LocalDbConnectionString)
        LocBuilder.ConnectTimeout = 30
        LocBuilder.DataSource = My.Computer.Name

        'Return the connection string
        Return LocBuilder.ToString
    End Function


    ''' <summary>
    ''' Steps run in a fixed order: create and check the database, start the tag manager, load
    ''' readers with their antennas, build the display rows, create and start the reader manager
    ''' with the tag manager's queue, then bind the reader list.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        Dim LocReaderDisplay As ReaderDisplay

        ' The base call raises the Load event before any of the setup below.
        MyBase.OnLoad(e)

        'Create the database tool
        DB.DatabaseTools.CreateDatabase()

        'Make sure the database exists
        If mDB.DatabaseExists() = False Then
            ' Returning here leaves the lists, managers and reader list unset, so the form stays
            ' open with nothing shown.
            Collaboration.ErrorMessage("The database doesn't exist. Please create the database and try again")
            Exit Sub
        End If

        'Create a new tag manager
        mTagManager = New TagManager()
        ' Started before the reader manager is built, because its mDataQueue is handed to that
        ' manager below.
        mTagManager.Start()

        'Create the local data structures
        mDatabaseReaders = New SortedList(Of String, ReaderInfo)
        ' The lists are keyed by serial number, and SortedList.Add throws on a repeated key, so
        ' two database readers with the same serial number stop the load.
        mManagers = New SortedList(Of String, LLRPControl)
        mDisplayedReaders = New SortedList(Of String, ReaderDisplay)

        'Get the list of readers from the database and populate the sorted lists (databasereaders and displayed readers)
        Dim LocLoadOptions As DataLoadOptions

        'Add parameters to the query
        LocLoadOptions = New DataLoadOptions
        ' LoadWith fetches each reader's AntennaConfigs in the same query, and LINQ to SQL accepts
        ' LoadOptions only before the context runs its first query, so this must stay ahead of the
        ' loop over mDB.Readers.
        LocLoadOptions.LoadWith(Of ReaderInfo)(Function(Reader) Reader.AntennaConfigs)
        mDB.LoadOptions = LocLoadOptions

        'Get all the current readers from the database
        For Each LocReaderInfo As ReaderInfo In mDB.Readers
            'Add the reader to the list of database readers
            mDatabaseReaders.Add(LocReaderInfo.SerialNumber, LocReaderInfo)

            'Add the reader to the display's list of readers
            LocReaderDisplay = New ReaderDisplay(LocReaderInfo.ReaderName, LocReaderInfo.IPAddress, LocReaderInfo.SerialNumber, LocReaderInfo.Enabled)

            'Add all the antennas to the reader display information
            For Each LocAntConfig As AntennaConfig In LocReaderInfo.AntennaConfigs
                ' AddAntenna overwrites an antenna number it already holds, so a repeated antenna
                ' number keeps only its last config.
                LocReaderDisplay.AddAntenna(LocAntConfig.AntennaNumber, LocAntConfig.LocationName, LocAntConfig.TxPower_dBm, LocAntConfig.RxSens_dBm)
            Next

            'Add the reader to the list
            mDisplayedReaders.Add(LocReaderInfo.SerialNumber, LocReaderDisplay)
        Next

        'Create the reader manager with the list of database readers and the thread manager to use
        mReaderManager = New ReaderManager(mDatabaseReaders, mTagManager.mDataQueue)

        'Attach all the necessary events from readermanager to the form
        AddHandler mReaderManager.ConnectionStatusChanged, AddressOf ConnectionStatusChanged
        ' These events can be raised off the UI thread; each handler marshals itself onto the UI
        ' thread before touching the lists or views.
        AddHandler mReaderManager.TagsRead, AddressOf TagDataReceived

        'Start the reader manager
        mReaderManager.Start()

        'Setup the UI which includes the object list views
        ReaderListView.SetObjects(mDisplayedReaders.Values)
    End Sub

    ''' <summary>
    ''' After the base handling, waits up to 30000 ms (30 s) for the reader manager and tag manager
    ''' threads to stop.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(ByVal e As System.Windows.Forms.FormClosingEventArgs)

        'Call the inherited close event
        MyBase.OnFormClosing(e)

        'Stop all the threads
        ThreadManager.ShutdownThreads(30000, mReaderManager, mTagManager)
    End Sub

#End Region

#Region "Reader Management Events"

    'Added to the UI to monitor if this event is saying whether or not the reader HAS been connected or not.
    Private Sub ConnectionStatusChanged(ByVal Control As LLRPControl, ByVal State As Boolean)
        ' Copies the connection state, license, antenna count and hub configs from the control
        ' onto the matching display row.
        Dim LocDisplay As ReaderDisplay

        'Check to see if we need to invoke
        If Me.InvokeRequired Then
            ' BeginInvoke queues the same call on the UI thread and returns at once; when it runs
            ' there, InvokeRequired is False and the body runs.
            Me.BeginInvoke(New ReaderManager.ConnectionStatusChangedDelegate(AddressOf ConnectionStatusChanged), Control, State)
            Exit Sub
        End If

        'Find the connected state
        If mDisplayedReaders.ContainsKey(Control.SerialNumber) Then
            ' Only readers loaded from the database have rows; a control with any other serial
            ' number changes nothing in the display.
            LocDisplay = mDisplayedReaders(Control.SerialNumber)
            ' The indexer adds or replaces, so repeated status changes keep one control per serial
            ' number.
            mManagers(Control.SerialNumber) = Control
            LocDisplay.State = State
            ' CInt of a Boolean gives -1 for True and 0 for False, the two values FormatCell shows
            ' as licensed and not licensed; the initial value 1 shows as unknown.
            LocDisplay.License = CInt(Control.IsLicenseValid)
            LocDisplay.MaxAnt = Control.NumAntennas
            ' TryGetValue on a property passes it by copy-in/copy-out, so a hub number missing
            ' from the config sets that hub back to Nothing. Only hub numbers 1 to 4 are shown.
            Control.ReaderConfig.HubConfigurations.TryGetValue(1, LocDisplay.Hub1)
            Control.ReaderConfig.HubConfigurations.TryGetValue(2, LocDisplay.Hub2)
            Control.ReaderConfig.HubConfigurations.TryGetValue(3, LocDisplay.Hub3)
            Control.ReaderConfig.HubConfigurations.TryGetValue(4, LocDisplay.Hub4)
            ' Redraws every row, which calls ReaderListView_FormatCell again for each cell.
            ReaderListView.BuildList()
        End If

        ' This check runs for every control, including one whose serial number has no display row.
        If Control.IsLicenseValid Then
            Control.GetCapabilities(PRESENT_ALL)
        End If

    End Sub

    ''' <summary>
    ''' Only moves the call to the UI thread; once there, the body does nothing.
    ''' </summary>
    Private Sub ReaderStatusChanged(ByVal Control As LLRPControl, ByVal CtrlState As LLRPControl.CtrlState)

        'Check to see if we need to invoke
        If Me.InvokeRequired Then
            Me.BeginInvoke(New LLRPControl.StatusChangeDelegate(AddressOf ReaderStatusChanged), Control, CtrlState)
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Records the newest EPC seen on each antenna of the reporting reader and redraws the antenna
    ''' list when one changes.
    ''' </summary>
    Private Sub TagDataReceived(ByVal SerialNumber As String, ByVal Tags As List(Of TagActivity))
        Dim rdrc As ReaderDisplay, NewTag As GalaxyTrack.GE.TagObservation

        'Check to see if we need to invoke
        If Me.InvokeRequired Then
            Me.BeginInvoke(New ReaderManager.TagsReadDelegate(AddressOf TagDataReceived), SerialNumber, Tags)
            Exit Sub
        End If

        'Get the reader display for the reader that sent the tags
        mDisplayedReaders.TryGetValue(SerialNumber, rdrc)
        ' Tags from a serial number with no display row are dropped.
        If rdrc Is Nothing Then
            Exit Sub
        End If

        'Update the last tag read on each antenna from the tag data
        For Each Tag As TagActivity In Tags
            ' Now is read when the UI thread handles the batch, not when the tag was read. Only
            ' the observation's Antenna and EPCData are used below.
            NewTag = New GalaxyTrack.GE.TagObservation(Now, Tag.EPCTag.ToString(), Tag.ReaderNumber, Tag.Antenna, Tag.RSSI, Tag.LocationId, GalaxyTrack.GE.TagObservation.ObservationType.Visibility)

            'Display the tag information in the object listview.
            If rdrc.UpdateLastTagRead(NewTag.Antenna, NewTag.EPCData) = True Then
                ' Runs once per changed antenna, so one batch can redraw several times; it redraws
                ' whichever reader's antennas are currently bound.
                AntennaListView.BuildList()
            End If
        Next
    End Sub

#End Region

    ''' <summary>
    ''' Sets the text and colours of one cell; every case in ReaderListView_FormatCell goes through
    ''' it.
    ''' </summary>
    Private Shared Sub SafelyFormat(ByVal subItem As OLVListSubItem, ByVal text As String, ByVal cellTextColor As Color, ByVal cellFillColor As Color)

        'Set the parameters for each cell
        subItem.Text = text
        subItem.ForeColor = cellTextColor
        subItem.BackColor = cellFillColor

    End Sub

    ''' <summary>
    ''' Called for each cell as the list draws. It picks the text and colours by column, and any
    ''' column not listed keeps its default text and colours.
    ''' </summary>
    Private Sub ReaderListView_FormatCell(ByVal sender As Object, ByVal e As BrightIdeasSoftware.FormatCellEventArgs) Handles ReaderListView.FormatCell
        Dim display As ReaderDisplay

        'Get the readerdisplay class
        display = CType(e.Model, ReaderDisplay)

        'Declare and assign the fill color
        Select Case e.ColumnIndex
            ' Green means enabled in the database and red means disabled.
            Case EnabledColumn.Index
                If display.Enabled Then
                    SafelyFormat(e.SubItem, "Enabled", Color.Black, Color.LightGreen)
                Else
                    SafelyFormat(e.SubItem, "Disabled", Color.White, Color.Red)
                End If

            Case LicenseColumn.Index
                Select Case display.License
                    ' -1 is CInt(True), set by ConnectionStatusChanged when the license is valid.
                    Case -1
                        SafelyFormat(e.SubItem, "<licensed>", Color.Black, Color.LightGreen)
                    Case 0
                        SafelyFormat(e.SubItem, "<not licensed>", Color.White, Color.Red)
                    Case Else
                        ' Covers the initial value 1, before any connection status has arrived.
                        SafelyFormat(e.SubItem, "<unknown>", Color.Black, Color.Yellow)
                End Select

            Case StateColumn.Index
                If display.State Then
                    SafelyFormat(e.SubItem, "Connected", Color.Black, Color.LightGreen)
                Else
                    SafelyFormat(e.SubItem, "Not Connected", Color.White, Color.Red)
                End If

            Case MaxAntennasColumn.Index
                ' MaxAnt stays 0 until a connection status reports the antenna count, and 0 is
                ' shown as a dash.
                If display.MaxAnt = 0 Then
                    SafelyFormat(e.SubItem, "-", Color.Black, Color.White)
                Else
                    SafelyFormat(e.SubItem, display.MaxAnt.ToString(), Color.Black, Color.White)
                End If

            Case Hub1Column.Index
                ' Nothing when the reader's config had no hub with number 1, or before any status
                ' arrived.
                If display.Hub1 Is Nothing Then
                    SafelyFormat(e.SubItem, "", Color.Black, Color.White)
                Else
                    ' A connected hub with a fault shows the fault's enum name on yellow. A
                    ' connection value not listed here leaves the cell as it was.
                    Select Case display.Hub1.Connected
                        Case ImpinjHubConnectedType.Connected
                            If display.Hub1.Fault <> ImpinjHubFaultType.No_Fault Then
                                SafelyFormat(e.SubItem, display.Hub1.Fault.ToString(), Color.Black, Color.Yellow)
                            Else
                                SafelyFormat(e.SubItem, "Connected", Color.Black, Color.LightGreen)
                            End If
                        Case ImpinjHubConnectedType.Disconnected
                            SafelyFormat(e.SubItem, "Not Connected", Color.White, Color.Red)
                        Case ImpinjHubConnectedType.Unknown
                            SafelyFormat(e.SubItem, "N/A", Color.Black, Color.LightGray)
                    End Select
                End If

            ' Same rules as Hub1, for hub number 2.
            Case Hub2Column.Index
                If display.Hub2 Is Nothing Then
                    SafelyFormat(e.SubItem, "", Color.Black, Color.White)
                Else
                    Select Case display.Hub2.Connected
                        Case ImpinjHubConnectedType.Connected
                            If display.Hub2.Fault <> ImpinjHubFaultType.No_Fault Then
                                SafelyFormat(e.SubItem, display.Hub2.Fault.ToString(), Color.Black, Color.Yellow)
                            Else
                                SafelyFormat(e.SubItem, "Connected", Color.Black, Color.LightGreen)
                            End If
                        Case ImpinjHubConnectedType.Disconnected
                            SafelyFormat(e.SubItem, "Not Connected", Color.White, Color.Red)
                        Case ImpinjHubConnectedType.Unknown
                            SafelyFormat(e.SubItem, "N/A", Color.Black, Color.LightGray)
                    End Select
                End If

            ' Same rules as Hub1, for hub number 3.
            Case Hub3Column.Index
                If display.Hub3 Is Nothing Then
                    SafelyFormat(e.SubItem, "", Color.Black, Color.White)
                Else
                    Select Case display.Hub3.Connected
                        Case ImpinjHubConnectedType.Connected
                            If display.Hub3.Fault <> ImpinjHubFaultType.No_Fault Then
                                SafelyFormat(e.SubItem, display.Hub3.Fault.ToString(), Color.Black, Color.Yellow)
                            Else
                                SafelyFormat(e.SubItem, "Connected", Color.Black, Color.LightGreen)
                            End If
                        Case ImpinjHubConnectedType.Disconnected
                            SafelyFormat(e.SubItem, "Not Connected", Color.White, Color.Red)
                        Case ImpinjHubConnectedType.Unknown
                            SafelyFormat(e.SubItem, "N/A", Color.Black, Color.LightGray)
                    End Select
                End If

            ' Same rules as Hub1, for hub number 4.
            Case Hub4Column.Index
                If display.Hub4 Is Nothing Then
                    SafelyFormat(e.SubItem, "", Color.Black, Color.White)
                Else
                    Select Case display.Hub4.Connected
                        Case ImpinjHubConnectedType.Connected
                            If display.Hub4.Fault <> ImpinjHubFaultType.No_Fault Then
                                SafelyFormat(e.SubItem, display.Hub4.Fault.ToString(), Color.Black, Color.Yellow)
                            Else
                                SafelyFormat(e.SubItem, "Connected", Color.Black, Color.LightGreen)
                            End If
                        Case ImpinjHubConnectedType.Disconnected
                            SafelyFormat(e.SubItem, "Not Connected", Color.White, Color.Red)
                        Case ImpinjHubConnectedType.Unknown
                            SafelyFormat(e.SubItem, "N/A", Color.Black, Color.LightGray)
                    End Select
                End If
        End Select
    End Sub

    ''' <summary>
    ''' For the hub columns only, shows the two enum names joined by a space, for example "Connected
    ''' No_Fault". Other columns, and hubs that are Nothing, keep the default tooltip.
    ''' </summary>
    Private Sub ReaderListView_ToolTipShowing(ByVal sender As Object, ByVal e As BrightIdeasSoftware.ToolTipShowingEventArgs) Handles ReaderListView.ToolTipShowing
        Dim rdr As ReaderDisplay

        rdr = CType(e.Model, ReaderDisplay)
        Select Case e.ColumnIndex
            Case Hub1Column.Index
                If rdr.Hub1 IsNot Nothing Then
                    e.Text = String.Format("{0} {1}", rdr.Hub1.Connected.ToString(), rdr.Hub1.Fault.ToString())
                End If
            Case Hub2Column.Index
                If rdr.Hub2 IsNot Nothing Then
                    e.Text = String.Format("{0} {1}", rdr.Hub2.Connected.ToString(), rdr.Hub2.Fault.ToString())
                End If
            Case Hub3Column.Index
                If rdr.Hub3 IsNot Nothing Then
                    e.Text = String.Format("{0} {1}", rdr.Hub3.Connected.ToString(), rdr.Hub3.Fault.ToString())
                End If
            Case Hub4Column.Index
                If rdr.Hub4 IsNot Nothing Then
                    e.Text = String.Format("{0} {1}", rdr.Hub4.Connected.ToString(), rdr.Hub4.Fault.ToString())
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Rebinds the antenna list to a fresh list from Antennas. The items are the reader's own
    ''' AntennaDisplay objects, so later last-tag changes show after BuildList.
    ''' </summary>
    Private Sub ReaderListView_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ReaderListView.SelectedIndexChanged
        Dim rdrc As ReaderDisplay

        'Show the antennas of the selected reader
        If ReaderListView.SelectedObject IsNot Nothing Then
            rdrc = CType(ReaderListView.SelectedObject, ReaderDisplay)
            AntennaListView.SetObjects(rdrc.Antennas)
        Else
            AntennaListView.ClearObjects()
        End If
    End Sub

    ''' <summary>
    ''' Opens the edit dialog for the selected reader, then reloads that reader from the database,
    ''' updates its row and starts or stops its control to match the Enabled flag.
    ''' </summary>
    Private Sub ReaderListView_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles ReaderListView.DoubleClick
        'Use the object listview and find the current reader
        If ReaderListView.SelectedObject Is Nothing Then
            Exit Sub
        End If

        Dim rdr As ReaderInfo
        Dim SerialNumber As String
        Dim rdrc As ReaderDisplay = CType(ReaderListView.SelectedObject, ReaderDisplay)

        SerialNumber = rdrc.SerialNumber
        ' rdr stays Nothing when the serial number is not among the database readers, and the
        ' method then stops.
        mDatabaseReaders.TryGetValue(SerialNumber, rdr)
        If rdr Is Nothing Then
            Exit Sub
        End If

        'Edit the reader and reload it from the database
        Using dlg As New frmEditReader(SerialNumber)
            If dlg.ShowDialog() = DialogResult.OK Then
                ' OverwriteCurrentValues replaces the context's cached reader values with what is
                ' now stored, so the edits saved by the dialog are seen.
                mDB.Refresh(RefreshMode.OverwriteCurrentValues, mDB.Readers)
                ' First throws if no stored reader has the dialog's serial number. The result is
                ' stored under the key the reader had before editing.
                mDatabaseReaders(SerialNumber) = (From Reader In mDB.Readers Where Reader.SerialNumber = dlg.RdrInfo.SerialNumber Select Reader).First()
                rdr = mDatabaseReaders(SerialNumber)

                'Update the display
                rdrc.ReaderName = rdr.ReaderName
                rdrc.SerialNumber = rdr.SerialNumber
                rdrc.IPAddress = rdr.IPAddress
                rdrc.Enabled = rdr.Enabled
                ReaderListView.BuildList()

                'Start or stop the reader control
                If mManagers.ContainsKey(SerialNumber) Then
                    ' Enabled and not running: start. Disabled: shut down, waiting up to 30000 ms.
                    ' Enabled and already running: nothing.
                    If Not mManagers(SerialNumber).IsRunning AndAlso rdr.Enabled Then
                        mManagers(SerialNumber).Start()
                    ElseIf Not rdr.Enabled Then
                        mManagers(SerialNumber).ShutdownWithWait(30000)
                    End If
                End If
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Row model for ReaderListView. Name, address, serial number and Enabled come from the
    ''' database, the rest from ConnectionStatusChanged.
    ''' </summary>
    Public Class ReaderDisplay
        Public Property ReaderName As String
        Public Property SerialNumber As String
        Public Property IPAddress As String
        Public Property Enabled As Boolean
        Public Property State As Boolean
        ''' <summary>
        ''' 1 is neither -1 nor 0, so the license shows as unknown until a status arrives; MaxAnt 0
        ''' shows as a dash.
        ''' </summary>
        Public Property License As Integer = 1
        Public Property MaxAnt As Integer = 0
        ''' <summary>
        ''' Hub1 to Hub4 hold the configs for hub numbers 1 to 4, or Nothing when absent.
        ''' </summary>
        Public Property Hub1 As ImpinjHubConfiguration
        Public Property Hub2 As ImpinjHubConfiguration
        Public Property Hub3 As ImpinjHubConfiguration
        Public Property Hub4 As ImpinjHubConfiguration
        ''' <summary>
        ''' Parameterless constructor; all properties keep their defaults.
        ''' </summary>
        Public Sub New()

        End Sub

        Public Sub New(ByVal Name As String, ByVal IPAddress As String, ByVal SerialNumber As String, ByVal Enabled As Boolean)
            Me.ReaderName = Name
            Me.SerialNumber = SerialNumber
            Me.IPAddress = IPAddress
            Me.Enabled = Enabled
        End Sub

        ''' <summary>
        ''' Keyed by antenna number. Updating an existing antenna changes its settings but keeps its
        ''' LastTag.
        ''' </summary>
        Public Sub AddAntenna(ByVal AntNum As Integer, ByVal LocationName As String, ByVal TxPower As Double, ByVal RxSens As Integer)

            'Update the antenna if it exists, otherwise add it
            If mAntList.ContainsKey(AntNum) = True Then
                mAntList(AntNum).LocationName = LocationName
                mAntList(AntNum).TxPower_dBm = TxPower
                mAntList(AntNum).RxSens_dBm = RxSens
            Else
                mAntList.Add(AntNum, New AntennaDisplay(AntNum, LocationName, TxPower, RxSens))
            End If
        End Sub

        ''' <summary>Updates the last tag read on an antenna, returns true if the tag changed</summary>
        Public Function UpdateLastTagRead(ByVal Antenna As Integer, ByVal LastTag As String) As Boolean

            'Given an antenna, set it's last tag read
            If mAntList.ContainsKey(Antenna) = True Then
                ' Antenna numbers not added through AddAntenna return False, so their reads are
                ' ignored. VB string equality treats Nothing and an empty string as equal.
                If (mAntList(Antenna).LastTag = LastTag) = False Then
                    mAntList(Antenna).LastTag = LastTag
                    Return True
                End If
            End If

            'No change, return false
            Return False
        End Function

        ''' <summary>
        ''' Returns a new list on every call, ordered by antenna number, holding the same
        ''' AntennaDisplay objects as the internal list.
        ''' </summary>
        Public ReadOnly Property Antennas As List(Of AntennaDisplay)
            Get
                ' mAntList is created where it is declared, so in the shown code only the Count
                ' test decides; no antennas gives an empty list.
                If mAntList Is Nothing OrElse mAntList.Count = 0 Then
                    Return New List(Of AntennaDisplay)
                Else
                    Return mAntList.Values.ToList
                End If
            End Get
        End Property

        ''' <summary>Sorted list of all the antennas associated with this reader</summary>
        Private mAntList As New SortedList(Of Integer, AntennaDisplay)
    End Class

    ''' <summary>
    ''' Row model for AntennaListView; LastTag is Nothing until UpdateLastTagRead sets it.
    ''' </summary>
    Public Class AntennaDisplay
        Public Sub New()

        End Sub

        ''' <summary>
        ''' LastTag is not set here.
        ''' </summary>
        Public Sub New(ByVal AntennNum As Integer, ByVal LocationName As String, ByVal TxPower As Double, ByVal RxSens As Integer)
            Me.AntennaNumber = AntennNum
            Me.TxPower_dBm = TxPower
            Me.RxSens_dBm = RxSens
            Me.LocationName = LocationName
        End Sub

        Property AntennaNumber As Integer
        Property TxPower_dBm As Double
        Property RxSens_dBm As Integer
        Property LocationName As String
        Property LastTag As String
    End Class

#Region "Right Click Menu"

    ''' <summary>
    ''' A right-click on empty space, where there is no model, leaves e.MenuStrip unset.
    ''' </summary>
    Private Sub ReaderListView_CellRightClick(ByVal sender As Object, ByVal e As BrightIdeasSoftware.CellRightClickEventArgs) Handles ReaderListView.CellRightClick

        If e.Model IsNot Nothing Then
            e.MenuStrip = GetContextMenuForRow(e.Model, e.Column)
        End If

    End Sub

    ''' <summary>
    ''' Item 0 is enabled only for readers reporting 4 antennas and item 1 only for 32; any other
    ''' count, including 0 before connection, disables both. The same menu strip is returned for
    ''' every row.
    ''' </summary>
    Private Function GetContextMenuForRow(ByVal Display As Object, ByVal Column As BrightIdeasSoftware.OLVColumn) As System.Windows.Forms.ContextMenuStrip
        Dim RdrDisp As ReaderDisplay = CType(Display, ReaderDisplay)

        If RdrDisp.MaxAnt = 4 Then
            Me.ReaderContextMenu.Items(0).Enabled = True
            Me.ReaderContextMenu.Items(1).Enabled = False
        ElseIf RdrDisp.MaxAnt = 32 Then
            Me.ReaderContextMenu.Items(0).Enabled = False
            Me.ReaderContextMenu.Items(1).Enabled = True
        Else
            Me.ReaderContextMenu.Items(0).Enabled = False
            Me.ReaderContextMenu.Items(1).Enabled = False
        End If

        ' The normal right-click menu of ObjectListView.
        Return Me.ReaderContextMenu
    End Function

    ''' <summary>
    ''' Acts on ReaderListView.SelectedObject, not on the row passed to the menu, and reaches the
    ''' reader over SSH on port 22 at its stored IP address.
    ''' </summary>
    Private Sub EnableHubMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EnableHubMenuItem.Click
        Dim rdrc As ReaderDisplay

        'Get the readerdisplay
        rdrc = TryCast(ReaderListView.SelectedObject, frmMain.ReaderDisplay)
        If rdrc IsNot Nothing Then
            'Enable the hubs on the reader
            Try
                ' Using disposes the client even when Connect or RunCommand throws.
                Using Client As New SshClient(rdrc.IPAddress, 22, "<username>", "<password>")
                    Client.Connect()
                    ' The hub change is sent first and the apply command second.
                    Client.RunCommand("<enable hubs command>")
                    Client.RunCommand("<apply command>")
                    Client.Disconnect()
                    Client.Dispose()
                End Using
            Catch ex As Exception
                ' An offline reader or a refused login is reported, not left to end the program.
                Collaboration.ErrorMessage(ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Same steps as EnableHubMenuItem_Click, with the disable command sent before the apply
    ''' command.
    ''' </summary>
    Private Sub DisableHubMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DisableHubMenuItem.Click
        Dim rdrc As ReaderDisplay

        'Get the readerdisplay
        rdrc = TryCast(ReaderListView.SelectedObject, frmMain.ReaderDisplay)
        If rdrc IsNot Nothing Then
            'Disable the hubs on the reader
            Try
                Using Client As New SshClient(rdrc.IPAddress, 22, "<username>", "<password>")
                    Client.Connect()
                    Client.RunCommand("<disable hubs command>")
                    Client.RunCommand("<apply command>")
                    Client.Disconnect()
                    Client.Dispose()
                End Using
            Catch ex As Exception
                ' Connection and command failures are shown as a message instead of escaping the
                ' click handler.
                Collaboration.ErrorMessage(ex.Message)
            End Try
        End If
    End Sub

#End Region

End Class
End Namespace
