Imports System.Data.Linq
Imports RenleTro.RFID.Impinj.LLRP
Imports Renci.SshNet

Namespace Warehouse_Inventory
Public Class Form1
    Private Const DefaultValue As Integer = 2
    Private db As New RFIDWarehouseDB("<connection-string>")
    Private ReadersList As SortedList(Of String, ReaderInfo)
    Private LLRPRdrsList As SortedList(Of String, LLRPControl)
    Private DisplayList As SortedList(Of String, ReaderDisplay)
    Private tmanager As TagManager
    Private rdrMgr As ReaderManager

    ''' <summary>
    ''' Our Helper class to hold the data
    ''' </summary>
    Public Class ReaderDisplay
        Public Property ReaderName As String
        Public Property SerialNumber As String
        Public Property IPAddress As String
        Public Property Enabled As Boolean
        Public Property State As Boolean
        Public Property License As Integer
        Public Property MaxAnt As Integer
        Public Property Hub1 As ImpinjHubConfiguration
        Public Property Hub2 As ImpinjHubConfiguration
        Public Property Hub3 As ImpinjHubConfiguration
        Public Property Hub4 As ImpinjHubConfiguration
        Private _Antennas As SortedList(Of Integer, AntennaDisplay)

        Public Sub New()
            License = 0
            MaxAnt = 0
            _Antennas = New SortedList(Of Integer, AntennaDisplay)
        End Sub

        Public Sub New(ByVal Name As String, ByVal IPAddress As String, ByVal SerialNumber As String, ByVal Enabled As Boolean)
            License = 0
            MaxAnt = 0
            _Antennas = New SortedList(Of Integer, AntennaDisplay)
            Me.ReaderName = Name
            Me.SerialNumber = SerialNumber
            Me.IPAddress = IPAddress
            Me.Enabled = Enabled
        End Sub

        ''' <summary>
        ''' Adds a new Antenna to this reader
        ''' </summary>
        ''' <param name="AntNum"></param>
        ''' <param name="LocationName"></param>
        ''' <param name="TxPower"></param>
        ''' <param name="RxSens"></param>
        ''' <remarks></remarks>
        Public Sub AddAntenna(ByVal AntNum As Integer, ByVal LocationName As String, ByVal TxPower As Double, ByVal RxSens As Integer)
            If _Antennas.ContainsKey(AntNum) Then
                _Antennas(AntNum).LocationName = LocationName
                _Antennas(AntNum).TxPower_dBm = TxPower
                _Antennas(AntNum).RxSens_dBm = RxSens
            Else
                _Antennas.Add(AntNum, New AntennaDisplay(AntNum, LocationName, TxPower, RxSens))
            End If
        End Sub

        ''' <summary>
        ''' Update the LastTag read value
        ''' </summary>
        ''' <param name="Antenna">Antenna Number</param>
        ''' <param name="lastTag">Last tag read from that antenna</param>
        ''' <returns>True if last tag changed, False otherwise</returns>
        ''' <remarks></remarks>
        Public Function UpdateLastTagRead(ByVal Antenna As Integer, ByVal LastTag As String) As Boolean
            If _Antennas.ContainsKey(Antenna) Then
                If _Antennas(Antenna).LastTag <> LastTag Then
                    _Antennas(Antenna).LastTag = LastTag
                    Return True
                End If
            End If
            Return False
        End Function

        ''' <summary>
        ''' Property to get the contained list of antennas
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Antennas As List(Of AntennaDisplay)
            Get
                If _Antennas Is Nothing OrElse _Antennas.Count = 0 Then
                    Return New List(Of AntennaDisplay)
                End If
                Return _Antennas.Values.ToList
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Our helper class to hold antenna info
    ''' </summary>
    Public Class AntennaDisplay
        Public Property AntennaNumber As Integer
        Public Property TxPower_dBm As Double
        Public Property RxSens_dBm As Integer
        Public Property LocationName As String
        Public Property LastTag As String

        Public Sub New()
        End Sub

        Public Sub New(ByVal AntennNum As Integer, ByVal LocationName As String, ByVal TxPower As Double, ByVal RxSens As Integer)
            AntennaNumber = AntennNum
            TxPower_dBm = TxPower
            RxSens_dBm = RxSens
            Me.LocationName = LocationName
        End Sub
    End Class

    Protected Overrides Sub OnLoad(e As System.EventArgs)
        MyBase.OnLoad(e)
        Application.DoEvents()

        If Not db.DatabaseExists Then
            Dim result As DialogResult = MessageBox.Show("Cant connect to DB")
        Else
            tmanager = New TagManager
            tmanager.Start()
            ReadersList = New SortedList(Of String, ReaderInfo)
            LLRPRdrsList = New SortedList(Of String, LLRPControl)
            DisplayList = New SortedList(Of String, ReaderDisplay)
            Dim loadOpt As New DataLoadOptions
            loadOpt.LoadWith(Of ReaderInfo)(Function(p) p.AntennaConfigs)
            db.LoadOptions = loadOpt
            For Each Rdr As ReaderInfo In db.Readers
                ReadersList.Add(Rdr.SerialNumber, Rdr)
                Dim dispReader As New ReaderDisplay(Rdr.ReaderName, Rdr.IPAddress, Rdr.SerialNumber, Rdr.Enabled)
                For Each antenna As AntennaConfig In Rdr.AntennaConfigs
                    dispReader.AddAntenna(antenna.AntennaNumber, antenna.LocationName, antenna.TxPower_dBm, antenna.RxSens_dBm)
                Next
                DisplayList.Add(Rdr.SerialNumber, dispReader)
            Next
            rdrMgr = New ReaderManager(ReadersList, tmanager.mDataQueue)
            AddHandler rdrMgr.ConnectionStatusChanged, AddressOf Connect_Status_Changed
            AddHandler rdrMgr.TagsRead, AddressOf Tags_Read
            rdrMgr.Start()
            ObjectListView1.SetObjects(DisplayList.Values)
        End If
    End Sub

    Protected Overrides Sub OnFormClosing(e As System.Windows.Forms.FormClosingEventArgs)
        MyBase.OnFormClosing(e)
        If rdrMgr IsNot Nothing Then
            Dim result = rdrMgr.ShutdownWithWait(40)
            tmanager.Shutdown()
        End If
    End Sub

#Region "Use Control Events"

    Private Sub Connect_Status_Changed(ByVal reader As LLRPControl, ByVal isConnected As Boolean)
        If Me.InvokeRequired Then
            Dim d As New ReaderManager.ConnectionStatusChangedDelegate(AddressOf Connect_Status_Changed)
            BeginInvoke(d, New Object() {reader, isConnected})
        Else
            If DisplayList.ContainsKey(reader.SerialNumber) Then
                Dim ReaderOnList As ReaderDisplay = DisplayList.Item(reader.SerialNumber)
                ReaderOnList.State = isConnected
                ReaderOnList.License = CInt(reader.IsLicenseValid)
                ReaderOnList.MaxAnt = reader.NumAntennas
                ReaderOnList.Hub1 = reader.ReaderConfig.HubConfigurations(1)
                ReaderOnList.Hub2 = reader.ReaderConfig.HubConfigurations(2)
                ReaderOnList.Hub3 = reader.ReaderConfig.HubConfigurations(3)
                ReaderOnList.Hub4 = reader.ReaderConfig.HubConfigurations(4)
                ObjectListView1.Refresh()
            End If
            If reader.IsLicenseValid Then
                reader.Start()
            End If
        End If
    End Sub

    Private Sub Control_StateChange(ByVal reader As LLRPControl, ByVal state As LLRPControl.CtrlState)
        If Me.InvokeRequired Then
            Dim d As New LLRPControl.StatusChangeDelegate(AddressOf Control_StateChange)
            BeginInvoke(d, New Object() {reader, state})
        End If
    End Sub

    Private Sub Tags_Read(ByVal readerName As String, ByVal tagData As List(Of TagActivity))
        If Me.InvokeRequired Then
            Dim d As New ReaderManager.TagsReadDelegate(AddressOf Tags_Read)
            BeginInvoke(d, New Object() {readerName, tagData})
        Else
            Dim r = DisplayList.Item(readerName)
            If r IsNot Nothing Then
                For Each t As TagActivity In tagData
                    If r.UpdateLastTagRead(t.Antenna, t.EPCTag.ToString()) Then
                        ObjectListView2.Refresh()
                    End If
                Next
            End If
        End If
    End Sub
#End Region

#Region "OLV events"

    Private Shared Sub SetColors(ByVal item As BrightIdeasSoftware.OLVListSubItem, ByVal txt As String, ByVal bgcolor As Color, ByVal fgcolor As Color)
        item.Text = txt
        item.BackColor = bgcolor
        item.ForeColor = fgcolor
    End Sub

    ''' <summary>
    ''' Event handler to change the colors of some columns based on their contents
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ObjectListView_FormatCell(ByVal sender As Object, ByVal e As BrightIdeasSoftware.FormatCellEventArgs) Handles ObjectListView1.FormatCell
        Dim rdr As ReaderDisplay = CType(e.Model, ReaderDisplay)
        Select Case e.ColumnIndex
            Case olvColEnabled.Index
                If rdr.Enabled Then
                    SetColors(e.SubItem, "Enabled", Color.White, Color.DarkGreen)
                Else
                    SetColors(e.SubItem, "Disabled", Color.Black, Color.Red)
                End If
            Case olvColLicense.Index
                Select Case rdr.License
                    Case -1
                        SetColors(e.SubItem, "Licensed", Color.White, Color.DarkGreen)
                    Case 0
                        SetColors(e.SubItem, "Unlicensed", Color.Black, Color.Red)
                    Case Else
                        SetColors(e.SubItem, "Invalid", Color.White, Color.DarkOrange)
                End Select
            Case olvColState.Index
                If rdr.State Then
                    SetColors(e.SubItem, "Online", Color.White, Color.DarkGreen)
                Else
                    SetColors(e.SubItem, "Offline", Color.Black, Color.Red)
                End If
            Case olvColMaxAntennas.Index
                If rdr.MaxAnt = 0 Then
                    SetColors(e.SubItem, "N/A", Color.White, Color.Black)
                Else
                    SetColors(e.SubItem, rdr.MaxAnt.ToString, Color.White, Color.Black)
                End If
            Case olvColHub1.Index
                If rdr.Hub1 Is Nothing Then
                    SetColors(e.SubItem, "", Color.White, Color.Black)
                Else
                    Select Case rdr.Hub1.Connected
                        Case ImpinjHubConnectedType.Connected
                            If rdr.Hub1.Fault <> ImpinjHubFaultType.No_Fault Then
                                SetColors(e.SubItem, rdr.Hub1.Fault.ToString, Color.White, Color.DarkOrange)
                            Else
                                SetColors(e.SubItem, "Connected", Color.White, Color.DarkGreen)
                            End If
                        Case ImpinjHubConnectedType.Disconnected
                            SetColors(e.SubItem, "Disconnected", Color.Black, Color.Red)
                        Case ImpinjHubConnectedType.Unknown
                            SetColors(e.SubItem, "Unknown", Color.White, Color.Gray)
                    End Select
                End If
            Case olvColHub2.Index
                If rdr.Hub2 Is Nothing Then
                    SetColors(e.SubItem, "", Color.White, Color.Black)
                Else
                    Select Case rdr.Hub2.Connected
                        Case ImpinjHubConnectedType.Connected
                            If rdr.Hub2.Fault <> ImpinjHubFaultType.No_Fault Then
                                SetColors(e.SubItem, rdr.Hub2.Fault.ToString, Color.White, Color.DarkOrange)
                            Else
                                SetColors(e.SubItem, "Connected", Color.White, Color.DarkGreen)
                            End If
                        Case ImpinjHubConnectedType.Disconnected
                            SetColors(e.SubItem, "Disconnected", Color.Black, Color.Red)
                        Case ImpinjHubConnectedType.Unknown
                            SetColors(e.SubItem, "Unknown", Color.White, Color.Gray)
                    End Select
                End If
            Case olvColHub3.Index
                If rdr.Hub3 Is Nothing Then
                    SetColors(e.SubItem, "", Color.White, Color.Black)
                Else
                    Select Case rdr.Hub3.Connected
                        Case ImpinjHubConnectedType.Connected
                            If rdr.Hub3.Fault <> ImpinjHubFaultType.No_Fault Then
                                SetColors(e.SubItem, rdr.Hub3.Fault.ToString, Color.White, Color.DarkOrange)
                            Else
                                SetColors(e.SubItem, "Connected", Color.White, Color.DarkGreen)
                            End If
                        Case ImpinjHubConnectedType.Disconnected
                            SetColors(e.SubItem, "Disconnected", Color.Black, Color.Red)
                        Case ImpinjHubConnectedType.Unknown
                            SetColors(e.SubItem, "Unknown", Color.White, Color.Gray)
                    End Select
                End If
            Case olvColHub4.Index
                If rdr.Hub4 Is Nothing Then
                    SetColors(e.SubItem, "", Color.White, Color.Black)
                Else
                    Select Case rdr.Hub4.Connected
                        Case ImpinjHubConnectedType.Connected
                            If rdr.Hub4.Fault <> ImpinjHubFaultType.No_Fault Then
                                SetColors(e.SubItem, rdr.Hub4.Fault.ToString, Color.White, Color.DarkOrange)
                            Else
                                SetColors(e.SubItem, "Connected", Color.White, Color.DarkGreen)
                            End If
                        Case ImpinjHubConnectedType.Disconnected
                            SetColors(e.SubItem, "Disconnected", Color.Black, Color.Red)
                        Case ImpinjHubConnectedType.Unknown
                            SetColors(e.SubItem, "Unknown", Color.White, Color.Gray)
                    End Select
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Pop-up a tooltip when you mouseover various items
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ObjectListView1_ToolTipShowing(sender As Object, e As BrightIdeasSoftware.ToolTipShowingEventArgs) Handles ObjectListView1.ToolTipShowing
        Dim rdr As ReaderDisplay = CType(e.Model, ReaderDisplay)
        Select Case e.ColumnIndex
            Case olvColHub1.Index
                If Not rdr.Hub1 Is Nothing Then
                    e.Text = String.Format("Hub Connected = {0}" & vbCrLf & "Fault = {1}", rdr.Hub1.Connected.ToString, rdr.Hub1.Fault.ToString)
                End If
            Case olvColHub2.Index
                If Not rdr.Hub2 Is Nothing Then
                    e.Text = String.Format("Hub Connected = {0}" & vbCrLf & "Fault = {1}", rdr.Hub2.Connected.ToString, rdr.Hub2.Fault.ToString)
                End If
            Case olvColHub3.Index
                If Not rdr.Hub3 Is Nothing Then
                    e.Text = String.Format("Hub Connected = {0}" & vbCrLf & "Fault = {1}", rdr.Hub3.Connected.ToString, rdr.Hub3.Fault.ToString)
                End If
            Case olvColHub4.Index
                If Not rdr.Hub4 Is Nothing Then
                    e.Text = String.Format("Hub Connected = {0}" & vbCrLf & "Fault = {1}", rdr.Hub4.Connected.ToString, rdr.Hub4.Fault.ToString)
                End If
        End Select
    End Sub


    Private Sub ObjectListView1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ObjectListView1.SelectedIndexChanged
        If Not Me.ObjectListView1.SelectedObject Is Nothing Then
            Dim rdrDis As ReaderDisplay = CType(ObjectListView1.SelectedObject, ReaderDisplay)
            ObjectListView2.SetObjects(rdrDis.Antennas)
            For Each antenna As AntennaConfig In ReadersList(rdrDis.SerialNumber).AntennaConfigs
            Next
        Else
            ObjectListView2.ClearObjects()
        End If
    End Sub

    Private Sub ObjectListView1_DoubleClick(sender As Object, e As EventArgs) Handles ObjectListView1.DoubleClick
        If Not Me.ObjectListView1.SelectedObject Is Nothing Then
            Dim ReadersInfo As ReaderInfo
            Dim sn As String
            Dim ReaderOnList As ReaderDisplay = CType(ObjectListView1.SelectedObject, ReaderDisplay)
            sn = ReaderOnList.SerialNumber
            ReadersInfo = ReadersList.Item(sn)
            If (ReadersInfo Is Nothing) Then
                Exit Sub
            End If
            Dim isNew As Boolean = False
            Using editReaderDlg As New frmEditReader(sn)
                Select Case editReaderDlg.ShowDialog()
                    Case Windows.Forms.DialogResult.OK
                        db.Refresh(RefreshMode.KeepChanges, db.Readers)
                        ReadersList.Item(sn) = (From r As ReaderInfo In db.Readers Where r.SerialNumber = editReaderDlg.RdrInfo.SerialNumber Select r).First
                        ReadersInfo = ReadersList.Item(sn)
                        ReaderOnList.ReaderName = ReadersInfo.ReaderName
                        ReaderOnList.SerialNumber = ReadersInfo.SerialNumber
                        ReaderOnList.IPAddress = ReadersInfo.IPAddress
                        ReaderOnList.Enabled = ReadersInfo.Enabled
                        ObjectListView1.Refresh()
                        If LLRPRdrsList.ContainsKey(sn) Then
                            If Not LLRPRdrsList.Item(sn).IsRunning AndAlso ReadersInfo.Enabled Then
                                LLRPRdrsList.Item(sn).Start()
                            ElseIf Not ReadersInfo.Enabled Then
                                Dim stopped As Boolean = LLRPRdrsList.Item(sn).ShutdownWithWait(40)
                            End If
                        End If
                End Select
            End Using
        End If
    End Sub

#End Region

#Region "ContextMenu Routines"
    ''' <summary>
    ''' Routine to create a Customized version of the context menu before its displayed
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ObjectListView1_CellRightClick(sender As Object, e As BrightIdeasSoftware.CellRightClickEventArgs) Handles ObjectListView1.CellRightClick
        If e.Model IsNot Nothing Then
            e.MenuStrip = Create_Custom_Context_Menu(e.Model, e.Column)
        End If
    End Sub


    Private Function Create_Custom_Context_Menu(ByVal model As Object, ByVal column As BrightIdeasSoftware.OLVColumn) As ContextMenuStrip
        Dim rdr = CType(model, ReaderDisplay)
        If rdr.MaxAnt = 32 Then
            ContextMenuStrip1.Items.Item(0).Visible = True
            ContextMenuStrip1.Items.Item(1).Visible = True
        ElseIf rdr.MaxAnt = 4 Then
            ContextMenuStrip1.Items.Item(0).Visible = True
            ContextMenuStrip1.Items.Item(1).Visible = False
        Else
            ContextMenuStrip1.Items.Item(0).Visible = True
            ContextMenuStrip1.Items.Item(1).Visible = False
        End If
        Return ContextMenuStrip1
    End Function

#End Region

    Private Sub EnableHubToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles EnableHubToolStripMenuItem.Click
        Dim rdr = TryCast(ObjectListView1.SelectedObject, ReaderDisplay)
        If rdr Is Nothing Then
            Return
        End If
        Try
            Using sshclient As New SshClient(rdr.IPAddress, 22, "root", "<ssh-password>")
                sshclient.Connect()
                sshclient.RunCommand("cisco cisco telnet_siren")
                Dim output As SshCommand = sshclient.RunCommand("telnetsh")
                sshclient.Disconnect()
                sshclient.Dispose()
            End Using
        Catch ex As Exception
            ' An offline reader or a refused login is reported, not left to end the program.
            Collaboration.ErrorMessage(ex.Message)
        End Try

    End Sub

    Private Sub DisableHubToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DisableHubToolStripMenuItem.Click
        Dim rdr = TryCast(ObjectListView1.SelectedObject, ReaderDisplay)
        If rdr Is Nothing Then
            Return
        End If
        Try
            Using sshclient As New SshClient(rdr.IPAddress, 22, "root", "<ssh-password>")
                sshclient.Connect()
                Dim output As SshCommand = sshclient.RunCommand("enable telnet_siren")
                Dim result As SshCommand = sshclient.RunCommand("telnetsh")
                sshclient.Disconnect()
                sshclient.Dispose()
            End Using
        Catch ex As Exception
            Collaboration.ErrorMessage(ex.Message)
        End Try
    End Sub
End Class
End Namespace
