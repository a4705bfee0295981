Imports System.Collections.Concurrent
Imports RenleTro.Utility
Imports Warehouse_Inventory

''' <summary>
''' The reader path as the program builds it: a reader row with its antennas, ReaderManager, an
''' LLRPControl per reader and TagManager's one-place tag queue, against the stand-in reader.
''' </summary>
Public Class ReaderPathTests
    ''' <summary>
    ''' SERIAL is passed to the reader process through --serial, keys the ReaderInfo row and owns
    ''' both AntennaConfigs. The manager's row and the connected reader therefore agree, and
    ''' AssertRead checks it again as each read's ReaderNumber.
    ''' </summary>
    Private Const SERIAL As String = "370-17-01-0042"
    ''' <summary>
    ''' The tag the enabled-reader test places on antenna 2 with RSSI -61. AssertRead compares each
    ''' read's hex string against it.
    ''' </summary>
    Private Const EPC As String = "300833B2DDD9014000000001"

    ''' <summary>
    ''' Wraps one started reader process in a reader row, a ReaderManager and a drain thread. It
    ''' records connection states, TagsRead tags and dequeued tags in blocking collections, which
    ''' the tests take from with timeouts.
    ''' </summary>
    Private NotInheritable Class ReaderRun
        Implements IDisposable
        Public ReadOnly Reader As StandIn
        Public ReadOnly Connections As New BlockingCollection(Of Boolean)
        Public ReadOnly Reads As New BlockingCollection(Of TagActivity)
        Public ReadOnly Queued As New BlockingCollection(Of TagActivity)
        Public ReadOnly Manager As ReaderManager
        ''' <summary>
        ''' Set by each ConnectionStatusChanged event, so it stays Nothing until the first state
        ''' arrives. The tests read it only after NextState has returned.
        ''' </summary>
        Public Control As LLRPControl
        ''' <summary>
        ''' Holds one tag at a time, like TagManager's queue, and the drain thread below is its only
        ''' reader.
        ''' </summary>
        Private ReadOnly mTagQueue As New BlockingQueue(Of TagActivity)(1)
        ''' <summary>
        ''' Dispose sets this to end the drain loop. The loop looks at it at least every 100 ms
        ''' because of the TryDequeue timeout.
        ''' </summary>
        Private mDone As Boolean

        ' Antenna 2 is enabled at 20.1 dBm / -75 dBm, antenna 3 is disabled.
        Public Sub New(ByVal Arguments As String, Optional ByVal Enabled As Boolean = True)
            ' StandIn's constructor waits for the process to print "listening". The manager
            ' started below therefore has a reader to connect to.
            Reader = New StandIn("LlrpReader", "--serial " & SERIAL & " " & Arguments)
            ' Enabled comes from the optional argument. Disabled rows still connect, but the
            ' disabled-reader test shows the reader never receives ADD_ROSPEC for them.
            Dim Info As New ReaderInfo With {.SerialNumber = SERIAL, .IPAddress = "127.0.0.1", .Enabled = Enabled, .License = ""}
            Info.AntennaConfigs.Add(New AntennaConfig(SERIAL, 2, 20.1, -75, "Dock 2", True))
            Info.AntennaConfigs.Add(New AntennaConfig(SERIAL, 3, 25.0, -60, "Dock 3", False))
            ' The manager gets the same queue that the drain thread empties. Each read should
            ' therefore show up both in the TagsRead event and in Queued.
            Manager = New ReaderManager(New SortedList(Of String, ReaderInfo) From {{SERIAL, Info}}, mTagQueue)
            ' Both handlers are attached before Manager.Start, so the first connection state
            ' cannot be raised before anyone listens.
            AddHandler Manager.ConnectionStatusChanged, Sub(Ctrl As LLRPControl, State As Boolean)
                                                            Control = Ctrl
                                                            Connections.Add(State)
                                                        End Sub
            AddHandler Manager.TagsRead, Sub(Serial As String, Tags As List(Of TagActivity))
                                             ' Reads reported for any other serial are ignored.
                                             ' Each tag of a batch is added on its own, so a test
                                             ' can take them one by one.
                                             If Serial = SERIAL Then Tags.ForEach(AddressOf Reads.Add)
                                         End Sub
            ' TagManager's part: take each read off the queue.
            Dim Drain As New Threading.Thread(Sub()
                                                  Dim Tag As TagActivity = Nothing
                                                  Do Until mDone
                                                      ' The 100 ms timeout limits how long the thread
                                                      ' keeps running after mDone is set.
                                                      If mTagQueue.TryDequeue(Tag, 100) Then Queued.Add(Tag)
                                                  Loop
                                              End Sub) With {.IsBackground = True}
            Drain.Start()
            ' Started last, after the handlers and the drain thread are in place, so no event or
            ' queued tag goes unseen.
            Manager.Start()
        End Sub

        ''' <summary>
        ''' Returns the next reported connection state, or Nothing after 90 s; Assert.True and
        ''' Assert.False both fail on Nothing. The long wait covers the liveness probe's 60 s
        ''' wake-up in the dropped-connection test.
        ''' </summary>
        Public Function NextState() As Boolean?
            Dim State As Boolean
            If Connections.TryTake(State, 90000) Then Return State
            Return Nothing
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            ' The manager is shut down before the drain loop ends and the process is killed. The
            ' control can then close its connection while the reader is still running.
            Manager.ShutdownWithWait(20000)
            mDone = True
            Reader.Dispose()
        End Sub
    End Class

    ''' <summary>
    ''' Every read the enabled-reader test takes must be the antenna-2 tag. The antenna-3 tag must
    ''' never pass, because antenna 3 is disabled.
    ''' </summary>
    Private Shared Sub AssertRead(ByVal Tag As TagActivity)
        Assert.Equal(EPC, Tag.EPCTag.GetHexString())
        Assert.Equal(2, Tag.Antenna)
        Assert.Equal(CSByte(-61), Tag.RSSI)
        Assert.Equal(SERIAL, Tag.ReaderNumber)
    End Sub

    <Fact>
    Public Sub Reader_ConnectsAndInitialises()
        Using Run As New ReaderRun("")
            Assert.True(Run.NextState())
            Assert.Equal(SERIAL, Run.Control.SerialNumber)
            Assert.Equal("001625010042", Run.Control.Id)
            Assert.Equal(4, Run.Control.NumAntennas)
            Assert.True(Run.Control.IsConnected)
            Assert.False(Run.Control.IsLicenseValid)
        End Using
    End Sub

    <Fact>
    Public Sub EnabledAntennas_GetPowerAndSensitivitySnappedToTheTables()
        Using Run As New ReaderRun("")
            Assert.True(Run.NextState())
            ' Only antenna 2 is listed, because antenna 3's config is disabled. The zero-timeout
            ' checks that follow look once at lines already printed.
            Assert.True(Run.Reader.WaitForOutput("antennas [2]", 10000))
            ' The configured -75 dBm and 20.1 dBm come out as the table entries -70 dBm (index 2)
            ' and 20 dBm (index 41).
            Assert.True(Run.Reader.WaitForOutput("antenna 2: ReceiverSensitivity index 2 = -70 dBm", 0))
            Assert.True(Run.Reader.WaitForOutput("antenna 2: HopTableID 1, ChannelIndex 2, TransmitPower index 41 = 20 dBm", 0))
            ' A zero timeout checks the output once, so this passes only if no antenna-3 line has
            ' been printed by now.
            Assert.False(Run.Reader.WaitForOutput("antenna 3:", 0))
        End Using
    End Sub

    ' The connection's own configuration asks for the control's 30 dBm, index 81 of the reader's table.
    <Fact>
    Public Sub FirstConfiguration_TakesItsPowerIndexFromTheReadersTable()
        ' With the row disabled, only the connection's own configuration runs, and the antenna 1
        ' line comes from it.
        Using Run As New ReaderRun("", Enabled:=False)
            Assert.True(Run.NextState())
            Assert.True(Run.Reader.WaitForOutput("antenna 1: HopTableID 1, ChannelIndex 2, TransmitPower index 81 = 30 dBm", 0))
        End Using
    End Sub

    <Fact>
    Public Sub KeyRanges_AtOrAboveTheHighestEntryGiveThatEntryAndItsIndex()
        ' Both tables get three entries at indexes 1 to 3: keys 10, 20 and 30 for power, and 1000,
        ' 2000 and 3000 for frequency.
        Dim Power As New ReaderCapabilities.PowerLookupTable()
        Dim Frequency As New ReaderCapabilities.FrequencyLookupTable()
        For Index As UShort = 1 To 3
            Power.SetEntry(Index, CUShort(Index * 10))
            Frequency.SetFrequencyEntry(Index, CUShort(Index * 1000))
        Next
        Dim LoopIndex As Integer
        Dim Closest As UShort
        ' 14 lies between 10 and 20 and gives index 1 with key 10. 30 equals the highest key and
        ' 45 lies above it, and both give index 3 with key 30.
        For Each Request As UShort In {14, 30, 45}
            Power.FindNextKeyRange(Request, LoopIndex, Closest)
            Assert.Equal(If(Request = 14, {1, 10}, {3, 30}), {LoopIndex, CInt(Closest)})
        Next
        ' The frequency table follows the same rule: 1400 gives 1 and 1000, while 3000 and 4500
        ' both give 3 and 3000.
        For Each Request As UShort In {1400, 3000, 4500}
            Frequency.GetFrequencyKeyRange(Request, LoopIndex, Closest)
            Assert.Equal(If(Request = 1400, {1, 1000}, {3, 3000}), {LoopIndex, CInt(Closest)})
        Next
    End Sub

    <Fact>
    Public Sub EnabledReader_ReadsTagsIntoEventAndQueue()
        ' One tag on enabled antenna 2 at -61 and one on disabled antenna 3 at -50, reported every
        ' 100 ms.
        Using Run As New ReaderRun("--tag " & EPC & ":2:-61 --tag 300833B2DDD9014000000002:3:-50 --interval 100")
            Assert.True(Run.NextState())
            Dim Tag As TagActivity = Nothing
            ' Each of three reads must reach both the event and the queue, and every one must be
            ' the antenna-2 tag.
            For i As Integer = 1 To 3
                Assert.True(Run.Reads.TryTake(Tag, 10000))
                AssertRead(Tag)
                Assert.True(Run.Queued.TryTake(Tag, 10000))
                AssertRead(Tag)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub DisabledReader_ConnectsButReadsNothing()
        Using Run As New ReaderRun("--tag " & EPC & ":2:-61 --interval 100", Enabled:=False)
            Assert.True(Run.NextState())
            Dim Tag As TagActivity = Nothing
            ' Two seconds with no read, an empty queue and no ADD_ROSPEC in the reader's output
            ' together show that the disabled reader was never asked to read.
            Assert.False(Run.Reads.TryTake(Tag, 2000))
            Assert.Equal(0, Run.Queued.Count)
            Assert.False(Run.Reader.WaitForOutput("ADD_ROSPEC", 0))
        End Using
    End Sub

    ' A silent drop is found by the control's liveness probe, after its 60 s wake-up interval.
    <Fact>
    Public Sub DroppedConnection_ReportsFalseAndReconnects()
        ' --drop 3 makes the reader drop the connection and print that it did.
        Using Run As New ReaderRun("--drop 3", Enabled:=False)
            Assert.True(Run.NextState())
            Assert.True(Run.Reader.WaitForOutput("dropping the connection", 10000))
            ' First False for the drop, then True for the reconnect, which the reader logs as its
            ' second connection.
            Assert.False(Run.NextState())
            Assert.True(Run.NextState())
            Assert.True(Run.Reader.WaitForOutput("connection 2 from", 0))
            Assert.True(Run.Control.IsConnected)
        End Using
    End Sub

    <Fact>
    Public Sub NoAddress_WaitsBetweenAttemptsInsteadOfFailingOverAndOver()
        ' The control runs alone with its own one-place queue and no ReaderManager. It must raise
        ' no status change while retrying and must still shut down within 20 s.
        Dim Control As New LLRPControl("", "", New BlockingQueue(Of TagActivity)(1))
        Dim Changes As Integer = 0
        AddHandler Control.ConnectionStatusChanged, Sub(Ctrl As LLRPControl, IsConnected As Boolean) Threading.Interlocked.Increment(Changes)
        Control.Start()
        Threading.Thread.Sleep(2000)
        ' Changes is copied before the shutdown, so a status change raised by the shutdown itself
        ' is not counted.
        Dim Seen As Integer = Changes
        Assert.True(Control.ShutdownWithWait(20000))
        Assert.Equal(0, Seen)
    End Sub

    <Fact>
    Public Sub RefusedSpec_LeavesTheControlConnectedAndNotReading()
        ' --refuse add makes the reader refuse ADD_ROSPEC and print that it did. The control still
        ' goes on to send ENABLE_ROSPEC.
        Using Run As New ReaderRun("--refuse add --tag " & EPC & ":2:-61 --interval 100")
            Assert.True(Run.NextState())
            Assert.True(Run.Reader.WaitForOutput("refused (--refuse add)", 10000))
            Assert.True(Run.Reader.WaitForOutput("recv ENABLE_ROSPEC", 10000))
            Dim Tag As TagActivity = Nothing
            Assert.False(Run.Reads.TryTake(Tag, 2000))
            ' No further connection state is queued, so the refusal neither drops nor re-reports
            ' the connection. The control stays connected and idle.
            Assert.Equal(0, Run.Connections.Count)
            Assert.True(Run.Control.IsConnected)
            Assert.True(Run.Control.IsIdle)
        End Using
    End Sub

    <Fact>
    Public Sub StatusChange_CarriesTheNewState()
        Using Run As New ReaderRun("", Enabled:=False)
            Assert.True(Run.NextState())
            ' Waits up to 10 s for the control to go idle. On timeout the loop simply falls
            ' through and the asserts decide.
            Dim Until As Date = Date.Now.AddSeconds(10)
            Do Until Run.Control.IsIdle OrElse Date.Now > Until
                Threading.Thread.Sleep(20)
            Loop
            Dim States As New BlockingCollection(Of LLRPControl.CtrlState)
            ' The handler is attached after the idle wait, so the first state taken is the one
            ' StartInventory causes.
            AddHandler Run.Control.StatusChange, Sub(Ctrl As LLRPControl, Status As LLRPControl.CtrlState) States.Add(Status)
            Run.Control.StartInventory(0)
            Dim First As LLRPControl.CtrlState
            Assert.True(States.TryTake(First, 10000))
            Assert.Equal(LLRPControl.CtrlState.Inventory, First)
        End Using
    End Sub

    <Fact>
    Public Sub StopReadTag_DeletesTheSpecAndEndsTheWait()
        Using Run As New ReaderRun("", Enabled:=False)
            Assert.True(Run.NextState())
            Run.Control.StartReadTag(0)
            Assert.True(Run.Reader.WaitForOutput("ROSpec 14220 started", 10000))
            ' The wait must end within 5 s, and the reader must then report deleting exactly one
            ' ROSpec.
            Assert.True(Run.Control.StopReadTagWithWait(5000))
            Assert.True(Run.Reader.WaitForOutput("deleted 1 ROSpec(s)", 5000))
        End Using
    End Sub

    <Fact>
    Public Sub Shutdown_DisconnectsTheReader()
        Using Run As New ReaderRun("")
            Assert.True(Run.NextState())
            ' Dispose calls ShutdownWithWait a second time on this already stopped manager.
            Assert.True(Run.Manager.ShutdownWithWait(20000))
            Assert.True(Run.Reader.WaitForOutput("recv CLOSE_CONNECTION", 5000))
            Assert.True(Run.Reader.WaitForOutput("connection 1 closed", 5000))
            Assert.False(Run.Control.IsConnected)
        End Using
    End Sub
End Class
