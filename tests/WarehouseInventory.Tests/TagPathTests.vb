Imports RenleTro.GalaxyTrack.GE
Imports RenleTro.RFID.EPCglobal.TDS
Imports Warehouse_Inventory

''' <summary>
''' Reads fed to TagManager's queue the way ReaderManager feeds it, with the antenna configurations
''' in the stand-in database.
''' </summary>
<Collection("Database")>
Public Class TagPathTests
    ''' <summary>
    ''' Builds a read as a reader reports it: the GE240's PC and words wrapped in EPCMemory,
    ''' together with antenna, RSSI and reader serial.
    ''' </summary>
    Private Shared Function GE240Read(ByVal Description As String, ByVal Reader As String, ByVal Antenna As Integer, ByVal RSSI As SByte) As TagActivity
        Dim Tag As New GE240(GE240.FilterValues.Pallet, GE240.TagTypes.Location_Level_1, Description)
        Return New TagActivity(New EPCMemory(Tag.Gen2PC, Tag.EPCData), Antenna, RSSI, Reader)
    End Function

    ''' <summary>
    ''' Polls every 20 ms for up to 10 s and returns the condition's final value, so a success that
    ''' comes just at the deadline still counts.
    ''' </summary>
    Private Shared Function WaitFor(ByVal Condition As Func(Of Boolean)) As Boolean
        Dim Until As Date = Date.Now.AddSeconds(10)
        Do Until Condition() OrElse Date.Now > Until
            Threading.Thread.Sleep(20)
        Loop
        Return Condition()
    End Function

    ''' <summary>
    ''' Searches the shared profile collection under its lock, matching the description at the end
    ''' of a profile's EPC URI. Returns Nothing until such a profile exists.
    ''' </summary>
    Private Shared Function ProfileOf(ByVal Description As String) As TagProfile
        SyncLock GetTagProfiles()
            Return GetTagProfiles().Values.FirstOrDefault(Function(P) P.EpcTag.EndsWith("." & Description))
        End SyncLock
    End Function

    ''' <summary>
    ''' Reads TagManager's private mTagLog field by reflection to reach the tag log the manager
    ''' owns.
    ''' </summary>
    Private Shared Function TagLogOf(ByVal Manager As TagManager) As TagLogManager
        Return CType(GetType(TagManager).GetField("mTagLog", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Manager), TagLogManager)
    End Function

    <Fact>
    Public Sub ReadsBecomeObservationsAtTheirAntennasLocationAndReachTheTagLogAndProfiles()
        Using Db As New DatabaseTests.TestDb()
            ' The row gives antenna 1 of this reader the location the assert below expects.
            ' Antenna 2 gets none and ends up Unknown.
            Db.AddReader("110-00-00-0001", "Dock", "127.0.10.1", "00:16:25:10:00:01", True, 1)
        End Using
        Dim Manager As New TagManager()
        Using Log As New LogCapture()
            Manager.Start()
            Try
                ' Two reads of PALLET-110 and one of PALLET-111, so the first profile must reach
                ' two observations. It keeps the last one, with RSSI -57.
                Manager.mDataQueue.Enqueue(GE240Read("PALLET-110", "110-00-00-0001", 1, -58), 5000)
                Manager.mDataQueue.Enqueue(GE240Read("PALLET-111", "110-00-00-0001", 2, -61), 5000)
                Manager.mDataQueue.Enqueue(GE240Read("PALLET-110", "110-00-00-0001", 1, -57), 5000)
                Assert.True(WaitFor(Function() ProfileOf("PALLET-110") IsNot Nothing AndAlso ProfileOf("PALLET-110").ObservationCount = 2 AndAlso ProfileOf("PALLET-111") IsNot Nothing))

                Dim Known As TagObservation = ProfileOf("PALLET-110").LastObservation
                Assert.Equal("Dock 110-00-00-0001/1", Known.LocationName)
                Assert.Equal("110-00-00-0001", Known.ReaderId)
                Assert.Equal(1, Known.Antenna)
                Assert.Equal(CSByte(-57), Known.RSSI)
                Assert.EndsWith("GE-240:2.1.PALLET-110", Known.EPCData)
                Assert.Equal("Unknown", ProfileOf("PALLET-111").LastObservation.LocationName)

                ' Each observation reaches the tag log, whose writer logs that its hidden SQL cannot run.
                Assert.True(WaitFor(Function() Log.Count("~Error~") >= 3))
                ' The tag log keeps running despite those errors.
                Assert.True(TagLogOf(Manager).IsRunning)
            Finally
                ' Placed in Finally so the manager's threads stop even when an assert fails.
                Manager.ShutdownWithWait(10000)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub AFullTagLogQueueDropsTheObservationWithAWarning()
        ' This tag log is never started, so nothing drains its queue.
        Dim TagLog As New TagLogManager()
        Dim Observation As New TagObservation(Date.Now, "urn:epc:raw:96.x1", "111-00-00-0001", 1, -50, "Dock", TagObservation.ObservationType.Visibility)
        Using Log As New LogCapture()
            ' The first 1000 calls return False. The 1001st returns True, for the dropped
            ' observation, and logs a warning that names the limit.
            For i As Integer = 1 To 1000
                Assert.False(TagLog.LogTagObservation(Observation))
            Next
            Assert.True(TagLog.LogTagObservation(Observation))
            Assert.True(Log.Has("Warning") AndAlso Log.Has("the log queue is full: 1000"))
        End Using
    End Sub

    <Fact>
    Public Sub EnableRegistersTheTagLogForEmailReportsOnce()
        Dim TagLog As New TagLogManager()
        ' EmailInterface's private static client list, read by reflection. It is shared by every
        ' tag log in the run.
        Dim Clients = CType(GetType(EmailInterface).GetField("mClients", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing), List(Of TagLogManager))
        TagLog.Enable()
        Assert.True(TagLog.IsEnabled)
        Assert.Contains(TagLog, Clients)
        TagLog.Disable()
        TagLog.Enable()
        ' Disabling and enabling again must not add the same tag log a second time.
        Assert.Equal(1, Clients.Where(Function(Client) Client Is TagLog).Count())
    End Sub

    <Fact>
    Public Sub ShuttingDownTagManagerStopsItsTagLog()
        Dim Manager As New TagManager()
        Manager.Start()
        Assert.True(WaitFor(Function() TagLogOf(Manager) IsNot Nothing AndAlso TagLogOf(Manager).IsRunning))
        Dim TagLog As TagLogManager = TagLogOf(Manager)
        Dim Events As New List(Of String)
        ' These handlers are attached after the tag log is running, so only the shutdown's events
        ' are recorded: first the disconnect, then Stopped.
        AddHandler TagLog.ConnectionStatusChanged, Sub(Sender, IsConnected) Events.Add("Connected " & IsConnected)
        AddHandler TagLog.StatusChange, Sub(Sender, Status) Events.Add(Status.ToString())
        Assert.True(Manager.ShutdownWithWait(10000))
        Assert.False(TagLog.IsRunning)
        Assert.Equal({"Connected False", "Stopped"}, Events.ToArray())
    End Sub
End Class
