' Runs an RFID reader over LLRP from a single worker thread. Public methods only put CtrlEvent
' items on a bounded queue. ThreadMain connects and initializes the reader whenever it is
' disconnected. Otherwise it drains that queue, handles a limited number of tag report batches,
' then waits for shutdown, more work, or a poll signal. Reports from the LLRPComm callback are
' moved onto the worker through a second queue. Each read or inventory start deletes all specs on
' the reader, builds a fresh ROSpec from mAntennaConfig under the single ROSPEC_ID and enables it,
' and stop handshakes go through AutoResetEvents that the WithWait methods block on.
Imports System.Threading
Imports RenleTro
Imports RenleTro.Logger
Imports RenleTro.RFID
Imports RenleTro.RFID.EPCglobal
Imports RenleTro.RFID.EPCglobal.TDS
Imports RenleTro.RFID.EPCglobal.LLRP
Imports RenleTro.RFID.Impinj.LLRP

Namespace Warehouse_Inventory
Partial Public Class LLRPControl
    Inherits RenleTro.Threading.ThreadManager

    ''' <summary>
    ''' Commands and notices carried by CtrlEvent through mEventQueue. HandleCtrlEvent acts on
    ''' ReadTag, CancelReadTag, TagRead, ReadTagStart, ReadTagStop, TagsRead, InventoryStart,
    ''' InventoryStop and GetReaderStatus; any other id passes through its Select Case with no
    ''' action.
    ''' </summary>
    Public Enum CtrlEventId
        ReadTag
        CancelReadTag
        TagRead
        FinishRecodeStart
        FinishRecodeStop
        RecodeTagStart
        RecodeTagStop
        TagRecoded
        ReadTagStart
        ReadTagStop
        TagsRead
        InventoryStart
        InventoryStop
        ProcessTimeout
        GetReaderStatus
    End Enum

    ''' <summary>
    ''' One queued command. The type of Data depends on EventId: a ReadTagRequest for ReadTag and
    ''' CancelReadTag, a List(Of TagReportData) for TagRead, a List(Of TagActivity) for TagsRead and
    ''' a boxed Integer reader mode for InventoryStart.
    ''' </summary>
    Public Class CtrlEvent
        Public EventId As CtrlEventId
        Public Data As Object

        Public Sub New(ByVal EventId As CtrlEventId)
            Me.New(EventId, Nothing)
        End Sub
        Public Sub New(ByVal EventId As CtrlEventId, ByVal Data As Object)
            Me.EventId = EventId
            Me.Data = Data
        End Sub

        ''' <summary>
        ''' Produces the event id alone, or the id and payload joined by a colon, for example
        ''' "InventoryStart: 3" for reader mode 3.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim DataStr As String = EventId.ToString
            If (Me.Data IsNot Nothing) Then
                DataStr = String.Concat(DataStr, ": ", Data.ToString)
            End If
            Return DataStr
        End Function
    End Class

    ''' <summary>
    ''' States passed to SetState and reported to listeners through StatusChange; mCurrentState
    ''' starts at Idle.
    ''' </summary>
    Public Enum CtrlState
        Idle
        Initializing
        ReadingTag
        FinishRecodingTag
        RecodingTag
        KillingTag
        WritingTag
        RewritingTag
        Inventory
        GetReaderStatus
        Stopped
        Faulted
    End Enum

    ''' <summary>
    ''' Plain snapshot of one antenna as built by GetAntennaStatus, so a caller can keep it without
    ''' touching the live AntennaControl.
    ''' </summary>
    Public Class AntennaStatus
        Public Available As Boolean
        Public Active As Boolean
        Public TxPower_dBm As Double

        Public Sub New(ByVal Available As Boolean, _
                       ByVal Active As Boolean, _
                       ByVal TxPower_dBm As Double)
            Me.Available = Available
            Me.Active = Active
            Me.TxPower_dBm = TxPower_dBm
        End Sub
        ''' <summary>
        ''' Copy constructor behind Clone; all three fields are value types, so the copy does not
        ''' share state with the source.
        ''' </summary>
        Public Sub New(ByVal AntennaStatus As LLRPControl.AntennaStatus)
            Me.Available = AntennaStatus.Available
            Me.Active = AntennaStatus.Active
            Me.TxPower_dBm = AntennaStatus.TxPower_dBm
        End Sub

        Public Function Clone() As AntennaStatus
            Return New AntennaStatus(Me)
        End Function
    End Class
    ''' <summary>
    ''' Per-antenna runtime state. An antenna counts as valid once it has an AccessSpec, and its
    ''' enabled flag is a ManualResetEvent so it can be tested without locking; while enabled it
    ''' hands the next tag it sees to the ReadTagRequest given to Enable.
    ''' </summary>
    Public Class AntennaControl
        Protected mAntennaId As Integer
        Protected mTxPowerIndex As Integer
        Protected mTxPower_dBm As Double
        Protected mAccessSpec As AccessSpec
        Protected mEnabledEvent As ManualResetEvent
        Protected mReadTagRequest As LLRPControl.ReadTagRequest
        Protected mStartReadTime As DateTime
        Protected mTotalElapsedTimes As Double = 0.0#
        Protected mNumReads As Integer = 0

        Public Sub New(ByVal AntennaId As Integer, _
                       ByVal TxPowerIndex As Integer, _
                       ByVal TxPower_dBm As Double)
            mAntennaId = AntennaId
            mTxPowerIndex = TxPowerIndex
            mTxPower_dBm = TxPower_dBm
            mAccessSpec = Nothing
            ' The event starts unsignaled, so a new antenna reports IsEnabled False until Enable
            ' is called.
            mEnabledEvent = New ManualResetEvent(False)
            mReadTagRequest = Nothing
        End Sub
        Public ReadOnly Property AntennaId As Integer
            Get
                Return mAntennaId
            End Get
        End Property
        Public ReadOnly Property TxPowerIndex As Integer
            Get
                Return mTxPowerIndex
            End Get
        End Property
        Public ReadOnly Property TxPower_dBm As Double
            Get
                Return mTxPower_dBm
            End Get
        End Property
        Public ReadOnly Property IsValid As Boolean
            Get
                ' True exactly when an AccessSpec has been assigned; assigning Nothing makes the
                ' antenna invalid again.
                Return ((Me.AccessSpec Is Nothing) = False)
            End Get
        End Property
        Public Property AccessSpec As AccessSpec
            Get
                Return mAccessSpec
            End Get
            Set(ByVal NewValue As AccessSpec)
                mAccessSpec = NewValue
            End Set
        End Property
        Public ReadOnly Property IsEnabled As Boolean
            Get
                ' WaitOne(0) tests the signal without blocking, which turns the event into a
                ' readable flag.
                Return mEnabledEvent.WaitOne(0)
            End Get
        End Property
        ''' <summary>
        ''' The request and start time are stored before the event is set, so code that sees
        ''' IsEnabled True already finds mReadTagRequest in place.
        ''' </summary>
        Public Sub Enable(ByVal ReadTagReq As LLRPControl.ReadTagRequest)
            mReadTagRequest = ReadTagReq
            mStartReadTime = DateTime.Now
            Dim SetRes As Boolean = mEnabledEvent.Set()
        End Sub
        Public Sub Disable()
            Dim ResetRes As Boolean = mEnabledEvent.Reset()
        End Sub
        ''' <summary>
        ''' Only the first tag after Enable is taken: the antenna disables itself first, so later
        ''' calls do nothing until Enable runs again. The tag is added to the request's list and
        ''' SetComplete then releases anyone blocked in WaitForComplete.
        ''' </summary>
        Public Sub SetTagData(ByVal TagData As RenleTro.RFID.EPCglobal.TDS.EPCMemory)
            If (Me.IsEnabled = True) Then
                Me.Disable()
                mReadTagRequest.TagDataList.Add(TagData)
                mReadTagRequest.SetComplete()
            End If
        End Sub
    End Class
    ''' <summary>
    ''' Parameters of one write. The constructors keep the result of TagData.Clone rather than the
    ''' caller's reference.
    ''' </summary>
    Protected Class WriteTagRequest
        Public AntennaId As UInt16
        Public ReWrite As Boolean
        Public TagData As RenleTro.RFID.EPCglobal.TDS.EPCEncoding
        Public Timeout_ms As UInt32

        Public Sub New(ByVal AntennaId As UInt16, ByVal TagData As RenleTro.RFID.EPCglobal.TDS.EPCEncoding, ByVal ReWrite As Boolean, ByVal Timeout_ms As UInt32)
            Me.AntennaId = AntennaId
            Me.TagData = TagData.Clone
            Me.ReWrite = ReWrite
            Me.Timeout_ms = Timeout_ms
        End Sub
        Public Sub New(ByVal NewValue As LLRPControl.WriteTagRequest)
            Me.AntennaId = NewValue.AntennaId
            Me.TagData = NewValue.TagData.Clone
            Me.ReWrite = NewValue.ReWrite
            Me.Timeout_ms = NewValue.Timeout_ms
        End Sub
    End Class
    ''' <summary>
    ''' One timed read. DurationTime_ms becomes the AISpec stop duration in BuildROSpec(UInt32).
    ''' TagDataList collects tags delivered through AntennaControl.SetTagData. The completion event
    ''' is manual-reset, so once set, IsComplete and every later wait report True at once.
    ''' </summary>
    Public Class ReadTagRequest
        Public AntennaId As Integer
        Public TagDataList As List(Of RenleTro.RFID.EPCglobal.TDS.EPCMemory)
        Public DurationTime_ms As UInteger = 0
        Protected mReadCompleteEvent As ManualResetEvent

        ''' <summary>
        ''' Fills the list before any antenna can add to it. A request made by ReadTag() carries
        ''' 30000 ms, and ReadTag(UInt16) caps it at 65535.
        ''' </summary>
        Public Sub New(ByVal DurationTime_ms As UInteger)
            Me.DurationTime_ms = DurationTime_ms
            Me.TagDataList = New List(Of EPCMemory)
            Me.mReadCompleteEvent = New ManualResetEvent(False)
        End Sub

        Public ReadOnly Property IsComplete As Boolean
            Get
                Return mReadCompleteEvent.WaitOne(0)
            End Get
        End Property
        Public ReadOnly Property WaitHandle As System.Threading.WaitHandle
            Get
                Return mReadCompleteEvent
            End Get
        End Property
        ''' <summary>
        ''' Returns False if the timeout passes first. Per WaitHandle.WaitOne, -1 waits without
        ''' limit and 0 only tests the flag.
        ''' </summary>
        Public Function WaitForComplete(ByVal Timeout_ms As Integer) As Boolean
            Return mReadCompleteEvent.WaitOne(Timeout_ms)
        End Function
        Public Sub SetComplete()
            Dim SetRes As Boolean = mReadCompleteEvent.Set()
        End Sub
    End Class
    ''' <summary>
    ''' Parameters and completion flag for killing one tag. Like the read request, the flag is
    ''' manual-reset and stays signaled once SetComplete is called.
    ''' </summary>
    Protected Class KillTagRequest
        Public AntennaId As UInt16
        Public TagToKill As RenleTro.RFID.EPCglobal.TDS.EPCEncoding
        Public KillPassword As UInt32
        Public TagDataList As List(Of RenleTro.RFID.EPCglobal.TDS.EPCMemory)
        Protected mKillCompleteEvent As ManualResetEvent

        Public Sub New(ByVal AntennaId As UInt16, _
                       ByVal TagToKill As RenleTro.RFID.EPCglobal.TDS.EPCEncoding, _
                       ByVal KillPassword As UInt32)
            Me.AntennaId = AntennaId
            Me.TagToKill = TagToKill.Clone
            Me.KillPassword = KillPassword
            Me.mKillCompleteEvent = New ManualResetEvent(False)
        End Sub
        Public ReadOnly Property IsComplete As Boolean
            Get
                Return mKillCompleteEvent.WaitOne(0)
            End Get
        End Property
        Public ReadOnly Property WaitHandle As System.Threading.WaitHandle
            Get
                Return mKillCompleteEvent
            End Get
        End Property
        Public Function WaitForComplete(ByVal Timeout_ms As Integer) As Boolean
            Return mKillCompleteEvent.WaitOne(Timeout_ms)
        End Function
        Public Sub SetComplete()
            Dim SetRes As Boolean = mKillCompleteEvent.Set()
        End Sub
    End Class

    'events
    Public Delegate Sub ConnectionStatusChangedDelegate(ByVal sender As LLRPControl, ByVal IsConnected As Boolean)
    Public Delegate Sub InventoryTagReadDelegate(ByVal sender As LLRPControl, ByVal Tag As TagActivity)
    Public Delegate Sub RFIDTagsReadDelegate(ByVal sender As LLRPControl, ByVal TagList As List(Of TagActivity))
    Public Delegate Sub StatusChangeDelegate(ByVal sender As LLRPControl, ByVal Status As LLRPControl.CtrlState)
    Public Delegate Sub WriteDataResponseDelegate(ByVal sender As LLRPControl, ByVal Status As Boolean, ByVal DataWritten As EPCEncoding, ByVal FailedMsg As String)
    Public Delegate Sub KillTagResponseDelegate(ByVal sender As LLRPControl, ByVal TagKilled As EPCEncoding, ByVal Status As Boolean, ByVal FailedMsg As String)
    Public Delegate Sub RFIDProcessTimeoutDelegate(ByVal sender As LLRPControl)

    ''' <summary>
    ''' Events raised in this file are raised from the worker thread, such as StatusChange from
    ''' SetState and RFIDTagsRead from HandleCtrlEvent. Handlers therefore run on that thread and
    ''' must marshal to a UI thread themselves, and must not block on the WithWait methods.
    ''' </summary>
    Public Event ConnectionStatusChanged As ConnectionStatusChangedDelegate
    Public Event InventoryTagRead As InventoryTagReadDelegate
    Public Event RFIDTagsRead As RFIDTagsReadDelegate
    Public Event StatusChange As StatusChangeDelegate
    Public Event WriteDataResponse As WriteDataResponseDelegate
    Public Event KillTagResponse As KillTagResponseDelegate
    Public Event RFIDProcessTimeout As RFIDProcessTimeoutDelegate

    ''' <summary>
    ''' Every ROSpec built here uses this id, and Enable and Start refer to it. DeleteAllSpecs runs
    ''' before each build, so at most one of these specs is on the reader at a time.
    ''' </summary>
    Protected Const ROSPEC_ID As UInt32 = 14220
    Protected Const MIN_WAKEUP_INTERVAL_MS As Integer = 10000
    Protected Const MAX_WAKEUP_INTERVAL_MS As Integer = 60000
    Protected Const DEFAULT_WAKEUP_INTERVAL_MS As Integer = 60000
    Private mLicenseCode As String
    Private mLicenseInfo As ReaderCryptoLicense
    ''' <summary>
    ''' Idle timeout for the WaitAny in ThreadMain. When nothing happens for this long, a
    ''' capabilities request is sent as a liveness check. The default is 60000 ms, so a dead link
    ''' can go unnoticed for up to a minute.
    ''' </summary>
    Protected mWakeupInterval As Integer = DEFAULT_WAKEUP_INTERVAL_MS
    ''' <summary>
    ''' Set True after the first successful InitDevice and not cleared again in this class.
    ''' </summary>
    Protected mWasConnected As Boolean = False
    Protected Const MAX_ANTENNAS As Integer = 32

    ''' <summary>
    ''' Nothing while disconnected. ConnectLLRP creates it with handlers attached, and
    ''' HandleDeviceConnectFail detaches them and drops it, which makes IsConnected False and sends
    ''' the next ThreadMain pass into reconnection.
    ''' </summary>
    Protected mLLRPComm As LLRPComm = Nothing
    Protected mRdrConfig As ReaderConfiguration_LLRP = New ReaderConfiguration_LLRP
    Protected mRdrCap As ReaderCapabilities = New ReaderCapabilities
    Protected mIPAddress As String
    ''' <summary>
    ''' Serial connection settings, used by HandleDeviceInitFail only when mIPAddress is not set.
    ''' </summary>
    Protected mPortName As String
    Protected mBaudRate As Integer
    Protected mROSpec As ROSpec
    ''' <summary>
    ''' Bounded at 100 items by the constructor. Public methods on any thread enqueue and only
    ''' ThreadMain dequeues, so every reader command runs on the worker thread.
    ''' </summary>
    Protected mEventQueue As Utility.BlockingQueue(Of LLRPControl.CtrlEvent)
    ''' <summary>
    ''' Each item is the TagReportData list of one RO_ACCESS_REPORT, enqueued by the LLRPComm
    ''' callback and dequeued in ThreadMain.
    ''' </summary>
    Protected mTagReportDataQueue As Utility.BlockingQueue(Of List(Of TagReportData))
    Protected mTagQueue As Utility.BlockingQueue(Of TagActivity)
    Protected mCurrentState As LLRPControl.CtrlState = LLRPControl.CtrlState.Idle
    ''' <summary>
    ''' Reader-wide defaults used by SetReaderConfiguration to choose the nearest power and
    ''' sensitivity table entries during initialization.
    ''' </summary>
    Protected mTxPower_dBm As Double = 30.0
    Protected mRxSensitivity_dBm As Integer = 80

    'antenna info
    Protected mAntennaConfig As SortedList(Of Integer, ReaderAntennaConfig) = New SortedList(Of Integer, ReaderAntennaConfig)
    ''' <summary>
    ''' Cleared at the start of InitDevice and filled by BuildAntennaControlList, so it reflects the
    ''' reader of the last successful or partial initialization.
    ''' </summary>
    Protected mAntennaControlList As SortedList(Of Integer, AntennaControl) = New SortedList(Of Integer, AntennaControl)

    'write specs 
    Protected Const KILL_PASSWORD As UInt32 = &HDEADC0DEUI
    Protected Shared ReadOnly KILL_PASSWORD_ARRAY() As UInt16 = New UInt16() {&HDEAD, &HBEEF}
    Protected Shared ReadOnly KILL_PASSWORD_LIST As List(Of UInt16) = RenleTro.Data.BaseClasses.DataBase.ToArrayList(KILL_PASSWORD_ARRAY)
    Protected mWriteTagReq As WriteTagRequest
    Protected mTagToWrite As String
    Protected mAccessSpec As AccessSpec
    Protected mTagToKill As RenleTro.RFID.EPCglobal.TDS.EPCEncoding
    ''' <summary>
    ''' Set only after a successful inventory start and reset by HandleInventoryStop. While set,
    ''' every report batch processed also sets mPollReader.
    ''' </summary>
    Protected mInventoryRunning As ManualResetEvent = New ManualResetEvent(False)

    ''' <summary>
    ''' Fourth handle in the ThreadMain wait list. Being auto-reset, WaitAny clears it when it
    ''' returns index 3, and several Set calls before that wait merge into one PollReader call.
    ''' </summary>
    Protected mPollReader As AutoResetEvent = New AutoResetEvent(False)
    ''' <summary>
    ''' Set by HandleCancelReadTagRequest and HandleInventoryStop and waited on by both
    ''' StopReadTagWithWait and StopInventoryWithWait. One signal releases one waiter, and a signal
    ''' nobody waited for satisfies the next wait at once.
    ''' </summary>
    Protected mReadTagStopped As AutoResetEvent = New AutoResetEvent(False)
    Protected mWriteTagStopped As AutoResetEvent = New AutoResetEvent(False)
    Protected mKillTagStopped As AutoResetEvent = New AutoResetEvent(False)
    Protected Const ThreadSleep As Integer = 250

    ''' <summary>
    ''' Only stores settings and creates the two internal queues of 100 items each; no reader I/O
    ''' happens here, since connecting is done by ThreadMain.
    ''' </summary>
    Public Sub New(ByVal IPAddress As String, _
                   ByVal LicenseCode As String, _
                   ByVal TagActivityQueue As Utility.BlockingQueue(Of TagActivity))
        mIPAddress = IPAddress
        mLicenseCode = LicenseCode
        mTagQueue = TagActivityQueue
        mEventQueue = New Utility.BlockingQueue(Of LLRPControl.CtrlEvent)(100)
        mTagReportDataQueue = New Utility.BlockingQueue(Of List(Of TagReportData))(100)
    End Sub

#Region " Properties "
    Public Property IPAddress As String
        Get
            Return mIPAddress
        End Get
        Set(ByVal NewValue As String)
            mIPAddress = NewValue
        End Set
    End Property
    ''' <summary>
    ''' False both when no LLRPComm exists and when it reports a dropped link; ThreadMain uses this
    ''' to choose between reconnecting and normal work.
    ''' </summary>
    Public ReadOnly Property IsConnected() As Boolean
        Get
            If (mLLRPComm Is Nothing) OrElse (mLLRPComm.IsConnected = False) Then
                Return False
            End If
            Return True
        End Get
    End Property
    Public ReadOnly Property Id As String
        Get
            Return mRdrConfig.ReaderId
        End Get
    End Property
    ''' <summary>
    ''' Maps four known numeric manufacturer codes to names; any other code comes back as its
    ''' decimal text.
    ''' </summary>
    Public ReadOnly Property MfrName As String
        Get
            Select Case mRdrCap.DeviceManufacturer
                Case 25882
                    Return "Impinj"
                Case 12009
                    Return "Intellident"
                Case 47496
                    Return "Alien"
                Case 6431
                    Return "Symbol"
                Case Else
                    Return Me.mRdrCap.DeviceManufacturer.ToString
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Maps model codes 0 to 7 to fixed names; any other code is returned as its number in text.
    ''' </summary>
    Public ReadOnly Property ModelName As String
        Get
            Select Case mRdrCap.ModelName
                Case 0
                    Return "Impinj"
                Case 1
                    Return "R420"
                Case 2
                    Return "R220"
                Case 3
                    Return "psha"
                Case 4
                    Return "AE"
                Case 5
                    Return "GL"
                Case 6
                    Return "SkyToll"
                Case 7
                    Return "ATWS"
                Case Else
                    Return Me.mRdrCap.ModelName.ToString
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Falls back to a fixed label when the capabilities carry no firmware text, for example before
    ''' InitDevice has read them.
    ''' </summary>
    Public ReadOnly Property FirmwareVersion As String
        Get
            If (mRdrCap.FirmwareVersion.IsNotSet) Then
                Return "Impinj"
            End If
            Return mRdrCap.FirmwareVersion
        End Get
    End Property
    Public ReadOnly Property ImpinjDetVer As ImpinjDetailedVersion
        Get
            Return mRdrCap.ImpinjDetailVersion
        End Get
    End Property
    Public ReadOnly Property NumAntennas() As Integer
        Get
            Return mRdrCap.MaxSupportedAntennas
        End Get
    End Property
    ''' <summary>
    ''' Prefers the serial number from the detailed version, then the configured IP address, then a
    ''' bare label, so the name stays usable before the first connection.
    ''' </summary>
    Public Overrides ReadOnly Property Name As String
        Get
            If (mRdrCap IsNot Nothing) AndAlso (mRdrCap.ImpinjDetailVersion IsNot Nothing) Then
                Return String.Concat("Impinj: ", mRdrCap.ImpinjDetailVersion.SerialNumber)
            End If
            If mIPAddress.IsNotSet = False Then
                Return String.Concat("Impinj: ", mIPAddress)
            End If
            Return "Impinj"
        End Get
    End Property
    Public ReadOnly Property IsIdle As Boolean
        Get
            Return (mCurrentState = LLRPControl.CtrlState.Idle)
        End Get
    End Property
    Public ReadOnly Property IsLicenseValid As Boolean
        Get
            ' No license information exists until InitDevice completes, and until then the license
            ' counts as valid.
            If (mLicenseInfo Is Nothing) Then
                Return True
            End If
            Return (mLicenseInfo.LicenseStatus = CryptoLicenseErrorCode.VALID)
        End Get
    End Property
    Public ReadOnly Property SerialNumber As String
        Get
            ' Empty string while the capabilities or their detailed version are absent, so callers
            ' never get Nothing.
            If (mRdrCap Is Nothing) OrElse (mRdrCap.ImpinjDetailVersion Is Nothing) Then
                Return ""
            End If
            Return mRdrCap.ImpinjDetailVersion.SerialNumber
        End Get
    End Property

    Friend ReadOnly Property ReaderConfig As ReaderConfiguration_LLRP
        Get
            Return mRdrConfig
        End Get
    End Property

#End Region

#Region " Antenna Configuration "
    Public Sub ClearAntennaConfiguration()
        Me.mAntennaConfig.Clear()
    End Sub
    ''' <summary>
    ''' Accepts 1 through MaxSupportedAntennas inclusive. With 4 antennas reported, ids 1 to 4 pass
    ''' and 0 and 5 fail.
    ''' </summary>
    Public Function IsValidAntennaId(ByVal AntennaId As Integer) As Boolean
        If (1 > AntennaId OrElse AntennaId > mRdrCap.MaxSupportedAntennas) Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Updates the existing entry in place or adds a new one; the new values are used by the next
    ''' read or inventory start, which rebuilds the ROSpec from this list.
    ''' </summary>
    Public Sub SetAntennaConfiguration(ByVal AntennaId As Integer, ByVal TxPower_dBm As Double, ByVal RxSensitivity_dBm As Integer)
        If (mAntennaConfig.ContainsKey(AntennaId) = True) Then
            mAntennaConfig(AntennaId).TxPower_dBm = TxPower_dBm
            mAntennaConfig(AntennaId).RxSensitivity_dBm = RxSensitivity_dBm
        Else
            mAntennaConfig.Add(AntennaId, New ReaderAntennaConfig(TxPower_dBm, RxSensitivity_dBm))
        End If
    End Sub
    ''' <summary>
    ''' Returns 30 dBm for an antenna with no entry; the single-precision literal widens exactly to
    ''' the Double 30.0.
    ''' </summary>
    Public Function GetAntennaTxPower(ByVal AntennaId As Integer) As Double
        If (mAntennaConfig.ContainsKey(AntennaId) = True) Then
            Return mAntennaConfig(AntennaId).TxPower_dBm
        End If
        Return 30.0F
    End Function
    ''' <summary>
    ''' Returns -70 for an antenna with no entry.
    ''' </summary>
    Public Function GetAntennaRxSensitivity(ByVal AntennaId As Integer) As Integer
        If (mAntennaConfig.ContainsKey(AntennaId) = True) Then
            Return mAntennaConfig(AntennaId).RxSensitivity_dBm
        End If
        Return -70
    End Function
    ''' <summary>
    ''' Returns Nothing for an id with no AntennaControl, which is every id before InitDevice has
    ''' built the list.
    ''' </summary>
    Public Function GetAntennaStatus(ByVal AntennaId As Integer) As AntennaStatus
        Dim Status As AntennaStatus = Nothing
        If (mAntennaControlList.ContainsKey(AntennaId) = True) Then
            Dim Ctrl As AntennaControl = mAntennaControlList(AntennaId)
            If (Ctrl IsNot Nothing) Then
                Status = New AntennaStatus(Ctrl.IsValid, Ctrl.IsEnabled, Ctrl.TxPower_dBm)
            End If
        End If
        Return Status
    End Function
#End Region

#Region " Public Methods "
    Public Sub ReadTag()
        ' 30000 ms fits the UInt16 parameter, whose largest value is 65535.
        Me.ReadTag(30000)
    End Sub
    ''' <summary>
    ''' Returns at once. The worker later deletes all specs, builds a ROSpec whose AISpec stops
    ''' after Timeout_ms, then adds, enables and starts it.
    ''' </summary>
    Public Sub ReadTag(ByVal Timeout_ms As UInt16)
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.ReadTag, New ReadTagRequest(Timeout_ms)))
    End Sub
    ''' <summary>
    ''' Enqueues the stop and then blocks the caller for up to Timeout_ms until the worker has
    ''' deleted the specs. Called on the worker thread, for example from an event handler, it always
    ''' times out, since the stop cannot run while the worker waits.
    ''' </summary>
    Public Function StopReadTagWithWait(Optional ByVal Timeout_ms As Integer = 1500) As Boolean
        Dim Status As Boolean = FAILED
        Me.StopReadTag()
        If (mReadTagStopped.WaitOne(Timeout_ms, SignaledState.Signaled) = True) Then
            Status = SUCCESS
        Else
            LOG.Add(LogLevel.Warning, "LLRPControl.CancelReadTagWithWait: Failed")
        End If
        Return Status
    End Function
    Public Sub StopReadTag()
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.ReadTagStop))
    End Sub
    ''' <summary>
    ''' Enqueues ReadTagStart. The worker then builds the parameterless ROSpec, whose stop is
    ''' DesiredRfidDurationTime_ms, enables it and requests a reader poll.
    ''' </summary>
    Public Sub StartReadTag(ByVal TimeOut_ms As Integer)
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.ReadTagStart))
    End Sub

    ''' <summary>
    ''' ReaderMode travels boxed in the event data and picks the singulation and search settings in
    ''' BuildROSpec(Integer).
    ''' </summary>
    Public Sub StartInventory(ByVal ReaderMode As Integer)
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.InventoryStart, ReaderMode))
    End Sub
    ''' <summary>
    ''' Waits on the same mReadTagStopped event that HandleInventoryStop sets after deleting the
    ''' inventory spec.
    ''' </summary>
    Public Function StopInventoryWithWait(ByVal Timeout_ms As Integer) As Boolean
        Dim Status As Boolean = FAILED
        Me.StopInventory()
        If (mReadTagStopped.WaitOne(Timeout_ms, SignaledState.Signaled) = True) Then
            Status = SUCCESS
        Else
            LOG.Add(LogLevel.Warning, "LLRPControl.StopInventoryWithWait: Failed")
        End If
        Return Status
    End Function
    Public Sub StopInventory()
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.InventoryStop))
    End Sub
#End Region

    ''' <summary>
    ''' Worker loop that runs until ShutdownEvent is set. Exceptions do not end it: they tear the
    ''' connection down, and the next pass reconnects.
    ''' </summary>
    Protected Overrides Sub ThreadMain()
        'wait event list
        Dim ReaderWaitHandles() As WaitHandle = New WaitHandle() {Me.ShutdownEvent, mEventQueue.WaitDequeue, mTagReportDataQueue.WaitDequeue, mPollReader}
        Dim ThreadDone As Boolean = False
        Dim WaitResult As Integer = 0
        Dim PollCount As Integer = 0

        Do
            Try
                ' Checked at the top of every pass, so a shutdown also ends the loop while it is
                ' stuck reconnecting with its one-second sleeps.
                If (Me.ShutdownEvent.WaitOne(0, False) = True) Then
                    ThreadDone = True
                ElseIf (Me.IsConnected = False) Then
                    'manage reader
                    Me.HandleDeviceInitFail()
                Else
                    'handle the control events
                    PollCount = 0
                    ' All pending commands run before any reports, so a stop or start takes effect
                    ' before more tag data is handled in this pass.
                    Do While (mEventQueue.IsEmpty = False)
                        Me.HandleCtrlEvent(mEventQueue.Dequeue)
                    Loop

                    'read tag report data queue 
                    Do While (mTagReportDataQueue.IsEmpty = False) And ((PollCount > 10) = False)
                        PollCount += 1
                        Me.HandleTagReportDataList(mTagReportDataQueue.Dequeue)

                        'if inventory, then check reader
                        If (mInventoryRunning.WaitOne(0, False) = True) Then
                            Dim SetRes As Boolean = mPollReader.Set()
                        End If
                    Loop

                    'wait for the next event
                    WaitResult = WaitHandle.WaitAny(ReaderWaitHandles, Me.mWakeupInterval, False)

                    'switch and handle
                    Select Case WaitResult
                        ' No work here: the next pass picks up shutdown and both queues at the top
                        ' of the loop.
                        Case 0, 1, 2

                        Case 3
                            ' The poll result is not checked; a broken link is found by the
                            ' timeout check or by an exception.
                            Dim Polled As Boolean = mLLRPComm.PollReader()

                        ' After a full interval with no activity, the capabilities request doubles
                        ' as a liveness check. Failure faults the controller and drops the
                        ' connection, so the next pass goes back to HandleDeviceInitFail.
                        Case WaitHandle.WaitTimeout
                            Dim CapTable As List(Of Parameter) = Nothing
                            If (mLLRPComm.GetReaderConfig(GetReaderConfigRequestedData.ReaderCapabilities, CapTable, 0, 0, 0) = False) Then
                                SetState(CtrlState.Faulted)
                                Me.HandleDeviceConnectFail()
                            End If
                    End Select
                End If
            Catch ex As Exception
                ' Any exception is treated as a lost reader: state becomes Faulted, the connection
                ' is torn down, and the loop goes on to reconnect.
                SetState(CtrlState.Faulted)
                Me.HandleDeviceConnectFail()
                LOG.Add(LogLevel.Warning, "LLRPControl.ThreadMain: Exception: `0`", ex.Message)
            End Try
        Loop Until (ThreadDone = True)

        ' On shutdown the connection is always torn down, which raises ConnectionStatusChanged
        ' False even if it was never connected, and Stopped is the last state reported.
        Me.HandleDeviceConnectFail()
        Me.SetState(CtrlState.Stopped)
    End Sub

    ''' <summary>
    ''' Runs only on the worker thread, so the reader calls it makes never overlap. Results of the
    ''' handlers are not checked here, so a failed reader call leaves the state set as shown.
    ''' </summary>
    Private Sub HandleCtrlEvent(ByVal Evt As CtrlEvent)
        Select Case Evt.EventId
            Case CtrlEventId.ReadTag
                SetState(CtrlState.ReadingTag)
                ' TryCast yields Nothing for a wrong payload, and HandleReadTagRequest then
                ' throws, which ThreadMain handles as a connection failure.
                Dim Success As Boolean = Me.HandleReadTagRequest(TryCast(Evt.Data, ReadTagRequest))

            Case CtrlEventId.CancelReadTag
                SetState(CtrlState.ReadingTag)
                Dim Success As Boolean = Me.HandleCancelReadTagRequest(TryCast(Evt.Data, ReadTagRequest))

            Case CtrlEventId.TagRead
                ' Same handling as batches from mTagReportDataQueue, including the poll request
                ' while inventory is running.
                Me.HandleTagReportDataList(TryCast(Evt.Data, List(Of TagReportData)))
                If (mInventoryRunning.WaitOne(0, False) = True) Then
                    Dim SetRes As Boolean = mPollReader.Set()
                End If

            Case CtrlEventId.ReadTagStart
                SetState(CtrlState.ReadingTag)
                Me.HandleReadTagStart()
                ' The spec is only enabled, so a poll is requested right away and the next wait
                ' returns index 3.
                mPollReader.Set()

            Case CtrlEventId.ReadTagStop
                ' Deletes the spec and signals the wait of StopReadTagWithWait.
                Dim Success As Boolean = Me.HandleCancelReadTagRequest(Nothing)
                SetState(CtrlState.Idle)

            Case CtrlEventId.TagsRead
                ' Forwards the list to subscribers on the worker thread; a payload of another type
                ' arrives as Nothing.
                RaiseEvent RFIDTagsRead(Me, TryCast(Evt.Data, List(Of TagActivity)))

            Case CtrlEventId.InventoryStart
                SetState(CtrlState.Inventory)
                ' State shows Inventory before the attempt and drops back to Idle if adding or
                ' enabling fails, so listeners see both changes. Polling per batch is switched on
                ' only after a successful enable.
                If (Me.HandleInventoryStart(CInt(Evt.Data)) = True) Then
                    Dim SetRes As Boolean = mPollReader.Set()
                    mInventoryRunning.Set()
                Else
                    SetState(CtrlState.Idle)
                End If

            Case CtrlEventId.InventoryStop
                ' Deletes the spec, signals mReadTagStopped and clears mInventoryRunning, then the
                ' state returns to Idle whatever the delete result was.
                Dim Success As Boolean = Me.HandleInventoryStop()
                SetState(CtrlState.Idle)

            Case CtrlEventId.GetReaderStatus
                Me.HandleGetReaderStatus()

        End Select
    End Sub

    ''' <summary>
    ''' StatusChange is raised only when the state actually changes, with the new state, and it is
    ''' raised before mCurrentState is updated.
    ''' </summary>
    Protected Sub SetState(ByVal NewState As CtrlState)
        If (mCurrentState <> NewState) Then
            RaiseEvent StatusChange(Me, NewState)
        End If
        mCurrentState = NewState
    End Sub

#Region " Connection and Initialization Methods "
    ''' <summary>
    ''' Called on each pass while disconnected. An IP address is preferred over a serial port. A
    ''' failed connect waits 1000 ms, so attempts repeat about once a second plus connect time. With
    ''' neither set, the pass counts as a failed connect.
    ''' </summary>
    Private Sub HandleDeviceInitFail()
        SetState(CtrlState.Initializing)
        Dim Connected As Boolean = FAILED
        If (mIPAddress.IsNotSet = False) Then
            Connected = ConnectLLRP(mIPAddress)
        ElseIf (mPortName.IsNotSet = False) Then
            Connected = ConnectLLRP(mPortName, mBaudRate)
        End If
        ' Initializing is already the state here, so this call raises no event; the one-second
        ' sleep keeps a dead reader from being retried in a tight loop.
        If (Connected = FAILED) Then
            SetState(CtrlState.Initializing)
            Thread.Sleep(1000)
            Return
        End If

        'need to initialize
        If (InitDevice() = SUCCESS) Then
            mWasConnected = True
            RaiseEvent ConnectionStatusChanged(Me, True)
            SetState(CtrlState.Idle)
            Return
        End If
        HandleDeviceConnectFail()
    End Sub
    ''' <summary>
    ''' Handlers are attached only when a new LLRPComm is made, and HandleDeviceConnectFail detaches
    ''' them before dropping it, so each object carries one set. A surviving object is disconnected
    ''' first so Connect starts from a closed link.
    ''' </summary>
    Private Function ConnectLLRP(ByVal PortName As String, ByVal BaudRate As Integer) As Boolean
        If (mLLRPComm Is Nothing) Then
            mLLRPComm = New LLRPComm
            AddHandler mLLRPComm.OnROAccessReportReceived, AddressOf mLLRPComm_OnROAccessReportReceived
            AddHandler mLLRPComm.OnReaderEventNotification, AddressOf mLLRPComm_OnReaderEventNotification
            AddHandler mLLRPComm.OnKeepAlive, AddressOf mLLRPComm_OnKeepAlive
        Else
            mLLRPComm.Disconnect()
        End If
        Return mLLRPComm.Connect(PortName, BaudRate)
    End Function
    ''' <summary>
    ''' Same as the serial overload except for the connect call, so both keep the same handler
    ''' rules.
    ''' </summary>
    Private Function ConnectLLRP(ByVal IPAddress As String) As Boolean
        If (mLLRPComm Is Nothing) Then
            mLLRPComm = New LLRPComm
            AddHandler mLLRPComm.OnROAccessReportReceived, AddressOf mLLRPComm_OnROAccessReportReceived
            AddHandler mLLRPComm.OnReaderEventNotification, AddressOf mLLRPComm_OnReaderEventNotification
            AddHandler mLLRPComm.OnKeepAlive, AddressOf mLLRPComm_OnKeepAlive
        Else
            mLLRPComm.Disconnect()
        End If
        Return mLLRPComm.Connect(IPAddress)
    End Function
    ''' <summary>
    ''' Raises ConnectionStatusChanged False on every call, including repeated failed reconnects.
    ''' Handlers are removed before the reset, so reports arriving while the reader is reset are not
    ''' queued. The reset runs only on a live link, and mLLRPComm is always left as Nothing.
    ''' </summary>
    Private Sub HandleDeviceConnectFail()
        RaiseEvent ConnectionStatusChanged(Me, False)
        If (mLLRPComm IsNot Nothing) Then
            RemoveHandler mLLRPComm.OnROAccessReportReceived, AddressOf mLLRPComm_OnROAccessReportReceived
            RemoveHandler mLLRPComm.OnReaderEventNotification, AddressOf mLLRPComm_OnReaderEventNotification
            RemoveHandler mLLRPComm.OnKeepAlive, AddressOf mLLRPComm_OnKeepAlive
            If (mLLRPComm.IsConnected = True) Then
                Dim Success As Boolean = ResetDevice()
                mLLRPComm.Disconnect()
            End If
            mLLRPComm = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Each step runs only if all earlier ones succeeded, and the first failure ends the chain with
    ''' FAILED. The reset comes first so specs left from an earlier session cannot produce reports.
    ''' </summary>
    Protected Function InitDevice() As Boolean
        Dim Success As Boolean

        'initialization 
        mAntennaControlList.Clear()
        Success = ResetDevice()
        If (Success = SUCCESS) Then
            Success = EnableImpinjExtensions()
        End If
        If (Success = SUCCESS) Then
            ' The capabilities come first, since SetReaderConfiguration looks its power index up
            ' in their tables.
            Success = GetReaderCapabilities()
        End If
        If (Success = SUCCESS) Then
            Success = SetReaderConfiguration()
        End If

        If (Success = SUCCESS) Then
            ' A reader that reports no antennas or an empty frequency table fails initialization,
            ' since power lookups while building ROSpecs need that table.
            Success = (mRdrCap.MaxSupportedAntennas > 0) AndAlso (mRdrCap.FrequencyTable.Count > 0)
        End If
        If (Success = SUCCESS) Then
            Success = BuildAntennaControlList()
        End If

        If (Success = SUCCESS) Then
            Success = mLLRPComm.GetReaderConfig()
        End If

        If (Success = SUCCESS) Then
            ' Runs only after a full successful initialization, which is why IsLicenseValid stays
            ' True until then.
            mLicenseInfo = LicenseAppRegistration.SearchLicense(Me.Id, mRdrConfig.ReaderId)
            mLicenseInfo.UpdatePostTime = "LLRP"
            mLicenseInfo.UpdatePostCode = mLicenseCode
        End If

        'return status
        Return Success
    End Function
    ''' <summary>
    ''' The reader is reset first and then cleared of all specs; the result is FAILED if the reset
    ''' fails, and otherwise the result of DeleteAllSpecs.
    ''' </summary>
    Protected Function ResetDevice() As Boolean
        Dim Success As Boolean = mLLRPComm.Reset()
        If (Success = SUCCESS) Then
            Success = DeleteAllSpecs()
        End If
        Return Success
    End Function

#End Region

    ''' <summary>
    ''' SendMessage fills either Response or ErrResponse. Success needs a response of exactly the
    ''' enable-extensions response type with a success status; a reply of another type returns
    ''' FAILED without a log entry.
    ''' </summary>
    Protected Function EnableImpinjExtensions() As Boolean
        Dim Request As IMPINJ_ENABLE_EXTENSIONS = New IMPINJ_ENABLE_EXTENSIONS(IMPINJ_Parameters.Enable_Extensions)
        Dim Response As Message = Nothing
        Dim ErrResponse As ERROR_MESSAGE = Nothing
        mLLRPComm.SendMessage(Request, Response, ErrResponse)

        Dim Success As Boolean = FAILED
        If (Response IsNot Nothing) Then
            Dim EnEx As IMPINJ_ENABLE_EXTENSIONS_RESPONSE = TryCast(Response, IMPINJ_ENABLE_EXTENSIONS_RESPONSE)
            If (EnEx IsNot Nothing) Then
                If (EnEx.LLRPStatus.StatusCode = StatusCode.M_Success) Then
                    Success = SUCCESS
                Else
                    LOG.Add(LogLevel.Warning, "LLRPControl.ImpinjEnableExtensions: Failed: `0`", EnEx.LLRPStatus.ToString)
                End If
            End If
        ElseIf (ErrResponse IsNot Nothing) Then
            LOG.Add(LogLevel.Warning, "LLRPControl.ImpinjEnableExtensions: Failed: `0`, `1`, `2`", CUShort(ErrResponse.LLRPStatus.StatusCode), ErrResponse.LLRPStatus.StatusCode.ToString, ErrResponse.LLRPStatus.ErrorDescription)
        Else
            LOG.Add(LogLevel.Warning, "LLRPControl.ImpinjEnableExtensions: Failed")
        End If
        Return Success
    End Function
    ''' <summary>
    ''' Sends one SET_READER_CONFIG that turns on five reader event notifications and sets a default
    ''' antenna configuration. It succeeds only on a SET_READER_CONFIG_RESPONSE with a success
    ''' status, and error or missing replies are logged the same way as in EnableImpinjExtensions.
    ''' </summary>
    Protected Function SetReaderConfiguration() As Boolean
        'reader event notification spec
        Dim EvNtfSpec As ReaderEventNotificationSpec = New ReaderEventNotificationSpec()
        EvNtfSpec.EventNotificationState.Add(New NotificationState(NotificationEventType.AISpecEvent, True))
        EvNtfSpec.EventNotificationState.Add(New NotificationState(NotificationEventType.AntennaEvent, True))
        EvNtfSpec.EventNotificationState.Add(New NotificationState(NotificationEventType.GPIEvent, True))
        EvNtfSpec.EventNotificationState.Add(New NotificationState(NotificationEventType.ReaderExceptionEvent, True))
        EvNtfSpec.EventNotificationState.Add(New NotificationState(NotificationEventType.ReportBufferFillWarning, True))

        'antenna info
        Dim TxPwrIdx As UInt16 = Me.mRdrCap.FrequencyTable.GetClosestPowerIndex(Me.mTxPower_dBm)
        Dim RxSensIdx As UInt16 = Me.mRdrCap.PowerTable.GetClosestRxSensitivityIndex(Me.mRxSensitivity_dBm)
        Dim AntParm As AntennaConfiguration = New AntennaConfiguration(1)
        AntParm.RFReceiver.Add(New RFReceiver(1))
        AntParm.RFTransmitter.Add(New RFTransmitter(1, 2, TxPwrIdx))

        Dim C1G2Cmd As C1G2InventoryCommand = Nothing
        ' Uses the same RF control, session, population and single-target search settings as the
        ' parameterless ROSpec builders.
        C1G2Cmd = New C1G2InventoryCommand(True)
        C1G2Cmd.SubParameters.Add(New C1G2RFControl(1002, 0))
        C1G2Cmd.SubParameters.Add(New C1G2SingulationControl(C1G2SingulationControl.Session.S1, C1G2SingulationControl.TagPopulation.n4, 625))
        C1G2Cmd.SubParameters.Add(New ImpinjInventorySearchMode(ImpinjInventorySearchType.Single))
        AntParm.AirProtocolInventoryCommandSettings.Add(C1G2Cmd)

        'reader config
        Dim SetRdrCfg As SET_READER_CONFIG = New SET_READER_CONFIG(1, True)
        SetRdrCfg.SubParameters.Add(EvNtfSpec)
        SetRdrCfg.SubParameters.Add(AntParm)

        'send message
        Dim Response As Message = Nothing
        Dim ErrResponse As ERROR_MESSAGE = Nothing
        Me.mLLRPComm.SendMessage(SetRdrCfg, Response, ErrResponse)

        Dim Success As Boolean = FAILED
        If (Response IsNot Nothing) Then
            Dim SetRdrCfgRes As SET_READER_CONFIG_RESPONSE = TryCast(Response, SET_READER_CONFIG_RESPONSE)
            If (SetRdrCfgRes IsNot Nothing) Then
                If (SetRdrCfgRes.LLRPStatus.StatusCode = StatusCode.M_Success) Then
                    Success = SUCCESS
                Else
                    LOG.Add(LogLevel.Warning, "LLRPControl.SetReaderConfiguration: Failed: `0`", SetRdrCfgRes.LLRPStatus.ToString)
                End If
            End If
        ElseIf (ErrResponse IsNot Nothing) Then
            LOG.Add(LogLevel.Warning, "LLRPControl.SetReaderConfiguration: Failed: `0`, `1`, `2`", CUShort(ErrResponse.LLRPStatus.StatusCode), ErrResponse.LLRPStatus.StatusCode.ToString, ErrResponse.LLRPStatus.ErrorDescription)
        Else
            LOG.Add(LogLevel.Warning, "LLRPControl.SetReaderConfiguration: Failed")
        End If
        Return Success
    End Function
    Protected Function DeleteAllSpecs() As Boolean
        Dim Success As Boolean = FAILED
        ' In LLRP an id of 0 addresses all ROSpecs or AccessSpecs. Both deletes always run, and
        ' only the AccessSpec result is returned, since the second assignment replaces the first.
        Success = mLLRPComm.DeleteROSpec(0)
        Success = mLLRPComm.DeleteAccessSpec(0)
        Return Success
    End Function

#Region " LLRP Event Handlers "
    ''' <summary>
    ''' Runs on the LLRPComm side and does no tag work itself. It only hands the report's
    ''' TagReportData list to the worker, waiting at most 100 ms for room in the queue and ignoring
    ''' the result.
    ''' </summary>
    Protected Sub mLLRPComm_OnROAccessReportReceived(ByVal sender As LLRPComm, ByVal ROAccessReport As RO_ACCESS_REPORT)
        If (ROAccessReport IsNot Nothing) Then
            mTagReportDataQueue.TryEnqueue(ROAccessReport.TagReportData, 100)
        End If
    End Sub
    Protected Sub mLLRPComm_OnReaderEventNotification(ByVal sender As LLRPComm, ByVal ReaderEventNtfData As ReaderEventNotificationData)
    End Sub
    Protected Sub mLLRPComm_OnKeepAlive(ByVal sender As LLRPComm)
    End Sub
#End Region

#Region " Build ROSpec Methods "
    ''' <summary>
    ''' Snaps the requested power and sensitivity to values in the reader's tables, then takes those
    ''' values' indexes. For example, with listed powers of 29.75 and 30.25 dBm, a request of 30.1
    ''' uses 30.25. The same C1G2IC object is added to every antenna of one ROSpec.
    ''' </summary>
    Protected Function BuildAntennaConfiguration(ByVal AntennaId As UInt16, ByVal TxPower_dBm As Double, ByVal RxSensitivity_dBm As Integer, ByVal C1G2IC As C1G2InventoryCommand) As AntennaConfiguration
        'limit to the reader capabilities
        TxPower_dBm = mRdrCap.FrequencyTable.GetClosestPower(TxPower_dBm)
        RxSensitivity_dBm = mRdrCap.PowerTable.GetClosestRxSensitivity(RxSensitivity_dBm)

        'default antenna configuration
        Dim AntParm As AntennaConfiguration = New AntennaConfiguration(AntennaId)
        AntParm.RFReceiver.Add(New RFReceiver(mRdrCap.PowerTable.GetClosestRxSensitivityIndex(RxSensitivity_dBm)))
        AntParm.RFTransmitter.Add(New RFTransmitter(1, 2, mRdrCap.FrequencyTable.GetClosestPowerIndex(TxPower_dBm)))
        AntParm.AirProtocolInventoryCommandSettings.Add(C1G2IC)
        Return AntParm
    End Function

    ''' <summary>
    ''' Disabled ROSpec used by HandleReadTagStart. It starts immediately when enabled and stops
    ''' after DesiredRfidDurationTime_ms. Its AISpec has a Null stop, so it lasts as long as the
    ''' ROSpec, and it reports after every single tag or at the end.
    ''' </summary>
    Protected Function BuildROSpec() As ROSpec
        Dim AISpec As AISpec
        Dim AISpecStopTrig As AISpecStopTrigger
        Dim EPCMemSel As C1G2EPCMemorySelector
        Dim C1G2IC As C1G2InventoryCommand
        Dim InvParmSpec As InventoryParameterSpec

        'default RO spec boundary
        Dim RoSpecBound As ROBoundarySpec = New ROBoundarySpec
        RoSpecBound.ROSpecStartTrigger = New ROSpecStartTrigger(ROSpecStartTriggerType.Immediate)
        RoSpecBound.ROSpecStopTrigger = New ROSpecStopTrigger(ROSpecStopTriggerType.Duration, DesiredRfidDurationTime_ms)

        'default AI spec stop and AI command
        AISpecStopTrig = New AISpecStopTrigger(AISpecStopTriggerType.Null, DesiredAiDurationTime_ms)
        C1G2IC = New C1G2InventoryCommand(True)
        C1G2IC.SubParameters.Add(New C1G2RFControl(1002, 0))
        C1G2IC.SubParameters.Add(New C1G2SingulationControl(C1G2SingulationControl.Session.S1, C1G2SingulationControl.TagPopulation.n4, 625))
        C1G2IC.SubParameters.Add(New ImpinjInventorySearchMode(ImpinjInventorySearchType.Single))

        'default inventory parameter spec
        InvParmSpec = New InventoryParameterSpec(1, AirProtocols.EPCGlobalClass1Gen2)
        ' One AntennaConfiguration per configured antenna; with mAntennaConfig empty, the spec
        ' names no antennas.
        For Each Ant As KeyValuePair(Of Integer, ReaderAntennaConfig) In mAntennaConfig
            InvParmSpec.SubParameters.Add(BuildAntennaConfiguration(CUShort(Ant.Key), Ant.Value.TxPower_dBm, Ant.Value.RxSensitivity_dBm, C1G2IC))
        Next

        'default ai spec with stop and antenna() id&info
        AISpec = New AISpec
        For Each AntId As Integer In mAntennaConfig.Keys
            AISpec.AntennaIDs.Add(CUShort(AntId))
        Next
        AISpec.SubParameters.Add(AISpecStopTrig)
        AISpec.SubParameters.Add(InvParmSpec)

        'build tag report return data
        Dim TagRptContSel As TagReportContentSelector = New TagReportContentSelector
        TagRptContSel.EnableAccessSpecID = TagRptReturnData.EnableAccessSpecID
        TagRptContSel.EnableAntennaID = TagRptReturnData.EnableAntennaID
        TagRptContSel.EnableChannelIndex = TagRptReturnData.EnableChannelIndex
        TagRptContSel.EnableFirstSeenTimestamp = TagRptReturnData.EnableFirstSeenTimestamp
        TagRptContSel.EnableInventoryParameterSpecID = TagRptReturnData.EnableInvParamSpecID
        TagRptContSel.EnableLastSeenTimestamp = TagRptReturnData.EnableLastSeenTimestamp
        TagRptContSel.EnablePeakRSSI = TagRptReturnData.EnablePeakRSSI
        TagRptContSel.EnableROSpecID = TagRptReturnData.EnableROSpecID
        TagRptContSel.EnableSpecIndex = TagRptReturnData.EnableSpecIndex
        TagRptContSel.EnableTagSeenCount = TagRptReturnData.EnableTagSeenCount

        EPCMemSel = New C1G2EPCMemorySelector(True, True)
        TagRptContSel.SubParameters.Add(EPCMemSel)

        'default reader config for AISpec with C1G2InventoryCommand
        Dim ROReportSpec As ROReportSpec = New ROReportSpec(ROReportTriggerType.Upon_N_Tags_Or_End_Of_ROSpec, 1)
        ROReportSpec.SubParameters.Add(TagRptContSel)

        Dim ROSpec As ROSpec
        ROSpec = New ROSpec(ROSPEC_ID, 0, ROSpecState.Disabled)
        ROSpec.SubParameters.Add(RoSpecBound)
        ROSpec.SubParameters.Add(AISpec)
        ROSpec.SubParameters.Add(ROReportSpec)

        Return ROSpec
    End Function
    ''' <summary>
    ''' Builds the same spec as the parameterless BuildROSpec: the ROSpec ends after
    ''' DesiredRfidDurationTime_ms and the AISpec has a Null stop.
    ''' </summary>
    Protected Function BuildROSpecWithROSpecTime() As ROSpec
        Dim AISpec As AISpec
        Dim AISpecStopTrig As AISpecStopTrigger
        Dim EPCMemSel As C1G2EPCMemorySelector
        Dim C1G2IC As C1G2InventoryCommand
        Dim InvParmSpec As InventoryParameterSpec

        'default RO spec boundary
        Dim RoSpecBound As ROBoundarySpec = New ROBoundarySpec
        RoSpecBound.ROSpecStartTrigger = New ROSpecStartTrigger(ROSpecStartTriggerType.Immediate)
        RoSpecBound.ROSpecStopTrigger = New ROSpecStopTrigger(ROSpecStopTriggerType.Duration, DesiredRfidDurationTime_ms)

        'default AI spec stop and AI command
        AISpecStopTrig = New AISpecStopTrigger(AISpecStopTriggerType.Null, DesiredAiDurationTime_ms)
        C1G2IC = New C1G2InventoryCommand(True)
        C1G2IC.SubParameters.Add(New C1G2RFControl(1002, 0))
        C1G2IC.SubParameters.Add(New C1G2SingulationControl(C1G2SingulationControl.Session.S1, C1G2SingulationControl.TagPopulation.n4, 625))
        C1G2IC.SubParameters.Add(New ImpinjInventorySearchMode(ImpinjInventorySearchType.Single))

        'default inventory parameter spec
        InvParmSpec = New InventoryParameterSpec(1, AirProtocols.EPCGlobalClass1Gen2)
        For Each Ant As KeyValuePair(Of Integer, ReaderAntennaConfig) In mAntennaConfig
            InvParmSpec.SubParameters.Add(BuildAntennaConfiguration(CUShort(Ant.Key), Ant.Value.TxPower_dBm, Ant.Value.RxSensitivity_dBm, C1G2IC))
        Next

        'default ai spec with stop and antenna() id&info
        AISpec = New AISpec
        For Each AntId As Integer In mAntennaConfig.Keys
            AISpec.AntennaIDs.Add(CUShort(AntId))
        Next
        AISpec.SubParameters.Add(AISpecStopTrig)
        AISpec.SubParameters.Add(InvParmSpec)

        'build tag report return data
        Dim TagRptContSel As TagReportContentSelector = New TagReportContentSelector
        TagRptContSel.EnableAccessSpecID = TagRptReturnData.EnableAccessSpecID
        TagRptContSel.EnableAntennaID = TagRptReturnData.EnableAntennaID
        TagRptContSel.EnableChannelIndex = TagRptReturnData.EnableChannelIndex
        TagRptContSel.EnableFirstSeenTimestamp = TagRptReturnData.EnableFirstSeenTimestamp
        TagRptContSel.EnableInventoryParameterSpecID = TagRptReturnData.EnableInvParamSpecID
        TagRptContSel.EnableLastSeenTimestamp = TagRptReturnData.EnableLastSeenTimestamp
        TagRptContSel.EnablePeakRSSI = TagRptReturnData.EnablePeakRSSI
        TagRptContSel.EnableROSpecID = TagRptReturnData.EnableROSpecID
        TagRptContSel.EnableSpecIndex = TagRptReturnData.EnableSpecIndex
        TagRptContSel.EnableTagSeenCount = TagRptReturnData.EnableTagSeenCount

        EPCMemSel = New C1G2EPCMemorySelector(True, True)
        TagRptContSel.SubParameters.Add(EPCMemSel)

        'default reader config for AISpec with C1G2InventoryCommand
        Dim ROReportSpec As ROReportSpec = New ROReportSpec(ROReportTriggerType.Upon_N_Tags_Or_End_Of_ROSpec, 1)
        ROReportSpec.SubParameters.Add(TagRptContSel)

        Dim ROSpec As ROSpec
        ROSpec = New ROSpec(ROSPEC_ID, 0, ROSpecState.Disabled)
        ROSpec.SubParameters.Add(RoSpecBound)
        ROSpec.SubParameters.Add(AISpec)
        ROSpec.SubParameters.Add(ROReportSpec)

        Return ROSpec
    End Function
    ''' <summary>
    ''' Variant for a timed read, used by HandleReadTagRequest. The AISpec stops after
    ''' DurationTime_ms from the request. The report also carries a vendor selector with optimized
    ''' TID reads, so TID data comes back with each tag.
    ''' </summary>
    Protected Function BuildROSpec(ByVal DurationTime_ms As UInt32) As ROSpec
        Dim AISpec As AISpec
        Dim AISpecStopTrig As AISpecStopTrigger
        Dim EPCMemSel As C1G2EPCMemorySelector
        Dim C1G2IC As C1G2InventoryCommand
        Dim ImpinjOptRead As ImpinjEnableOptimizedRead
        Dim InvParmSpec As InventoryParameterSpec
        Dim ImpinjTagRptContSel As ImpinjTagReportContentSelector

        'default RO spec boundary
        Dim RoSpecBound As ROBoundarySpec = New ROBoundarySpec
        RoSpecBound.ROSpecStartTrigger = New ROSpecStartTrigger(ROSpecStartTriggerType.Immediate)
        RoSpecBound.ROSpecStopTrigger = New ROSpecStopTrigger(ROSpecStopTriggerType.Duration, DesiredRfidDurationTime_ms)

        'default AI spec stop and AI command
        AISpecStopTrig = New AISpecStopTrigger(AISpecStopTriggerType.Duration, DurationTime_ms)
        C1G2IC = New C1G2InventoryCommand(True)
        C1G2IC.SubParameters.Add(New C1G2RFControl(1002, 0))
        C1G2IC.SubParameters.Add(New C1G2SingulationControl(C1G2SingulationControl.Session.S1, C1G2SingulationControl.TagPopulation.n4, 625))
        C1G2IC.SubParameters.Add(New ImpinjInventorySearchMode(ImpinjInventorySearchType.Single))

        'default inventory parameter spec
        InvParmSpec = New InventoryParameterSpec(1, AirProtocols.EPCGlobalClass1Gen2)
        For Each Ant As KeyValuePair(Of Integer, ReaderAntennaConfig) In mAntennaConfig
            InvParmSpec.SubParameters.Add(BuildAntennaConfiguration(CUShort(Ant.Key), Ant.Value.TxPower_dBm, Ant.Value.RxSensitivity_dBm, C1G2IC))
        Next

        'default ai spec with stop and antenna() id&info
        AISpec = New AISpec
        For Each AntId As Integer In mAntennaConfig.Keys
            AISpec.AntennaIDs.Add(CUShort(AntId))
        Next
        AISpec.SubParameters.Add(AISpecStopTrig)
        AISpec.SubParameters.Add(InvParmSpec)

        'build tag report return data
        Dim TagRptContSel As TagReportContentSelector = New TagReportContentSelector
        TagRptContSel.EnableAccessSpecID = TagRptReturnData.EnableAccessSpecID
        TagRptContSel.EnableAntennaID = TagRptReturnData.EnableAntennaID
        TagRptContSel.EnableChannelIndex = TagRptReturnData.EnableChannelIndex
        TagRptContSel.EnableFirstSeenTimestamp = TagRptReturnData.EnableFirstSeenTimestamp
        TagRptContSel.EnableInventoryParameterSpecID = TagRptReturnData.EnableInvParamSpecID
        TagRptContSel.EnableLastSeenTimestamp = TagRptReturnData.EnableLastSeenTimestamp
        TagRptContSel.EnablePeakRSSI = TagRptReturnData.EnablePeakRSSI
        TagRptContSel.EnableROSpecID = TagRptReturnData.EnableROSpecID
        TagRptContSel.EnableSpecIndex = TagRptReturnData.EnableSpecIndex
        TagRptContSel.EnableTagSeenCount = TagRptReturnData.EnableTagSeenCount

        EPCMemSel = New C1G2EPCMemorySelector(True, True)
        TagRptContSel.SubParameters.Add(EPCMemSel)

        'impinj optimized read report
        ImpinjTagRptContSel = New ImpinjTagReportContentSelector
        ' The optimized read holds one C1G2Read on the TID bank; the same selector is then added
        ' to the ROReportSpec after the standard content selector.
        ImpinjOptRead = New ImpinjEnableOptimizedRead(ImpinjOptimizedReadMode.FastIdentificationOnPopulated)
        ImpinjOptRead.SubParameters.Add(New C1G2Read(1, 0, C1G2MemoryBank.TID, 0, 6))
        ImpinjTagRptContSel.SubParameters.Add(ImpinjOptRead)

        'default reader config for AISpec with C1G2InventoryCommand
        Dim ROReportSpec As ROReportSpec = New ROReportSpec(ROReportTriggerType.Upon_N_Tags_Or_End_Of_ROSpec, 1)
        ROReportSpec.SubParameters.Add(TagRptContSel)
        ROReportSpec.SubParameters.Add(ImpinjTagRptContSel)

        Dim ROSpec As ROSpec
        ROSpec = New ROSpec(ROSPEC_ID, 0, ROSpecState.Disabled)
        ROSpec.SubParameters.Add(RoSpecBound)
        ROSpec.SubParameters.Add(AISpec)
        ROSpec.SubParameters.Add(ROReportSpec)
        Return ROSpec
    End Function

    ''' <summary>
    ''' Both durations are explicit here: the ROSpec stops after ROSpecDuration_ms and its AISpec
    ''' after AISpecDurationTime_ms, with no vendor report selector.
    ''' </summary>
    Protected Function BuildROSpec(ByVal ROSpecDuration_ms As UInt32, ByVal AISpecDurationTime_ms As UInt32) As ROSpec
        Dim AISpec As AISpec
        Dim AISpecStopTrig As AISpecStopTrigger
        Dim EPCMemSel As C1G2EPCMemorySelector
        Dim C1G2IC As C1G2InventoryCommand
        Dim InvParmSpec As InventoryParameterSpec

        'default RO spec boundary
        Dim RoSpecBound As ROBoundarySpec = New ROBoundarySpec
        RoSpecBound.ROSpecStartTrigger = New ROSpecStartTrigger(ROSpecStartTriggerType.Immediate)
        RoSpecBound.ROSpecStopTrigger = New ROSpecStopTrigger(ROSpecStopTriggerType.Duration, ROSpecDuration_ms)

        'default AI spec stop and AI command
        AISpecStopTrig = New AISpecStopTrigger(AISpecStopTriggerType.Duration, AISpecDurationTime_ms)
        C1G2IC = New C1G2InventoryCommand(True)
        C1G2IC.SubParameters.Add(New C1G2RFControl(1002, 0))
        C1G2IC.SubParameters.Add(New C1G2SingulationControl(C1G2SingulationControl.Session.S1, C1G2SingulationControl.TagPopulation.n4, 625))
        C1G2IC.SubParameters.Add(New ImpinjInventorySearchMode(ImpinjInventorySearchType.Single))

        'default inventory parameter spec
        InvParmSpec = New InventoryParameterSpec(1, AirProtocols.EPCGlobalClass1Gen2)
        For Each Ant As KeyValuePair(Of Integer, ReaderAntennaConfig) In mAntennaConfig
            InvParmSpec.SubParameters.Add(BuildAntennaConfiguration(CUShort(Ant.Key), Ant.Value.TxPower_dBm, Ant.Value.RxSensitivity_dBm, C1G2IC))
        Next

        'default ai spec with stop and antenna() id&info
        AISpec = New AISpec
        For Each AntId As Integer In mAntennaConfig.Keys
            AISpec.AntennaIDs.Add(CUShort(AntId))
        Next
        AISpec.SubParameters.Add(AISpecStopTrig)
        AISpec.SubParameters.Add(InvParmSpec)

        'build tag report return data
        Dim TagRptContSel As TagReportContentSelector = New TagReportContentSelector
        TagRptContSel.EnableAccessSpecID = TagRptReturnData.EnableAccessSpecID
        TagRptContSel.EnableAntennaID = TagRptReturnData.EnableAntennaID
        TagRptContSel.EnableChannelIndex = TagRptReturnData.EnableChannelIndex
        TagRptContSel.EnableFirstSeenTimestamp = TagRptReturnData.EnableFirstSeenTimestamp
        TagRptContSel.EnableInventoryParameterSpecID = TagRptReturnData.EnableInvParamSpecID
        TagRptContSel.EnableLastSeenTimestamp = TagRptReturnData.EnableLastSeenTimestamp
        TagRptContSel.EnablePeakRSSI = TagRptReturnData.EnablePeakRSSI
        TagRptContSel.EnableROSpecID = TagRptReturnData.EnableROSpecID
        TagRptContSel.EnableSpecIndex = TagRptReturnData.EnableSpecIndex
        TagRptContSel.EnableTagSeenCount = TagRptReturnData.EnableTagSeenCount

        EPCMemSel = New C1G2EPCMemorySelector(True, True)
        TagRptContSel.SubParameters.Add(EPCMemSel)

        'default reader config for AISpec with C1G2InventoryCommand
        Dim ROReportSpec As ROReportSpec = New ROReportSpec(ROReportTriggerType.Upon_N_Tags_Or_End_Of_ROSpec, 1)
        ROReportSpec.SubParameters.Add(TagRptContSel)

        Dim ROSpec As ROSpec
        ROSpec = New ROSpec(ROSPEC_ID, 0, ROSpecState.Disabled)
        ROSpec.SubParameters.Add(RoSpecBound)
        ROSpec.SubParameters.Add(AISpec)
        ROSpec.SubParameters.Add(ROReportSpec)
        Return ROSpec
    End Function

    ''' <summary>
    ''' Inventory ROSpec. Start is immediate and the RO stop trigger is Null, so it runs until
    ''' HandleInventoryStop deletes it. The AISpec stop also comes from DesiredAiDurationTime_ms
    ''' rather than a fixed duration.
    ''' </summary>
    Protected Function BuildROSpec(ByVal ReaderMode As Integer) As ROSpec
        Dim AISpec As AISpec
        Dim AISpecStopTrig As AISpecStopTrigger
        Dim EPCMemSel As C1G2EPCMemorySelector
        Dim FilterAccessPwd As C1G2Filter
        Dim FilterTid As C1G2Filter
        Dim C1G2IC As C1G2InventoryCommand
        Dim InvParmSpec As InventoryParameterSpec
        Dim ImpinjTagRptContSel As ImpinjTagReportContentSelector

        'default RO spec boundary
        Dim RoSpecBound As ROBoundarySpec = New ROBoundarySpec
        RoSpecBound.ROSpecStartTrigger = New ROSpecStartTrigger(ROSpecStartTriggerType.Immediate)
        RoSpecBound.ROSpecStopTrigger = New ROSpecStopTrigger(ROSpecStopTriggerType.Null, 0)

        'default AI spec stop and AI command
        AISpecStopTrig = New AISpecStopTrigger(AISpecStopTriggerType.Null, DesiredAiDurationTime_ms)
        C1G2IC = New C1G2InventoryCommand(True)

        'tag filters
        FilterAccessPwd = New C1G2Filter(C1G2TruncateAction.UnspecifiedC0)
        FilterAccessPwd.SubParameters.Add(New C1G2TagInventoryMask(C1G2MemoryBank.Reserved, &H20, 32, New Byte() {&H0, &H0, &H0, &H0}))
        FilterTid = New C1G2Filter(C1G2TruncateAction.UnspecifiedC0)
        FilterTid.SubParameters.Add(New C1G2TagInventoryMask(C1G2MemoryBank.TID, &H3, 32, New Byte() {&HE2, &H80, &H11, &HB}))
        C1G2IC.SubParameters.Add(FilterAccessPwd)
        C1G2IC.SubParameters.Add(FilterTid)
        C1G2IC.SubParameters.Add(New C1G2RFControl(1002, 0))

        'default C1G2 inv search mode for Reader type
        Select Case ReaderMode
            Case 0          'ImpinjAUTOMode
                C1G2IC.SubParameters.Add(New C1G2SingulationControl(C1G2SingulationControl.Session.S1, C1G2SingulationControl.TagPopulation.n1, ReaderInitialQ_Low))
                C1G2IC.SubParameters.Add(New ImpinjInventorySearchMode(ImpinjInventorySearchType.Dual_Target))

            Case 1          'ImpinjDenoverMode
                C1G2IC.SubParameters.Add(New C1G2SingulationControl(C1G2SingulationControl.Session.S0, C1G2SingulationControl.TagPopulation.nAuto, 625))
                C1G2IC.SubParameters.Add(New ImpinjInventorySearchMode(ImpinjInventorySearchType.Dual_Target))

            Case 2
                C1G2IC.SubParameters.Add(New C1G2SingulationControl(C1G2SingulationControl.Session.S0, C1G2SingulationControl.TagPopulation.nAuto, 625))
                C1G2IC.SubParameters.Add(New ImpinjInventorySearchMode(ImpinjInventorySearchType.Dual_Target))

            Case 3
                C1G2IC.SubParameters.Add(New C1G2SingulationControl(C1G2SingulationControl.Session.S1, C1G2SingulationControl.TagPopulation.n4, 625))
                C1G2IC.SubParameters.Add(New ImpinjInventorySearchMode(ImpinjInventorySearchType.Single))

            Case 4
                C1G2IC.SubParameters.Add(New C1G2SingulationControl(C1G2SingulationControl.Session.S0, C1G2SingulationControl.TagPopulation.nAuto, 625))
                C1G2IC.SubParameters.Add(New ImpinjInventorySearchMode(ImpinjInventorySearchType.Single))

            Case 5
                C1G2IC.SubParameters.Add(New C1G2SingulationControl(C1G2SingulationControl.Session.S4, C1G2SingulationControl.TagPopulation.n4, 625))
                C1G2IC.SubParameters.Add(New ImpinjInventorySearchMode(ImpinjInventorySearchType.Dual_Target))

            Case 10
                C1G2IC.SubParameters.Add(New C1G2SingulationControl(C1G2SingulationControl.Session.S4, C1G2SingulationControl.TagPopulation.n4, 625))
                C1G2IC.SubParameters.Add(New ImpinjInventorySearchMode(ImpinjInventorySearchType.Dual_Target))

            Case 11
                C1G2IC.SubParameters.Add(New C1G2SingulationControl(C1G2SingulationControl.Session.S2, C1G2SingulationControl.TagPopulation.n8, 375))
                C1G2IC.SubParameters.Add(New ImpinjInventorySearchMode(ImpinjInventorySearchType.Dual_Target))
            Case 12
                C1G2IC.SubParameters.Add(New C1G2SingulationControl(C1G2SingulationControl.Session.S2, C1G2SingulationControl.TagPopulation.n8, 375))
                C1G2IC.SubParameters.Add(New ImpinjInventorySearchMode(ImpinjInventorySearchType.Single))

        End Select

        'default inventory parameter spec
        InvParmSpec = New InventoryParameterSpec(1, AirProtocols.EPCGlobalClass1Gen2)
        For Each Ant As KeyValuePair(Of Integer, ReaderAntennaConfig) In mAntennaConfig
            InvParmSpec.SubParameters.Add(BuildAntennaConfiguration(CUShort(Ant.Key), Ant.Value.TxPower_dBm, Ant.Value.RxSensitivity_dBm, C1G2IC))
        Next

        'default ai spec with stop and antenna() id&info
        AISpec = New AISpec
        For Each AntId As Integer In mAntennaConfig.Keys
            AISpec.AntennaIDs.Add(CUShort(AntId))
        Next
        AISpec.SubParameters.Add(AISpecStopTrig)
        AISpec.SubParameters.Add(InvParmSpec)

        'build tag report return data
        Dim TagRptContSel As TagReportContentSelector = New TagReportContentSelector
        TagRptContSel.EnableAccessSpecID = TagRptReturnData.EnableAccessSpecID
        TagRptContSel.EnableAntennaID = TagRptReturnData.EnableAntennaID
        TagRptContSel.EnableChannelIndex = TagRptReturnData.EnableChannelIndex
        TagRptContSel.EnableFirstSeenTimestamp = TagRptReturnData.EnableFirstSeenTimestamp
        TagRptContSel.EnableInventoryParameterSpecID = TagRptReturnData.EnableInvParamSpecID
        TagRptContSel.EnableLastSeenTimestamp = TagRptReturnData.EnableLastSeenTimestamp
        TagRptContSel.EnablePeakRSSI = TagRptReturnData.EnablePeakRSSI
        TagRptContSel.EnableROSpecID = TagRptReturnData.EnableROSpecID
        TagRptContSel.EnableSpecIndex = TagRptReturnData.EnableSpecIndex
        TagRptContSel.EnableTagSeenCount = TagRptReturnData.EnableTagSeenCount

        EPCMemSel = New C1G2EPCMemorySelector(True, True)
        TagRptContSel.SubParameters.Add(EPCMemSel)

        ImpinjTagRptContSel = New ImpinjTagReportContentSelector
        ImpinjTagRptContSel.SubParameters.Add(New ImpinjEnableSerializedTID(ImpinjSerializedTIDMode.Request_SerializedTID))

        Dim ROReportSpec As ROReportSpec = New ROReportSpec(ROReportTriggerType.Upon_N_Tags_Or_End_Of_ROSpec, 1)
        ROReportSpec.SubParameters.Add(TagRptContSel)

        ' ReaderMode is compared with the numeric value of ImpinjInventorySearchType.Mixed; only
        ' modes at or above it add the serialized TID selector to the report spec.
        If ReaderMode >= ImpinjInventorySearchType.Mixed Then
            ROReportSpec.SubParameters.Add(ImpinjTagRptContSel)
        End If

        'default reader config for AISpec with C1G2InventoryCommand
        Dim ROSpec As ROSpec
        ROSpec = New ROSpec(ROSPEC_ID, 0, ROSpecState.Disabled)
        ROSpec.SubParameters.Add(RoSpecBound)
        ROSpec.SubParameters.Add(AISpec)
        ROSpec.SubParameters.Add(ROReportSpec)

        Return ROSpec
    End Function
#End Region

#Region " Read Tag Methods "
    ''' <summary>
    ''' Deletes all specs, then adds and enables a fresh one. No explicit start is needed, because
    ''' the Immediate start trigger starts the spec when it is enabled. The add result is not
    ''' checked, and the enable result is returned.
    ''' </summary>
    Protected Function HandleReadTagStart() As Boolean
        Me.DeleteAllSpecs()
        mROSpec = BuildROSpec()
        Dim Success As Boolean = mLLRPComm.AddROSpec(mROSpec)
        Return mLLRPComm.EnableROSpec(mROSpec.ROSpecID)
    End Function
    ''' <summary>
    ''' Unlike HandleReadTagStart it also sends an explicit StartROSpec and returns that result. A
    ''' Nothing request throws on the first property access.
    ''' </summary>
    Protected Function HandleReadTagRequest(ByVal ReadTagReq As ReadTagRequest) As Boolean
        Me.DeleteAllSpecs()
        mROSpec = BuildROSpec(ReadTagReq.DurationTime_ms)
        Dim Success As Boolean = mLLRPComm.AddROSpec(mROSpec)
        Dim EnRes As Boolean = mLLRPComm.EnableROSpec(mROSpec.ROSpecID)

        'start reading
        Return mLLRPComm.StartROSpec(mROSpec.ROSpecID)
    End Function
    Protected Function HandleCancelReadTagRequest(ByVal ReadTagReq As ReadTagRequest) As Boolean
        Me.DeleteAllSpecs()
        ' Signaled only after the delete, so a waiter in StopReadTagWithWait resumes once the
        ' reader has no specs left; the result is always SUCCESS.
        mReadTagStopped.Set()
        Return SUCCESS
    End Function
    ''' <summary>
    ''' Clears the reader's specs and releases whoever waits on mWriteTagStopped.
    ''' </summary>
    Protected Sub HandleRecodeTagStop()
        Me.DeleteAllSpecs()
        Dim Success As Boolean = mWriteTagStopped.Set()
    End Sub
#End Region

#Region " Inventory Methods "
    ''' <summary>
    ''' Since the ROSpec stop trigger is Null, enabling starts an inventory that runs until the spec
    ''' is deleted. The enable result decides whether HandleCtrlEvent marks inventory as running.
    ''' </summary>
    Protected Function HandleInventoryStart(ByVal ReaderMode As Integer) As Boolean
        Dim Success As Boolean = Me.DeleteAllSpecs()
        mROSpec = BuildROSpec(ReaderMode)
        Dim AddRes As Boolean = mLLRPComm.AddROSpec(mROSpec)
        Return mLLRPComm.EnableROSpec(mROSpec.ROSpecID)
    End Function
    ''' <summary>
    ''' Deleting the specs ends the inventory on the reader. mReadTagStopped releases
    ''' StopInventoryWithWait, and clearing mInventoryRunning stops report batches from asking for
    ''' polls. The result is SUCCESS even if the delete fails.
    ''' </summary>
    Protected Function HandleInventoryStop() As Boolean
        Dim Success As Boolean = Me.DeleteAllSpecs()
        mReadTagStopped.Set()
        Dim ResetRes As Boolean = mInventoryRunning.Reset
        Return SUCCESS
    End Function
#End Region

    ''' <summary>
    ''' Walks a capabilities parameter list and casts each known LLRP parameter to its typed class
    ''' by type number, looking inside RegulatoryCapabilities for UHF band capabilities. The typed
    ''' values are kept only in locals, and unknown type numbers are skipped.
    ''' </summary>
    Protected Shared Sub DebugPrintReaderCapabilities(ByVal Caps As List(Of Parameter))
        Dim GenDevCap As GeneralDeviceCapabilities
        Dim RegCap As RegulatoryCapabilities
        Dim UHFBandCap As UHFBandCapabilities
        Dim C1G2LLRPCap As C1G2LLRPCapabilities

        For Each Parm As Parameter In Caps
            Select Case Parm.TypeNum
                Case 137
                    GenDevCap = CType(Parm, GeneralDeviceCapabilities)
                Case 142

                Case 141
                    RegCap = CType(Parm, RegulatoryCapabilities)
                    For Each SubParm As Parameter In RegCap.SubParameters
                        Select Case SubParm.TypeNum
                            Case 142
                                UHFBandCap = CType(SubParm, UHFBandCapabilities)
                        End Select
                    Next
                Case 139
                    C1G2LLRPCap = CType(Parm, C1G2LLRPCapabilities)

            End Select
        Next
    End Sub

End Class
End Namespace
