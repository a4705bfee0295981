' Runs on its own worker thread. ThreadMain first builds one LLRPControl per ReaderInfo, applies
' the enabled antenna settings and starts inventory on the enabled readers. It then idles, waking
' every mWakeupInterval milliseconds, until ShutdownEvent is set, and finally detaches its
' handlers and shuts every control down. Connection and tag events from the controls are raised
' again as this class's own events. The reader list and the tag queue are passed in by the caller,
' and each control is handed that same queue.
Imports RenleTro
Imports RenleTro.GalaxyTrack.GE
Imports RenleTro.Logger
Imports RenleTro.RFID.EPCglobal
Imports RenleTro.RFID.Impinj
Imports RenleTro.Utility
Imports System.Threading

Namespace Warehouse_Inventory
''' <summary>
''' Maintains the long-living readers in the system, performs configuration and tag-manipulation as necessary
''' </summary>
Public Class ReaderManager
    Inherits RenleTro.Threading.ThreadManager

    ''' <summary>
    ''' Wait timeout in milliseconds, so an idle loop wakes about every 4.12 seconds.
    ''' </summary>
    Protected mWakeupInterval As Integer = 4120

    Private Const MaxWaitHandles As Integer = 2

#Region "Members"
    ''' <summary>
    ''' Keyed by reader serial number and filled by InitializeReaders, so it stays Nothing until the
    ''' thread has started.
    ''' </summary>
    Private mControls As SortedList(Of String, LLRPControl)

    ''' <summary>
    ''' List of readers and configurations indexed by serial number
    ''' </summary>
    Private mReaders As SortedList(Of String, ReaderInfo)

    ''' <summary>
    ''' Queue through which to communicate tag data
    ''' </summary>
    Private mTagQueue As BlockingQueue(Of TagActivity)
#End Region

#Region "Types"
    Public Delegate Sub ConnectionStatusChangedDelegate(sender As LLRPControl, IsConnected As Boolean)
    Public Delegate Sub TagsReadDelegate(sender As String, TagList As List(Of TagActivity))
#End Region

#Region "Events"
    Public Event ConnectionStatusChanged As ConnectionStatusChangedDelegate

    Public Event TagsRead As TagsReadDelegate
#End Region

#Region "Constructors"
    Public Sub New(Readers As SortedList(Of String, ReaderInfo), TagQueue As BlockingQueue(Of TagActivity))
        mTagQueue = TagQueue
        mReaders = Readers
    End Sub
#End Region

    Public Overrides ReadOnly Property Name As String
        Get
            Return "ReaderManager"
        End Get
    End Property

#Region "Methods"
    Protected Overrides Sub ThreadMain()
        Dim WaitHandles() As WaitHandle = {ShutdownEvent}
        Dim Break As Boolean = False
        Dim WaitResult As Integer = WaitHandle.WaitTimeout
        Dim WaitStatus As Integer

        InitializeReaders()
        Do
            Try
                ' Break is set only here, so this zero-timeout check is the loop's only exit, and
                ' the wait below only paces the loop.
                If ShutdownEvent.WaitOne(0, False) Then
                    Break = True
                    Continue Do
                End If
                ' Returns the index of the signalled handle, or WaitTimeout after mWakeupInterval
                ' milliseconds.
                WaitResult = WaitHandle.WaitAny(WaitHandles, mWakeupInterval, False)
                Select Case WaitResult
                    Case WaitHandle.WaitTimeout
                    Case WHI_BaseThreadEvent 'Shutdown
                    Case 1
                    Case Else 'Error
                End Select
            Catch ex As Exception
                ' Exceptions are logged at Debug level and the loop carries on, so a single
                ' failure does not end the thread.
                Log(LogLevel.Debug, "Error in {0}: {1}", Me.Name, ex.ToString())
            End Try
        Loop Until Break

        ShutdownReaders()
    End Sub

    Private Sub InitializeReaders()
        mControls = New SortedList(Of String, LLRPControl)
        For Each Reader As ReaderInfo In mReaders.Values
            ' Every control pushes its tags into the shared mTagQueue as well as raising events.
            Dim ctrl As LLRPControl = ReaderInfo.CreateControl(Reader.IPAddress, Reader.License, mTagQueue)
            AddHandler ctrl.RFIDTagsRead, AddressOf reader_TagsRead
            AddHandler ctrl.ConnectionStatusChanged, AddressOf reader_ConnectionStatusChanged
            AddHandler ctrl.StatusChange, AddressOf reader_StatusChanged
            ctrl.Start()

            ' Disabled configurations are skipped, leaving that antenna as the control already has
            ' it.
            For Each Config As AntennaConfig In Reader.AntennaConfigs
                If Config.Enabled Then
                    ctrl.SetAntennaConfiguration(Config.AntennaNumber, Config.TxPower_dBm, Config.RxSens_dBm)
                End If
            Next

            If Reader.Enabled Then
                ctrl.StartInventory(0) ' No mode is given; mode 0 (ImpinjAUTOMode) reads until stopped
            End If
            ' SortedList.Add throws ArgumentException if two readers share a SerialNumber.
            mControls.Add(Reader.SerialNumber, ctrl)

        Next
    End Sub

    Private Sub ShutdownReaders()
        For Each Ctrl As LLRPControl In mControls.Values
            ' Handlers are removed before the shutdown, so events raised while a reader stops are
            ' not passed on.
            RemoveHandler Ctrl.RFIDTagsRead, AddressOf reader_TagsRead
            RemoveHandler Ctrl.ConnectionStatusChanged, AddressOf reader_ConnectionStatusChanged
            RemoveHandler Ctrl.StatusChange, AddressOf reader_StatusChanged

            Ctrl.ShutdownWithWait()
        Next
    End Sub

    Private Sub reader_ConnectionStatusChanged(sender As LLRPControl, IsConnected As Boolean)
        RaiseEvent ConnectionStatusChanged(sender, IsConnected)
        ' The control's own IsConnected property is checked, not the event argument, and a
        ' disconnected control is started again.
        If Not sender.IsConnected Then
            sender.Start()
        End If
    End Sub

    Private Sub reader_StatusChanged(sender As LLRPControl, status As LLRPControl.CtrlState)
    End Sub

    Private Sub reader_TagsRead(sender As LLRPControl, TagList As List(Of TagActivity))
        ' Subscribers receive the reader's serial number instead of the control object.
        RaiseEvent TagsRead(sender.SerialNumber, TagList)
    End Sub
#End Region
End Class
End Namespace
