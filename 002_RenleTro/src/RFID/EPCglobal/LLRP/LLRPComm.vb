Imports RenleTro.RFID.Impinj.LLRP

Namespace RFID.EPCglobal.LLRP
''' <summary>
''' LLRP client: binary LLRP over TCP port 5084 (or the same framing over a serial port). One request
''' is in flight at a time and its response is matched by MessageID (an ERROR_MESSAGE with ID 0 also
''' answers it). Reports, reader events and keepalives are raised on the receive thread; a handler's
''' exception is swallowed so the loop goes on. No member throws on a lost connection or a timeout:
''' each returns False or Nothing instead.
''' </summary>
Public Class LLRPComm
    Protected Const LLRP_PORT As Integer = 5084   ' LLRP's port, fixed
    ''' <summary>
    ''' A network Connect uses this twice: for the TCP connect and for the wait on the
    ''' ConnectionAttemptEvent. With the Disconnect it starts with, a connect can take up to about
    ''' 12 s (5 + 5 s, plus 1 + 1 s).
    ''' </summary>
    Protected Const CONNECT_TIMEOUT_MS As Integer = 5000
    Protected Const RESPONSE_TIMEOUT_MS As Integer = 5000
    Protected Const CLOSE_TIMEOUT_MS As Integer = 1000

    ''' <summary>
    ''' All three events are raised on the receive thread, which also reads every response. A
    ''' command sent from a handler cannot be answered until that handler returns, so it waits the
    ''' full timeout and gets Nothing.
    ''' </summary>
    Public Event OnROAccessReportReceived(ByVal sender As LLRPComm, ByVal ROAccessReport As RO_ACCESS_REPORT)
    Public Event OnReaderEventNotification(ByVal sender As LLRPComm, ByVal ReaderEventNtfData As ReaderEventNotificationData)
    Public Event OnKeepAlive(ByVal sender As LLRPComm)

    ''' <summary>
    ''' Holds the TcpClient or SerialPort. Disposing it makes the receive loop's blocking Read fail,
    ''' which ends the loop.
    ''' </summary>
    Protected mLink As IDisposable
    ''' <summary>
    ''' Close does not clear this field. An ending ReceiveLoop compares its own stream with it to
    ''' tell whether it still owns the connection.
    ''' </summary>
    Protected mStream As IO.Stream
    Protected mRxThread As System.Threading.Thread
    Protected mConnected As Boolean = False
    Protected mLastID As UInt32 = 0
    ''' <summary>
    ''' The lock order is mCallLock, then mPendingLock. The receive loop itself needs only
    ''' mPendingLock and mSendLock, so it never waits on a caller that holds mCallLock while waiting
    ''' for its response.
    ''' </summary>
    Protected mCallLock As Object = New Object
    ''' <summary>
    ''' Serializes writes, because the receive thread sends KEEPALIVE_ACK outside mCallLock while a
    ''' caller may be sending a request at the same moment.
    ''' </summary>
    Protected mSendLock As Object = New Object
    Protected mPendingLock As Object = New Object
    Protected mPendingID As UInt32
    Protected mWaiting As Boolean = False
    Protected mResponse As Message
    Protected mResponseEvent As System.Threading.ManualResetEvent = New System.Threading.ManualResetEvent(False)
    ''' <summary>
    ''' A value of -1 means no ConnectionAttemptEvent has arrived yet; Start treats only 0 as
    ''' success.
    ''' </summary>
    Protected mConnectStatus As Integer = -1
    Protected mConnectEvent As System.Threading.ManualResetEvent = New System.Threading.ManualResetEvent(False)

    Public Sub New()
    End Sub

    Public ReadOnly Property IsConnected As Boolean
        Get
            Dim RxThread As System.Threading.Thread = mRxThread
            Return mConnected AndAlso (RxThread IsNot Nothing) AndAlso RxThread.IsAlive
        End Get
    End Property

#Region " Connection "
    ''' <summary>
    ''' True once the reader's READER_EVENT_NOTIFICATION reports a successful ConnectionAttemptEvent.
    ''' </summary>
    Public Function Connect(ByVal IPAddress As String) As Boolean
        Disconnect()
        Dim Client As New Net.Sockets.TcpClient
        Try
            ' Wait returns False on a timeout and throws AggregateException when the connect
            ' fails, which the Catch turns into False.
            If Client.ConnectAsync(IPAddress, LLRP_PORT).Wait(CONNECT_TIMEOUT_MS) = False Then
                Client.Close()
                Return False
            End If
            Client.NoDelay = True
            Return Start(Client, Client.GetStream())
        Catch ex As Exception
            Client.Close()
            Return False
        End Try
    End Function

    Public Function Connect(ByVal PortName As String, ByVal BaudRate As Integer) As Boolean
        Disconnect()
        Dim Port As New IO.Ports.SerialPort(PortName, BaudRate)
        Try
            Port.Open()
            Return Start(Port, Port.BaseStream)
        Catch ex As Exception
            Port.Dispose()
            Return False
        End Try
    End Function

    Protected Function Start(ByVal Link As IDisposable, ByVal Stream As IO.Stream) As Boolean
        mLink = Link
        mStream = Stream
        ' Clears the previous attempt's status and signal, so only this connection's
        ' ConnectionAttemptEvent can satisfy the wait below.
        mConnectStatus = -1
        mConnectEvent.Reset()
        ' Set before the thread starts, so IsConnected is True as soon as the thread is alive; the
        ' loop clears it when the stream ends.
        mConnected = True
        mRxThread = New System.Threading.Thread(AddressOf ReceiveLoop)
        mRxThread.IsBackground = True
        mRxThread.Name = "LLRPComm"
        mRxThread.Start(Stream)
        ' Both Dispatch (on a ConnectionAttemptEvent) and the end of ReceiveLoop set
        ' mConnectEvent. If no attempt event came, the status is still -1, so a link that drops
        ' early fails at once instead of after the timeout.
        If mConnectEvent.WaitOne(CONNECT_TIMEOUT_MS) AndAlso (mConnectStatus = 0) Then
            Return True
        End If
        Close()
        Return False
    End Function

    ''' <summary>
    ''' CLOSE_CONNECTION, a short wait for its response, then the link is closed. Safe when not connected.
    ''' </summary>
    Public Sub Disconnect()
        ' CLOSE_CONNECTION is message type 14. Its response is waited for only up to
        ' CLOSE_TIMEOUT_MS and is not checked.
        If IsConnected Then
            Transact(New LLRPMessage(14), CLOSE_TIMEOUT_MS)
        End If
        Close()
    End Sub

    Protected Sub Close()
        mConnected = False
        Try
            If mLink IsNot Nothing Then mLink.Dispose()
        Catch ex As Exception
        End Try
        mLink = Nothing
        Dim RxThread As System.Threading.Thread = mRxThread
        ' Close skips the Join when it runs on the receive thread itself, as when a handler
        ' disconnects, because the thread would only wait the full CLOSE_TIMEOUT_MS on itself.
        If (RxThread IsNot Nothing) AndAlso (RxThread IsNot System.Threading.Thread.CurrentThread) Then
            RxThread.Join(CLOSE_TIMEOUT_MS)
        End If
    End Sub
#End Region

#Region " Commands "
    ''' <summary>
    ''' SET_READER_CONFIG with ResetToFactoryDefault.
    ''' </summary>
    Public Function Reset() As Boolean
        Return Command(New SET_READER_CONFIG(0, True), 13)
    End Function

    ''' <summary>
    ''' ID 0 deletes all ROSpecs.
    ''' </summary>
    Public Function DeleteROSpec(ByVal ROSpecID As UInt32) As Boolean
        Return Command(New LLRPMessage(21, UInt32Bytes(ROSpecID)), 31)
    End Function

    Public Function DeleteAccessSpec(ByVal AccessSpecID As UInt32) As Boolean
        Return Command(New LLRPMessage(41, UInt32Bytes(AccessSpecID)), 51)
    End Function

    Public Function AddROSpec(ByVal Spec As ROSpec) As Boolean
        Dim Request As New LLRPMessage(20)
        Request.SubParameters.Add(Spec)
        Return Command(Request, 30)
    End Function

    Public Function EnableROSpec(ByVal ROSpecID As UInt32) As Boolean
        ' LLRP starts only an enabled ROSpec, so the calls must come in the order AddROSpec,
        ' EnableROSpec, StartROSpec.
        Return Command(New LLRPMessage(24, UInt32Bytes(ROSpecID)), 34)
    End Function

    Public Function StartROSpec(ByVal ROSpecID As UInt32) As Boolean
        Return Command(New LLRPMessage(22, UInt32Bytes(ROSpecID)), 32)
    End Function

    ''' <summary>
    ''' ReaderCapabilities sends GET_READER_CAPABILITIES(All) with Impinj All_Capabilities; any other
    ''' value sends GET_READER_CONFIG with it (plus Impinj All_Configuration for All). On success
    ''' Parameters gets the response's parameters without its LLRPStatus.
    ''' </summary>
    Public Function GetReaderConfig(ByVal RequestedData As GetReaderConfigRequestedData, ByRef Parameters As List(Of Parameter), ByVal AntennaID As UInt16, ByVal GPIPortNum As UInt16, ByVal GPOPortNum As UInt16) As Boolean
        Dim w As New Utility.ByteWriter(False)
        Dim Request As LLRPMessage
        Dim ResponseType As UInt16
        If RequestedData = GetReaderConfigRequestedData.ReaderCapabilities Then
            w.Write(CByte(0))
            Request = New LLRPMessage(1, w.Data)
            Request.SubParameters.Add(New ImpinjRequestedData(1000))
            ResponseType = 11
        Else
            ' Fields are written in GET_READER_CONFIG's body order: AntennaID, RequestedData,
            ' GPIPortNum, GPOPortNum. The value 1000 never reaches the CByte, because it takes the
            ' other branch.
            w.Write(AntennaID)
            w.Write(CByte(RequestedData))
            w.Write(GPIPortNum)
            w.Write(GPOPortNum)
            Request = New LLRPMessage(2, w.Data)
            If RequestedData = GetReaderConfigRequestedData.All Then
                Request.SubParameters.Add(New ImpinjRequestedData(2000))
            End If
            ResponseType = 12
        End If
        Dim Response As Message = Transact(Request, RESPONSE_TIMEOUT_MS)
        ' On failure Parameters keeps whatever the caller passed in, so a caller that starts with
        ' Nothing still has Nothing.
        If IsSuccess(Response, ResponseType) = False Then
            Return False
        End If
        Parameters = New List(Of Parameter)(Response.SubParameters)
        Return True
    End Function

    ''' <summary>
    ''' GET_READER_CONFIG(All) as a status check; the configuration itself is not kept.
    ''' </summary>
    Public Function GetReaderConfig() As Boolean
        Dim Parameters As List(Of Parameter) = Nothing
        Return GetReaderConfig(GetReaderConfigRequestedData.All, Parameters, 0, 0, 0)
    End Function

    ''' <summary>
    ''' GET_REPORT; the reports arrive through OnROAccessReportReceived. Returns whether it was sent.
    ''' </summary>
    Public Function PollReader() As Boolean
        ' Shares mCallLock with Transact, so a poll made during a pending request waits until that
        ' request is answered or times out.
        SyncLock mCallLock
            If IsConnected = False Then Return False
            Dim Request As New LLRPMessage(60)
            ' GET_REPORT is not waited for: every RO_ACCESS_REPORT goes to the event, whatever its
            ' ID.
            Request.MessageID = NextID()
            Return Send(Request)
        End SyncLock
    End Function

    ''' <summary>
    ''' Sends Request (its MessageID is replaced) and waits for the answer: an ERROR_MESSAGE goes to
    ''' [Error], anything else to Response. Both stay Nothing after a timeout or a send failure.
    ''' </summary>
    Public Sub SendMessage(ByVal Request As Message, ByRef Response As Message, ByRef [Error] As ERROR_MESSAGE)
        Dim Reply As Message = Transact(Request, RESPONSE_TIMEOUT_MS)
        [Error] = TryCast(Reply, ERROR_MESSAGE)
        Response = If([Error] Is Nothing, Reply, Nothing)
    End Sub
#End Region

#Region " Transport "
    Protected Function Command(ByVal Request As Message, ByVal ResponseType As UInt16) As Boolean
        Return IsSuccess(Transact(Request, RESPONSE_TIMEOUT_MS), ResponseType)
    End Function

    Protected Shared Function IsSuccess(ByVal Response As Message, ByVal ResponseType As UInt16) As Boolean
        ' Success needs the expected message type and an LLRPStatus of M_Success. A Nothing after
        ' a timeout, or an ERROR_MESSAGE, fails the check.
        Return (Response IsNot Nothing) AndAlso (Response.MessageType = ResponseType) AndAlso
               (Response.LLRPStatus IsNot Nothing) AndAlso (Response.LLRPStatus.StatusCode = StatusCode.M_Success)
    End Function

    Protected Shared Function UInt32Bytes(ByVal Value As UInt32) As Byte()
        Dim w As New Utility.ByteWriter(False)
        w.Write(Value)
        Return w.Data
    End Function

    Protected Function NextID() As UInt32
        ' Wraps from UInt32.MaxValue to 1 instead of 0, because Dispatch also accepts an
        ' ERROR_MESSAGE with ID 0, so requests never use that ID. With VB's default overflow
        ' checks a plain +1 would throw. For example, 4294967295 is followed by 1.
        mLastID = If(mLastID = UInt32.MaxValue, 1UI, mLastID + 1UI)
        Return mLastID
    End Function

    Protected Function Transact(ByVal Request As Message, ByVal Timeout_ms As Integer) As Message
        SyncLock mCallLock
            If IsConnected = False Then Return Nothing
            Request.MessageID = NextID()
            ' The pending state is set up before Send, so a response that arrives immediately
            ' still finds mWaiting True and the right ID.
            SyncLock mPendingLock
                mResponse = Nothing
                mPendingID = Request.MessageID
                mWaiting = True
                mResponseEvent.Reset()
            End SyncLock
            If Send(Request) Then
                ' The wait also ends when ReceiveLoop ends, so a dropped link returns Nothing at
                ' once instead of after Timeout_ms. A failed Send skips the wait.
                mResponseEvent.WaitOne(Timeout_ms)
            End If
            SyncLock mPendingLock
                ' Cleared under the lock, so a late response for this ID is not stored and then
                ' taken by the next request.
                mWaiting = False
                Return mResponse
            End SyncLock
        End SyncLock
    End Function

    Protected Function Send(ByVal Msg As Message) As Boolean
        Try
            Dim Data() As Byte = Msg.Encode()
            SyncLock mSendLock
                mStream.Write(Data, 0, Data.Length)
            End SyncLock
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Protected Sub ReceiveLoop(ByVal State As Object)
        Dim Stream As IO.Stream = CType(State, IO.Stream)
        Try
            Do
                Dim Head(9) As Byte
                ' Reads the 10-byte LLRP header: a UInt16 of version and type, a UInt32 length and
                ' a UInt32 message ID. The end of the stream leaves the loop.
                If ReadFully(Stream, Head, 0, 10) = False Then Exit Do
                Dim HeadReader As New Utility.ByteReader(Head)
                HeadReader.ReadUInt16()
                ' The length counts the whole message, header included, so a value of 10 gives a
                ' header-only message and no further read.
                Dim Data(CInt(HeadReader.ReadUInt32()) - 1) As Byte
                Array.Copy(Head, Data, 10)
                If ReadFully(Stream, Data, 10, Data.Length - 10) = False Then Exit Do
                Dim Msg As Message = Nothing
                Try
                    Msg = Message.Decode(Data)
                Catch ex As Exception
                    ' A message that does not decode is skipped; the framing is intact.
                End Try
                If Msg IsNot Nothing Then Dispatch(Msg)
            Loop
        Catch ex As Exception
        End Try
        ' Only the loop of the current stream clears the flags, because a loop left over from an
        ' earlier link must not mark a newer connection down. Setting both events wakes Start and
        ' any waiting Transact at once.
        If Stream Is mStream Then
            mConnected = False
            mConnectEvent.Set()
            mResponseEvent.Set()
        End If
    End Sub

    Protected Shared Function ReadFully(ByVal Stream As IO.Stream, ByVal Buffer() As Byte, ByVal Offset As Integer, ByVal Count As Integer) As Boolean
        Do While Count > 0
            ' Read may return fewer bytes than asked; a return of 0 means the stream has ended.
            Dim n As Integer = Stream.Read(Buffer, Offset, Count)
            If n <= 0 Then Return False
            Offset += n
            Count -= n
        Loop
        Return True
    End Function

    Protected Sub Dispatch(ByVal Msg As Message)
        Try
            Select Case Msg.MessageType
                ' Type 61 is RO_ACCESS_REPORT, 62 is KEEPALIVE and 63 is
                ' READER_EVENT_NOTIFICATION; every other type is treated as a response.
                Case 61
                    RaiseEvent OnROAccessReportReceived(Me, CType(Msg, RO_ACCESS_REPORT))
                Case 62
                    Dim Ack As New LLRPMessage(72)
                    Ack.MessageID = Msg.MessageID
                    Send(Ack)
                    RaiseEvent OnKeepAlive(Me)
                Case 63
                    For Each Data As ReaderEventNotificationData In Msg.SubParameters.OfType(Of ReaderEventNotificationData)()
                        For Each Evt As Parameter In Data.SubParameters
                            If TypeOf Evt Is ConnectionAttemptEvent Then
                                mConnectStatus = CType(Evt, ConnectionAttemptEvent).Status
                                mConnectEvent.Set()
                            ElseIf Evt.TypeNum = 257 Then
                                ' ConnectionCloseEvent: the reader is about to close the link.
                                mConnected = False
                            End If
                        Next
                        RaiseEvent OnReaderEventNotification(Me, Data)
                    Next
                Case Else
                    SyncLock mPendingLock
                        ' A message is accepted only while a request is waiting and its ID
                        ' matches, or when it is an ERROR_MESSAGE with ID 0. Any other message,
                        ' such as a response that arrives after its timeout, is dropped.
                        If mWaiting AndAlso ((Msg.MessageID = mPendingID) OrElse (TypeOf Msg Is ERROR_MESSAGE AndAlso Msg.MessageID = 0)) Then
                            mResponse = Msg
                            mResponseEvent.Set()
                        End If
                    End SyncLock
            End Select
        Catch ex As Exception
            ' A handler's exception must not end the receive loop.
        End Try
    End Sub
#End Region
End Class
End Namespace
