Imports System.IO
Imports System.Reflection
Imports BrightIdeasSoftware
Imports Warehouse_Inventory

''' <summary>
''' The main window and the reader editor driven as a user drives them, under Xvfb, on the stand-in
''' database, reader (serial 370-17-01-0001 at 127.0.0.1) and SSH console.
''' </summary>
<Collection("Database")>
Public Class MainWindowTests
    ''' <summary>
    ''' Serial is the reader the LlrpReader process answers for and the one the editor tests change.
    ''' Other is a disabled second reader, used for duplicate checks and as an unconnected row.
    ''' </summary>
    Private Const Serial As String = "370-17-01-0001"
    Private Const Other As String = "370-17-01-0009"

    ''' <summary>
    ''' Runs the message loop in 20 ms steps until Condition holds or Seconds pass. It then
    ''' evaluates Condition once more, so a state reached at the deadline still counts.
    ''' </summary>
    Private Shared Function Pump(ByVal Condition As Func(Of Boolean), Optional ByVal Seconds As Integer = 30) As Boolean
        Dim Until As Date = Date.Now.AddSeconds(Seconds)
        Do Until Condition() OrElse Date.Now > Until
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        Return Condition()
    End Function

    ''' <summary>
    ''' Reads a private instance field by reflection. If the field is renamed, GetField returns
    ''' Nothing and GetValue then throws.
    ''' </summary>
    Private Shared Function Field(ByVal Target As Object, ByVal Name As String) As Object
        Return Target.GetType().GetField(Name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Target)
    End Function

    ''' <summary>
    ''' Calls a private handler directly with the reader list as sender, so a test can pass in event
    ''' arguments it built and read back what the handler wrote into them.
    ''' </summary>
    Private Shared Sub Raise(ByVal Form As frmMain, ByVal Handler As String, ByVal Args As EventArgs)
        GetType(frmMain).GetMethod(Handler, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Form, {Form.ReaderListView, Args})
    End Sub

    ''' <summary>The test's two readers, as the database holds them before the test.</summary>
    Private Shared Sub ResetReaders()
        ' Antenna rows are deleted before the reader rows they refer to by ReaderId. Both readers
        ' are then re-added, so every test starts from the same rows whatever an earlier test
        ' renamed or disabled.
        Using Db As New DatabaseTests.TestDb()
            For Each Sn As String In {Serial, Other}
                Db.ExecuteNonQuery("DELETE FROM AntennaConfigurations WHERE ReaderId = '" & Sn & "'")
                Db.ExecuteNonQuery("DELETE FROM Readers WHERE SerialNumber = '" & Sn & "'")
            Next
            Db.AddReader(Serial, "Dock door 1", "127.0.0.1", "00:16:25:37:00:01", True, 1, 2)
            Db.AddReader(Other, "Dock door 9", "127.0.9.9", "00:16:25:37:00:09", False)
        End Using
    End Sub

    ''' <summary>
    ''' Returns Nothing while the list has no row for Sn, which lets Pump conditions wait for the
    ''' list to fill.
    ''' </summary>
    Private Shared Function Row(ByVal Form As frmMain, Optional ByVal Sn As String = Serial) As ListViewItem
        For Each Item As ListViewItem In Form.ReaderListView.Items
            If Item.SubItems(Form.SerialNumberColumn.Index).Text = Sn Then Return Item
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Assumes the Serial row exists, so callers check Row first, as OpenConnected does with
    ''' AndAlso.
    ''' </summary>
    Private Shared Function Cell(ByVal Form As frmMain, ByVal Column As OLVColumn) As String
        Return Row(Form).SubItems(Column.Index).Text
    End Function

    ''' <summary>Opens the main window and waits until the stand-in reader has connected.</summary>
    Private Shared Function OpenConnected() As frmMain
        ' Readers connect in the background after Show. The form is returned once the Serial row
        ' reads "Connected", and the assertion fails after 30 seconds otherwise.
        Dim Form As New frmMain()
        Form.Show()
        Assert.True(Pump(Function() Row(Form) IsNot Nothing AndAlso Cell(Form, Form.StateColumn) = "Connected"))
        Return Form
    End Function

    ''' <summary>
    ''' The antenna count, hub states and tag passed here are what the reader reports. The
    ''' assertions on the max-antenna, hub and last-tag columns depend on them.
    ''' </summary>
    Private Shared Function StartReader(Optional ByVal Antennas As Integer = 4) As StandIn
        Return New StandIn("LlrpReader", "--serial " & Serial & " --antennas " & Antennas & " --hubs 2,1,2/3,0 --interval 200" &
                           " --tag 3120444F434B2D3037202020202020202020202020202020202020202020:1:-58::79C2")
    End Function

    <Fact>
    Public Sub TheWindowListsTheReadersAndShowsTheirConnectionLicenceAntennasAndHubs()
        ResetReaders()
        Using Reader As StandIn = StartReader()
            Dim Form As frmMain = OpenConnected()
            Try
                Assert.Equal("Dock door 1", Cell(Form, Form.NameColumn))
                Assert.Equal("Enabled", Cell(Form, Form.EnabledColumn))
                ' A reader that answered shows "<not licensed>", while the never-connected Other
                ' row shows "<unknown>".
                Assert.Equal("<not licensed>", Cell(Form, Form.LicenseColumn))
                Assert.Equal("4", Cell(Form, Form.MaxAntennasColumn))
                Assert.Equal({"Connected", "Not Connected", "RF_Power_On_Hub_2", "N/A"},
                             {Cell(Form, Form.Hub1Column), Cell(Form, Form.Hub2Column), Cell(Form, Form.Hub3Column), Cell(Form, Form.Hub4Column)})
                Dim Idle As ListViewItem = Row(Form, Other)
                Assert.Equal("Not Connected", Idle.SubItems(Form.StateColumn.Index).Text)
                Assert.Equal("<unknown>", Idle.SubItems(Form.LicenseColumn.Index).Text)

                ' The model is taken from the private mDisplayedReaders list, keyed by serial. The
                ' handler writes the tooltip into Tip.Text, and that text holds more than the
                ' cell's "RF_Power_On_Hub_2".
                Dim Tip As New ToolTipShowingEventArgs With {.Model = CType(Field(Form, "mDisplayedReaders"), SortedList(Of String, frmMain.ReaderDisplay))(Serial), .ColumnIndex = Form.Hub3Column.Index}
                Raise(Form, "ReaderListView_ToolTipShowing", Tip)
                Assert.Equal("Connected RF_Power_On_Hub_2", Tip.Text)
            Finally
                Form.Close()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub SelectingAReaderListsItsAntennasAndTheLastTagReadOnEach()
        ResetReaders()
        Using Reader As StandIn = StartReader()
            Dim Form As frmMain = OpenConnected()
            Try
                ' Antennas load asynchronously after selection, hence Pump. The last tag fills in
                ' on the first antenna once a read is reported, while the second antenna stays
                ' blank.
                Row(Form).Selected = True
                Assert.True(Pump(Function() Form.AntennaListView.Items.Count = 2))
                Assert.Equal("Dock 370-17-01-0001/2", Form.AntennaListView.Items(1).SubItems(Form.LocationNameColumn.Index).Text)
                Assert.True(Pump(Function() Form.AntennaListView.Items(0).SubItems(Form.LastTagColumn.Index).Text.EndsWith("GE-240:2.1.DOCK-07")))
                Assert.Equal("", Form.AntennaListView.Items(1).SubItems(Form.LastTagColumn.Index).Text)
                ' Deselecting must empty the list rather than keep the previous reader's antennas.
                Row(Form).Selected = False
                Assert.True(Pump(Function() Form.AntennaListView.Items.Count = 0))
            Finally
                Form.Close()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub TheEditorRejectsABlankNameAndADuplicateIpOrMacAddress()
        ResetReaders()
        Using Editor As New frmEditReader(Serial)
            Editor.Show()
            Application.DoEvents()
            Assert.Equal(Serial, Editor.SerialNumberTextBox.Text)
            ' The serial number is the key the editor was opened on, so it is shown but cannot be
            ' edited.
            Assert.False(Editor.SerialNumberTextBox.Enabled)
            Assert.True(Editor.OkButton.Enabled)
            ' A name of only spaces counts as blank.
            Editor.NameTextBox.Text = " "
            Assert.False(Editor.OkButton.Enabled)
            Editor.NameTextBox.Text = "Dock door 1"
            Assert.True(Editor.OkButton.Enabled)

            ' Each pass resets IP and MAC to the reader's own values and then copies one of
            ' Other's, so exactly one field collides per pass.
            For Each Duplicate As Action In {Sub() Editor.IpAddressTextBox.Text = "127.0.9.9", Sub() Editor.MacAddressTextBox.Text = "00:16:25:37:00:09"}
                Editor.IpAddressTextBox.Text = "127.0.0.1"
                Editor.MacAddressTextBox.Text = "00:16:25:37:00:01"
                Duplicate()
                Dim Shown As String = Nothing
                ' The refused save shows a modal box that blocks PerformClick. A WinForms Timer
                ' still ticks inside that box's message loop, so it records the caption of any
                ' other visible form and closes it, which lets PerformClick return.
                Dim Closer As New Timer With {.Interval = 200}
                AddHandler Closer.Tick, Sub()
                                            For Each Open As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                                If Open IsNot Editor AndAlso Open.Visible Then Shown = Open.Text : Open.Close()
                                            Next
                                        End Sub
                Closer.Start()
                Editor.OkButton.PerformClick()
                Closer.Stop()
                Assert.Equal("Save Reader", Shown)
                Assert.True(Editor.Visible)
            Next
        End Using
        ' Once the editor is gone, the database still holds the original IP, so neither duplicate
        ' was written.
        Assert.Equal("127.0.0.1", New RFIDWarehouseDB(DatabaseTests.ConnectionString).Readers.Where(Function(R) R.SerialNumber = Serial).First().IPAddress)
    End Sub

    <Fact>
    Public Sub CancelInTheEditorChangesNothing()
        ResetReaders()
        Using Editor As New frmEditReader(Serial)
            Editor.Show()
            Application.DoEvents()
            Editor.NameTextBox.Text = "Renamed"
            ' Cancel must report Cancel and write nothing, even though the name changed.
            Editor.CancelButton.PerformClick()
            Assert.Equal(DialogResult.Cancel, Editor.DialogResult)
        End Using
        Assert.Equal("Dock door 1", New RFIDWarehouseDB(DatabaseTests.ConnectionString).Readers.Where(Function(R) R.SerialNumber = Serial).First().ReaderName)
    End Sub

    ' Another user renames the reader while the editor is open, so the save finds no unchanged row.
    <Fact>
    Public Sub AFailedSaveShowsTheErrorAndKeepsTheEditorOpen()
        ResetReaders()
        Using Editor As New frmEditReader(Serial)
            Editor.Show()
            Application.DoEvents()
            Using Db As New DatabaseTests.TestDb()
                ' The row changes through a separate connection after the editor loaded it. The
                ' size 14 fits the 14-character serial.
                Db.Run("UPDATE Readers SET ReaderName = @n WHERE SerialNumber = @s",
                       RenleTro.Data.SqlConnectionManager.AsSqlParameter("@n", "Renamed elsewhere", 50, True),
                       RenleTro.Data.SqlConnectionManager.AsSqlParameter("@s", Serial, 14, False))
            End Using
            Editor.NameTextBox.Text = "Dock door 1 (edited)"
            Dim Shown As Boolean = False
            Dim Closer As New Timer With {.Interval = 200}
            AddHandler Closer.Tick, Sub()
                                        For Each Open As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                            If Open IsNot Editor AndAlso Open.Visible Then Shown = True : Open.Close()
                                        Next
                                    End Sub
            Closer.Start()
            ' The timer closes the error box from the failed save. The editor must then stay open
            ' without an OK result, and the other user's name must survive.
            Editor.OkButton.PerformClick()
            Closer.Stop()
            Assert.True(Shown)
            Assert.NotEqual(DialogResult.OK, Editor.DialogResult)
            Assert.True(Editor.Visible)
        End Using
        Assert.Equal("Renamed elsewhere", New RFIDWarehouseDB(DatabaseTests.ConnectionString).Readers.Where(Function(R) R.SerialNumber = Serial).First().ReaderName)
    End Sub

    <Fact>
    Public Sub DoubleClickEditsAReaderAndEnabledStopsOrStartsItsReaderControl()
        ResetReaders()
        Using Reader As StandIn = StartReader()
            Dim Form As frmMain = OpenConnected()
            Try
                ' mManagers maps each serial to its LLRPControl, and the enabled reader's control
                ' is already running.
                Dim Controls = CType(Field(Form, "mManagers"), SortedList(Of String, LLRPControl))
                Assert.True(Controls(Serial).IsRunning)
                ' The double-click handler returns only once the editor has closed, since the
                ' assertions that follow need no pumping. A timer therefore does the editing: it
                ' waits for a visible frmEditReader and stops itself so it acts once. It then sets
                ' the name and the enabled state and clicks OK.
                Dim Edit = Sub(Name As String, Enabled As Boolean)
                               Dim Driver As New Timer With {.Interval = 200}
                               AddHandler Driver.Tick, Sub()
                                                           Dim Editor = Application.OpenForms.OfType(Of frmEditReader)().FirstOrDefault()
                                                           If Editor Is Nothing OrElse Not Editor.Visible Then Return
                                                           Driver.Stop()
                                                           Editor.NameTextBox.Text = Name
                                                           Editor.ReaderEnabledCheckBox.Checked = Enabled
                                                           Editor.OkButton.PerformClick()
                                                       End Sub
                               Row(Form).Selected = True
                               Driver.Start()
                               GetType(frmMain).GetMethod("ReaderListView_DoubleClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Form, {Form.ReaderListView, EventArgs.Empty})
                           End Sub
                Edit("Dock door 1 (closed)", False)
                Assert.Equal("Dock door 1 (closed)", Cell(Form, Form.NameColumn))
                Assert.Equal("Disabled", Cell(Form, Form.EnabledColumn))
                ' Unchecking Enabled must stop the reader's control, and checking it again must
                ' leave a running control for that serial.
                Assert.False(Controls(Serial).IsRunning)
                Edit("Dock door 1", True)
                Assert.Equal("Enabled", Cell(Form, Form.EnabledColumn))
                Assert.True(Controls(Serial).IsRunning)
            Finally
                Form.Close()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub RightClickOffersTheHubItemThatFitsTheAntennaCount()
        ' The form is never shown. The handler works only from the event arguments built here.
        Dim Form As New frmMain()
        Dim Enabled = Function(MaxAnt As Integer) As Boolean()
                          ' Only MaxAnt decides the hub items: 4 antennas enable Enable, 32 enable
                          ' Disable and 0 enables neither. The form's context menu is attached in
                          ' every case.
                          Dim Click As New CellRightClickEventArgs With {.Model = New frmMain.ReaderDisplay With {.MaxAnt = MaxAnt}, .Column = Form.Hub1Column}
                          Raise(Form, "ReaderListView_CellRightClick", Click)
                          Assert.Same(Form.ReaderContextMenu, Click.MenuStrip)
                          Return {Form.EnableHubMenuItem.Enabled, Form.DisableHubMenuItem.Enabled}
                      End Function
        Assert.Equal({True, False}, Enabled(4))
        Assert.Equal({False, True}, Enabled(32))
        Assert.Equal({False, False}, Enabled(0))
        ' With no model, as for a click off any row, no menu is attached.
        Dim OffRow As New CellRightClickEventArgs With {.Column = Form.Hub1Column}
        Raise(Form, "ReaderListView_CellRightClick", OffRow)
        Assert.Null(OffRow.MenuStrip)
        Form.Dispose()
    End Sub

    <Fact>
    Public Sub TheHubMenuSendsItsCommandsToTheReadersSshConsole()
        ResetReaders()
        ' The SshConsole process writes each command it receives to this file, one per line.
        Dim Log As String = Path.GetTempFileName()
        Using Reader As StandIn = StartReader(), Console As New StandIn("SshConsole", "22 ""<username>"" ""<password>"" """ & Log & """")
            Dim Form As frmMain = OpenConnected()
            Try
                Row(Form).Selected = True
                Application.DoEvents()
                ' Each item sends its hub command followed by the apply command. Both must be
                ' written before PerformClick returns, because the file is read straight away.
                Form.EnableHubMenuItem.PerformClick()
                Form.DisableHubMenuItem.PerformClick()
                Assert.Equal({"<enable hubs command>", "<apply command>", "<disable hubs command>", "<apply command>"}, File.ReadAllLines(Log))
            Finally
                Form.Close()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ClosingTheWindowStopsEveryThread()
        ResetReaders()
        Using Reader As StandIn = StartReader()
            Dim Form As frmMain = OpenConnected()
            ' The three thread managers are taken before Close, and each must have stopped by the
            ' time Close returns.
            Dim Threads As RenleTro.Threading.ThreadManager() = {CType(Field(Form, "mReaderManager"), ReaderManager), CType(Field(Form, "mTagManager"), TagManager),
                CType(Field(Form, "mManagers"), SortedList(Of String, LLRPControl))(Serial)}
            Form.Close()
            Assert.All(Threads, Sub(T) Assert.False(T.IsRunning))
            ' Closing must also send CLOSE_CONNECTION, and the reader process has to report it
            ' within 5 seconds.
            Assert.True(Reader.WaitForOutput("CLOSE_CONNECTION", 5000))
        End Using
    End Sub
End Class

''' <summary>
''' The main window when the server is up but the program's database is not there.
''' </summary>
<Collection("No database")>
Public Class MissingDatabaseTests
    <Fact>
    Public Sub AMissingDatabaseGivesTheErrorMessage()
        ' A fresh folder gives the SqlServer process a catalog other than the program's, so the
        ' server answers but the program's database is absent.
        Dim Folder As String = Path.Combine(Path.GetTempPath(), "wi-other-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Folder)
        Using Server As New StandIn("SqlServer", """" & Path.Combine(Folder, "OtherCatalog.sqlite") & """")
            Dim Message As String = Nothing
            ' The timer starts before the form because Show itself raises the error box, which
            ' blocks until it is closed. The box's private msgbox_text field is read, and ?.
            ' leaves Message as Nothing for a form without that field.
            Dim Closer As New Timer With {.Interval = 200}
            AddHandler Closer.Tick, Sub()
                                        For Each Open As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                            If TypeOf Open IsNot frmMain AndAlso Open.Visible Then
                                                Message = CStr(Open.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)?.GetValue(Open))
                                                Open.Close()
                                            End If
                                        Next
                                    End Sub
            Closer.Start()
            Using Form As New frmMain()
                Form.Show()
                Closer.Stop()
                Assert.Equal("The database doesn't exist. Please create the database and try again", Message)
                ' After the error, no reader is listed and the tag manager is never created.
                Assert.Equal(0, Form.ReaderListView.Items.Count)
                Assert.Null(GetType(frmMain).GetField("mTagManager", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Form))
            End Using
        End Using
    End Sub
End Class
