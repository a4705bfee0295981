' Runs a background worker that takes RFID tag observations and control commands from other
' threads through two bounded blocking queues and handles both on its own thread. ThreadMain first
' calls Initialize to build the SQL writer. It then loops: it checks the shutdown event, drains
' the observation queue into the database, drains the command queue through the dispatcher, and
' waits on shutdown or either queue. Each observation goes to SqlTagWriter, which looks the tag up
' and then inserts or updates its row and adds a log row. When the loop ends,
' ConnectionStatusChanged(False) is raised before the state becomes Stopped.
Imports System.Threading
Imports System.Timers
Imports System.Data.SqlClient
Imports RenleTro.Data
Imports RenleTro.GalaxyTrack.GE
Imports RenleTro.Logger
Imports RenleTro.Threading
Imports RenleTro.Utility

Namespace Warehouse_Inventory
Public Class TagLogManager
    Inherits ThreadManager

    Public Delegate Sub ConnectionStatusChangedDelegate(ByVal sender As TagLogManager, ByVal IsConnected As Boolean)
    Public Delegate Sub RFIDReadPerformedDelegate(ByVal sender As TagLogManager, ByVal TagTID As String)
    Public Delegate Sub RFIDProcessTimeoutDelegate(ByVal sender As TagLogManager)
    Public Delegate Sub StatusChangeDelegate(ByVal sender As TagLogManager, ByVal Status As CtrlState)


    Const DefaultStoppedDelay As Integer = 10000
    Const DefaultAntennaFaultDelay As Integer = 60000
    Const DefaultTimeoutDelay As Integer = 60000
    Const DefaultRecoverDelay As Integer = 2000

    Public Enum ControlCommands
        InventoryStart
        InventoryStop
        WriteTagStart
        WriteTagStop
        TagRead
        ClearAntennaBuffer
        AntennaFault
        ProcessTimeout
        ChangeRFPower
        GetReaderStatus
    End Enum

    ''' <summary>
    ''' Read once in the constructor and used as the WaitAny timeout in milliseconds, so the loop
    ''' wakes at least this often even when no handle is signalled.
    ''' </summary>
    Private mWatchdogPeriod As Integer

#Region "Thread Control Variables"
    ''' <summary>
    ''' Byte-backed, with Stopped and Errored set to the fixed high values 254 and 255, apart from
    ''' the working states that count up from zero.
    ''' </summary>
    Public Enum CtrlState As Byte
        Initializing
        Idle
        ReadTags
        WriteTags
        GetReaderStatus
        AntennaFault
        Stopped = 254
        Errored = 255
    End Enum

    ''' <summary>
    ''' Each message creates its own pair of unsignalled ManualResetEvents, so completing or
    ''' aborting one message does not affect another.
    ''' </summary>
    Private NotInheritable Class ControlMessage
        Public Command As ControlCommands
        Public DoneEvent As ManualResetEvent
        Public AbortEvent As ManualResetEvent
        Public ResultText As String = ""
        Public Payload As Object

        Public Sub New(CtrlCmdIn As ControlCommands)
            Command = CtrlCmdIn
            DoneEvent = New ManualResetEvent(False)
            AbortEvent = New ManualResetEvent(False)
        End Sub

        Public Sub New(CtrlCmdIn As ControlCommands, BodyIn As Object)
            ' Chains to the first constructor so both events exist before Payload is set.
            Me.New(CtrlCmdIn)
            Payload = BodyIn
        End Sub

    End Class

#End Region

#Region "Events"

    Public Event ConnectionStatusChanged As ConnectionStatusChangedDelegate

    Public Event RFIDReadPerformed As RFIDReadPerformedDelegate
    Public Event RFIDProcessTimeout As RFIDProcessTimeoutDelegate
    Public Event StatusChange As StatusChangeDelegate

#End Region

    Public Sub New()
        mWatchdogPeriod = LegacyOptions.TagLoggerWatchdogPeriod

        ' The flag is still False here, so a new manager is registered by Enable.
        If mDoEmailReport Then
            EmailInterface.AddClient(Me)
        End If

        ' Both queues are created here rather than on the worker thread because ThreadMain reads
        ' their WaitDequeue handles and LogTagObservation checks IsFull, which may happen before
        ' the thread starts.
        mInputQueue = New BlockingQueue(Of TagObservation)(LegacyOptions.MaxTeUnprocessed)
        mCtlMsgQueue = New BlockingQueue(Of ControlMessage)(LegacyOptions.MaxConsecutiveCycles)

    End Sub

    Public Overrides ReadOnly Property Name As String
        Get
            Return "RFID Reader Control"
        End Get
    End Property

    ''' <summary>
    ''' Only clears the flag that IsEnabled reports; no EmailInterface call is made.
    ''' </summary>
    Public Sub Disable()
        mDoEmailReport = False
    End Sub

    Public Sub Enable()
        ' Registration happens on every call, before the flag is set.
        EmailInterface.AddClient(Me)
        mDoEmailReport = True
    End Sub
    Public ReadOnly Property IsConnected As Boolean
        Get
            Return mIsConnected
        End Get
    End Property

    Private mIsConnected As Boolean
    Private mInputQueue As BlockingQueue(Of TagObservation)


    Protected mWasConnected As Boolean
    ''' <summary>
    ''' Written only by SetState. Its default is Initializing, the enum's zero value, so the first
    ''' SetState(Initializing) raises no StatusChange.
    ''' </summary>
    Protected mCurrentState As CtrlState
    Private mCtlMsgQueue As BlockingQueue(Of ControlMessage)

    Private mDB As RFIDWarehouseDB
    ''' <summary>
    ''' Created in Initialize on the worker thread. Observations are only processed after that,
    ''' because Initialize runs before the loop.
    ''' </summary>
    Private DB As SqlTagWriter
    Private mDoEmailReport As Boolean

    Public ReadOnly Property IsEnabled As Boolean
        Get
            Return mDoEmailReport
        End Get
    End Property

    ''' <summary>
    ''' Returns True when the observation was dropped because the queue was full, and False when it
    ''' was queued.
    ''' </summary>
    Public Function LogTagObservation(ByVal TagObs As TagObservation) As Boolean
        If mInputQueue.IsFull Then
            Log(LogLevel.Warning, My.Resources.TagLogManagerTe_LogMessage & mInputQueue.Count.ToString())
            Return True
        End If
        mInputQueue.Enqueue(TagObs.Clone())
        Return False
    End Function

    Public Function StopInventory(ByRef ErrMsg As String) As Boolean

    End Function
#Region "State Machine"

    ''' <summary>
    ''' Only InventoryStart and InventoryStop are routed to handlers. The other listed commands
    ''' match a case and produce no action.
    ''' </summary>
    Private Sub ProcessControlCommand(ByVal ControlMsg As ControlMessage)
        Select Case ControlMsg.Command
            Case ControlCommands.InventoryStart
                DoInventoryStart(ControlMsg)
            Case ControlCommands.InventoryStop
                DoInventoryStop(ControlMsg)
            Case ControlCommands.TagRead

            Case ControlCommands.ClearAntennaBuffer

            Case ControlCommands.AntennaFault

            Case ControlCommands.WriteTagStart

            Case ControlCommands.WriteTagStop

            Case ControlCommands.ProcessTimeout

            Case ControlCommands.ChangeRFPower

            Case ControlCommands.GetReaderStatus

        End Select
    End Sub

    Private Sub DoInventoryStart(ByVal ControlMsg As ControlMessage)

    End Sub

    Private Sub DoInventoryStop(ByVal ControlMsg As ControlMessage)

    End Sub

    Private Sub ProcessTagObservation(ByVal TagObs As TagObservation)
        ' The writer logs its own failures, so nothing further is done with its result here.
        Dim Written As Boolean = DB.WriteObservation(TagObs)
    End Sub

#End Region


#Region "IThreaded Members"

#Region "Thread Control Variables"

    Protected Overrides Sub ThreadMain()
        Dim ShutDown As Boolean = False

        ' The index order matters: 0 is shutdown, 1 is observations and 2 is control messages,
        ' which is what the Select below decodes.
        Dim WaitHandles As WaitHandle() = {ShutdownEvent, mInputQueue.WaitDequeue, mCtlMsgQueue.WaitDequeue}

        ' Must equal the array length: WaitHandleCount - 1 is 2 (control messages) and
        ' WaitHandleCount - 2 is 1 (observations).
        Dim WaitHandleCount As Integer = 3
        Dim WaitHandleIndex As Integer

        Initialize()

        Do Until ShutDown
            Try
                ' Checked before draining, so once shutdown is signalled no more queued items are
                ' processed. Continue Do re-tests ShutDown and leaves the loop.
                If ShutdownEvent.WaitOne(Core.EmbeddedBlob.ReadInt32(4220), Core.EmbeddedBlob.ReadInt32(4224) <> 0) Then

                    ShutDown = True
                    Continue Do
                End If

                ' All pending observations are handled before any command, so a command waits
                ' behind whatever observations are queued at that moment.
                Do Until mInputQueue.IsEmpty

                    ProcessTagObservation(mInputQueue.Dequeue)

                Loop

                Do Until mCtlMsgQueue.IsEmpty

                    ProcessControlCommand(mCtlMsgQueue.Dequeue())

                Loop


                ' Returns the index of a signalled handle, or WaitTimeout after mWatchdogPeriod.
                ' The work happens when the loop comes back to the drains above. For example, a
                ' new observation returns 1, matches WaitHandleCount - 2, and is written on the
                ' next pass.
                WaitHandleIndex = WaitHandle.WaitAny(WaitHandles, mWatchdogPeriod, True)

                Select Case WaitHandleIndex
                    Case WaitHandleCount - 1
                        'Handle Control Messages 
                    Case WaitHandleCount - 2
                        'Handle Observations
                    Case WHI_BaseThreadEvent, [WaitHandle].WaitTimeout

                    Case Else

                End Select

            Catch ex As Exception
                ' The exception does not end the loop. The state becomes Errored and the next pass
                ' starts again with the shutdown check.
                SetState(CtrlState.Errored)
                Log(LogLevel.Error, Core.ResourceLoader.GetString(4897), ex.ToString)
            End Try
        Loop

        ' Stopped is set after WrapUp, so it is the last StatusChange that listeners see.
        WrapUp()

        SetState(CtrlState.Stopped)
    End Sub

    ''' <summary>
    ''' Raises StatusChange only when the value changes, but always stores it. For example, two
    ''' failures in a row give Errored, Errored, which raises one event.
    ''' </summary>
    Protected Sub SetState(ByVal NewState As CtrlState)

        If mCurrentState = NewState Then

        Else
            RaiseEvent StatusChange(Me, NewState)
        End If

        mCurrentState = NewState
    End Sub

#Region "ProgramLogic"

    Private Sub Initialize()
        SetState(CtrlState.Initializing)


        DB = New SqlTagWriter
        ' The writer gets its connection string from LegacyOptions.DatabaseSettings before the
        ' loop sends it any observation.
        LegacyOptions.ConfigureSqlConnectionManager(DB, LegacyOptions.DatabaseSettings.ConnectionString, Core.EmbeddedBlob.ReadInt32(4276))

    End Sub

    Private Function ReconnectToReaders() As Boolean
        Return False
    End Function
    Private Function DisconnectFromReaders() As Boolean
        Return False
    End Function

    Private Sub WrapUp()

        ' Reports disconnected whatever the value of mIsConnected.
        RaiseEvent ConnectionStatusChanged(Me, False)

    End Sub
#End Region

#End Region

#End Region

    ''' <summary>
    ''' Runs its statements through the ExecuteQuery and ExecuteNonQuery methods it inherits from
    ''' SqlConnectionManager.
    ''' </summary>
    Private NotInheritable Class SqlTagWriter
        Inherits SqlConnectionManager

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Looks the tag up by TagID. With no row, it inserts one. With a row whose reader, antenna
        ''' or location differs, it updates that row. With a matching row, it writes nothing and
        ''' returns True. Every insert or update is followed by a log row. A caught exception sets
        ''' the result to False but does not stop later steps.
        ''' </summary>
        Public Function WriteObservation(ByVal TagObs As TagObservation) As Boolean
            Dim Result As Boolean = True
            Dim SQL As String = Nothing
            Dim WriteLog As Boolean = False
            Dim Reader As SqlDataReader = Nothing

            If TagObs.TagID Is Nothing Then
                ' Returns a configured value without touching the database.
                Return Core.EmbeddedBlob.ReadInt32(4328) <> 0
            End If

            Try
                SQL = String.Format(Core.ResourceLoader.GetString(5214), AsValueString(TagObs.TagID, Core.EmbeddedBlob.ReadInt32(4332), Core.EmbeddedBlob.ReadInt32(4336) <> 0))
                Reader = ExecuteQuery(SQL)
            Catch ex As Exception
                Result = False
                Log(LogLevel.Error, Core.ResourceLoader.GetString(5323), SQL, ex.ToString)
            End Try

            ' Reader stays Nothing when the lookup threw, so the method returns False with no
            ' insert attempted.
            If Reader Is Nothing Then
                Return Result
            End If

            If Not Reader.HasRows Then
                ' Closed before the next command because an open SqlDataReader holds its
                ' connection.
                Reader.Close()
                WriteLog = True
                Try
                    SQL = String.Format(Core.ResourceLoader.GetString(5442),
                                        AsValueString(TagObs.Timestamp, Core.ResourceLoader.GetString(5758), Core.EmbeddedBlob.ReadInt32(4372) <> 0),
                                        AsValueString(TagObs.TagID, Core.EmbeddedBlob.ReadInt32(4380), Core.EmbeddedBlob.ReadInt32(4384) <> 0),
                                        AsValueString(TagObs.LocationName, Core.EmbeddedBlob.ReadInt32(4392), Core.EmbeddedBlob.ReadInt32(4396) <> 0),
                                        AsValueString(TagObs.EPCData, Core.EmbeddedBlob.ReadInt32(4404), Core.EmbeddedBlob.ReadInt32(4408) <> 0),
                                        AsValueString(TagObs.ReaderId, Core.EmbeddedBlob.ReadInt32(4416), Core.EmbeddedBlob.ReadInt32(4420) <> 0),
                                        CStr(TagObs.Antenna),
                                        CStr(TagObs.RSSI))
                    Dim RowsAffected As Integer = ExecuteNonQuery(SQL)
                Catch ex As Exception
                    Result = False
                    Log(LogLevel.Error, Core.ResourceLoader.GetString(5323), SQL, ex.ToString)
                End Try
            ElseIf Reader.HasRows Then
                ' Only the first returned row is read.
                Dim RowRead As Boolean = Reader.Read()
                Dim CurrentReaderId As String = CStr(Reader(Core.ResourceLoader.GetString(5805)))
                Dim CurrentAntenna As Integer = CInt(Reader(Core.ResourceLoader.GetString(5822)))
                Dim CurrentLocation As String = CStr(Reader(Core.ResourceLoader.GetString(2178)))
                Reader.Close()

                ' The test is True if any one of reader id, antenna or location differs. For
                ' example, a tag stored on antenna 1 and now seen on antenna 2 is updated and
                ' logged.
                If (CurrentReaderId = TagObs.ReaderId) = False Or (CurrentAntenna = TagObs.Antenna) = False Or (CurrentLocation = TagObs.LocationName) = False Then
                    WriteLog = True
                    Try
                        SQL = String.Format(Core.ResourceLoader.GetString(5837),
                                            AsValueString(TagObs.Timestamp, Core.ResourceLoader.GetString(5758), Core.EmbeddedBlob.ReadInt32(4492) <> 0),
                                            AsValueString(TagObs.LocationName, Core.EmbeddedBlob.ReadInt32(4500), Core.EmbeddedBlob.ReadInt32(4504) <> 0),
                                            AsValueString(TagObs.ReaderId, Core.EmbeddedBlob.ReadInt32(4512), Core.EmbeddedBlob.ReadInt32(4516) <> 0),
                                            CStr(TagObs.Antenna),
                                            CStr(TagObs.RSSI),
                                            AsValueString(TagObs.TagID, Core.EmbeddedBlob.ReadInt32(4532), Core.EmbeddedBlob.ReadInt32(4536) <> 0))
                        ExecuteNonQuery(SQL)
                    Catch ex As Exception
                        Result = False
                        Log(LogLevel.Error, Core.ResourceLoader.GetString(5323), SQL, ex.ToString)
                    End Try
                End If
            End If

            ' WriteLog is set before each Try, so the log row is attempted even when the insert or
            ' update failed. Reader is not Nothing here because of the earlier return.
            If WriteLog Then
                If Not Reader.IsClosed Then
                    Reader.Close()
                End If
                Try
                    SQL = String.Format(Core.ResourceLoader.GetString(6095),
                                        AsValueString(TagObs.Timestamp, Core.ResourceLoader.GetString(5758), Core.EmbeddedBlob.ReadInt32(4568) <> 0),
                                        AsValueString(TagObs.TagID, Core.EmbeddedBlob.ReadInt32(4576), Core.EmbeddedBlob.ReadInt32(4580) <> 0),
                                        AsValueString(TagObs.LocationName, Core.EmbeddedBlob.ReadInt32(4588), Core.EmbeddedBlob.ReadInt32(4592) <> 0),
                                        AsValueString(TagObs.EPCData, Core.EmbeddedBlob.ReadInt32(4600), Core.EmbeddedBlob.ReadInt32(4604) <> 0),
                                        AsValueString(TagObs.ReaderId, Core.EmbeddedBlob.ReadInt32(4612), Core.EmbeddedBlob.ReadInt32(4616) <> 0),
                                        CStr(TagObs.Antenna),
                                        CStr(TagObs.RSSI))
                    Dim LogRowsAffected As Integer = ExecuteNonQuery(SQL)
                Catch ex As Exception
                    Result = False
                    Log(LogLevel.Error, Core.ResourceLoader.GetString(5323), SQL, ex.ToString)
                End Try
            End If

            ' True only if no statement threw.
            Return Result
        End Function
    End Class

End Class
End Namespace
