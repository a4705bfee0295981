' Stands in for an RFID reader (a device) for this program's runs and tests: one LLRP connection, the
' messages it answers, its ROSpecs and the tag reports they produce.
Public Class ReaderSession
    Private Class RoSpec
        Public Id As Long, State As Integer             ' 0 Disabled, 1 Inactive, 2 Active
        Public StartType As Integer, StopType As Integer, StopMs As Long, AiStopType As Integer, AiStopMs As Long
        Public Antennas As New List(Of Integer)
        Public InvSpecId As Integer = 1
        Public ReportTrigger As Integer = 2, ReportN As Integer = 1, Content As Integer, MemSel As Integer
        Public SerialTid As Boolean, OptRead As Boolean
        Public ReadOp As Integer, ReadMb As Integer, ReadPtr As Integer, ReadCount As Integer
        Public Ends As DateTime, NextEmit As DateTime
    End Class

    Private Const MAX_ROSPECS As Integer = 1
    ' Shortest field part of each TLV type this reader looks into
    Private Shared ReadOnly MinBody As New Dictionary(Of Integer, Integer) From {
        {177, 6}, {179, 1}, {182, 5}, {183, 2}, {184, 5}, {186, 3}, {222, 2}, {223, 2}, {224, 6},
        {330, 1}, {331, 1}, {237, 3}, {238, 2}, {341, 11}, {348, 1}, {1023, 8}}

    Private ReadOnly mSet As ReaderSettings
    Private ReadOnly mClient As TcpClient
    Private ReadOnly mStream As NetworkStream
    Private ReadOnly mMayDrop As Boolean
    Private ReadOnly mAccepted As DateTime = DateTime.UtcNow
    Private ReadOnly mSpecs As New SortedDictionary(Of Long, RoSpec)
    Private ReadOnly mBuffered As New List(Of Byte())
    Private ReadOnly mRx As New Dictionary(Of Integer, Integer)
    Private ReadOnly mTx As New Dictionary(Of Integer, Integer())
    Private mSpec As RoSpec, mConfiguring As Boolean, mCurAnt As Integer
    Private mExtensions As Boolean, mClosed As Boolean

    Public Sub New(settings As ReaderSettings, client As TcpClient, mayDrop As Boolean)
        mSet = settings
        mClient = client
        mStream = client.GetStream()
        mMayDrop = mayDrop
    End Sub

    Public Sub Run()
        Dim emitter As New Thread(AddressOf EmitLoop) With {.IsBackground = True}
        Try
            SyncLock Me
                Send(New LlrpWriter().Tlv(246).Tlv(128).U64(NowMicros()).Done().Tlv(256).U16(0).Done().Done().ToMessage(63, 0))
            End SyncLock
            emitter.Start()
            Dim head(9) As Byte
            Do While Not mClosed AndAlso ReadFull(head)
                Dim t = U16(head, 0) And &H3FF, ver = (head(0) >> 2) And 7, len = U32(head, 2), id = U32(head, 6)
                If len < 10 OrElse len > 1048576 Then Console.WriteLine("bad message length " & len & ", closing") : Exit Do
                Dim body(CInt(len) - 11) As Byte
                If Not ReadFull(body) Then Exit Do
                Console.WriteLine("recv " & MsgName(t) & " (" & t & ") id=" & id & " len=" & len)
                SyncLock Me
                    Handle(t, ver, id, body)
                End SyncLock
            Loop
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is SocketException
        End Try
        mClosed = True
        mClient.Close()
        If emitter.IsAlive Then emitter.Join()
    End Sub

    Private Function ReadFull(buf() As Byte) As Boolean
        Dim got = 0
        Do While got < buf.Length
            Dim n = mStream.Read(buf, got, buf.Length - got)
            If n <= 0 Then Return False
            got += n
        Loop
        Return True
    End Function

    Private Sub Send(msg() As Byte)
        mStream.Write(msg, 0, msg.Length)
    End Sub

    Private Shared Function NowMicros() As Long
        Return (DateTime.UtcNow - New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)).Ticks \ 10
    End Function

    Private Shared Function MsgName(t As Integer) As String
        Select Case t
            Case 1 : Return "GET_READER_CAPABILITIES"
            Case 2 : Return "GET_READER_CONFIG"
            Case 3 : Return "SET_READER_CONFIG"
            Case 14 : Return "CLOSE_CONNECTION"
            Case 20 : Return "ADD_ROSPEC"
            Case 21 : Return "DELETE_ROSPEC"
            Case 22 : Return "START_ROSPEC"
            Case 23 : Return "STOP_ROSPEC"
            Case 24 : Return "ENABLE_ROSPEC"
            Case 25 : Return "DISABLE_ROSPEC"
            Case 40 : Return "ADD_ACCESSSPEC"
            Case 41 : Return "DELETE_ACCESSSPEC"
            Case 60 : Return "GET_REPORT"
            Case 72 : Return "KEEPALIVE_ACK"
            Case 1023 : Return "CUSTOM_MESSAGE"
            Case Else : Return "message"
        End Select
    End Function

    Private Sub Handle(t As Integer, ver As Integer, id As Long, b() As Byte)
        Dim w As New LlrpWriter()
        If ver <> 1 Then Send(w.Status(110, "unsupported version " & ver).ToMessage(100, id)) : Return
        Try
            Select Case t
                Case 1 : Send(Capabilities(b).ToMessage(11, id))
                Case 2 : Send(Config(b).ToMessage(12, id))
                Case 3 : Send(SetConfig(b).ToMessage(13, id))
                Case 14 : Send(w.Status(0).ToMessage(4, id)) : mClosed = True
                Case 20 : Send(AddSpec(b).ToMessage(30, id))
                Case 21
                    Dim l = Specs(U32(b, 0))
                    For Each s In l : mSpecs.Remove(s.Id) : Next
                    Console.WriteLine("  deleted " & l.Count & " ROSpec(s)")
                    Send(Missing(w, "ROSpecID", U32(b, 0), l).ToMessage(31, id))
                Case 22, 24 : Send(EnableOrStart(t, U32(b, 0)).ToMessage(t + 10, id))
                ' No AccessSpec is ever stored, so any nonzero AccessSpecID gets status 101 here,
                ' while 0 always succeeds.
                Case 41 : Send(Missing(w, "AccessSpecID", U32(b, 0), New List(Of RoSpec)).ToMessage(51, id))
                Case 60
                    If mBuffered.Count > 0 Then
                        For Each r In mBuffered : w.Bytes(r) : Next
                        Console.WriteLine("  sent RO_ACCESS_REPORT with " & mBuffered.Count & " buffered tag(s)")
                        mBuffered.Clear()
                        Send(w.ToMessage(61, id))
                    End If
                Case 72
                Case 1023
                    If b.Length >= 5 AndAlso U32(b, 0) = LlrpWriter.IMPINJ AndAlso b(4) = 21 Then
                        mExtensions = True
                        Console.WriteLine("  Impinj extensions enabled")
                        Send(w.U32(LlrpWriter.IMPINJ).U8(22).Status(0).ToMessage(1023, id))
                    Else
                        Send(w.Status(109, "unsupported custom message").ToMessage(100, id))
                    End If
                ' In this stub STOP_ROSPEC, DISABLE_ROSPEC and ADD_ACCESSSPEC end here with an
                ' ERROR_MESSAGE and status 109, whereas LLRP gives each its own response message;
                ' so a started ROSpec leaves the Active state only when its duration ends, or goes
                ' away with DELETE_ROSPEC, a factory reset or the connection.
                Case Else : Send(w.Status(109, MsgName(t) & " (" & t & ") is not supported").ToMessage(100, id))
            End Select
        Catch ex As IndexOutOfRangeException
            Send(New LlrpWriter().Status(101, "message body too short").ToMessage(100, id))
        End Try
    End Sub

    ' Specs with this id; 0 means all
    Private Function Specs(id As Long) As List(Of RoSpec)
        Return mSpecs.Values.Where(Function(s) id = 0 OrElse s.Id = id).ToList()
    End Function

    Private Shared Function Missing(w As LlrpWriter, what As String, id As Long, found As List(Of RoSpec)) As LlrpWriter
        If id <> 0 AndAlso found.Count = 0 Then Return w.Status(101, what & " " & id & " not found")
        Return w.Status(0)
    End Function

    Private Function EnableOrStart(t As Integer, id As Long) As LlrpWriter
        Dim w As New LlrpWriter(), l = Specs(id)
        If t = 24 AndAlso mSet.Refuse = "enable" Then Console.WriteLine("  refused (--refuse enable)") : Return w.Status(100, "ROSpec refused by the reader's settings")
        If id <> 0 AndAlso l.Count = 0 Then Return w.Status(101, "ROSpecID " & id & " not found")
        For Each s In l
            If t = 24 AndAlso s.State = 0 Then
                s.State = 1
                Console.WriteLine("  ROSpec " & s.Id & " enabled")
                ' Only the Immediate start trigger (1) starts a spec on enable; a Periodic or GPI
                ' start trigger never fires in this stub, so such a spec runs only after
                ' START_ROSPEC.
                If s.StartType = 1 Then StartSpec(s)
            ElseIf t = 22 Then
                If s.State = 0 Then Return w.Status(101, "ROSpec " & s.Id & " is disabled")
                If s.State = 1 Then StartSpec(s)
            End If
        Next
        Return w.Status(0)
    End Function

    Private Sub StartSpec(s As RoSpec)
        Dim ms = Long.MaxValue
        ' Only Duration stop triggers (type 1) of the ROSpec and the AISpec set an end; a GPI or
        ' tag-observation trigger is ignored here, so such a spec runs until it is deleted, reset
        ' or its connection closes.
        If s.StopType = 1 Then ms = s.StopMs
        If s.AiStopType = 1 Then ms = Math.Min(ms, s.AiStopMs)
        s.State = 2
        s.NextEmit = DateTime.UtcNow
        s.Ends = If(ms = Long.MaxValue, DateTime.MaxValue, s.NextEmit.AddMilliseconds(ms))
        Console.WriteLine("  ROSpec " & s.Id & " started" & If(ms = Long.MaxValue, "", " for " & ms & " ms"))
    End Sub

    Private Function AddSpec(b() As Byte) As LlrpWriter
        Dim w As New LlrpWriter()
        If mSet.Refuse = "add" Then Console.WriteLine("  refused (--refuse add)") : Return w.Status(100, "ROSpec refused by the reader's settings")
        mSpec = New RoSpec()
        If Not Parse(b, 0, b.Length) Then Return w.Status(100, "malformed ROSpec parameter")
        Dim s = mSpec
        If s.Id = 0 Then Return w.Status(101, "ROSpecID 0 is not allowed")
        If s.State <> 0 Then Return w.Status(101, "CurrentState must be Disabled")
        If mSpecs.ContainsKey(s.Id) Then Return w.Status(101, "ROSpecID " & s.Id & " already exists")
        If mSpecs.Count >= MAX_ROSPECS Then Return w.Status(105, "at most " & MAX_ROSPECS & " ROSpec")
        mSpecs(s.Id) = s
        Console.WriteLine(String.Format("  ROSpec {0} added: start {1}, stop {2}/{3} ms, AISpec stop {4}/{5} ms, antennas [{6}], report {7}/N={8}, content {9:X4}, memory {10:X2}, serialized TID {11}, optimized read {12}",
            s.Id, s.StartType, s.StopType, s.StopMs, s.AiStopType, s.AiStopMs, String.Join(",", s.Antennas), s.ReportTrigger, s.ReportN, s.Content, s.MemSel, s.SerialTid, s.OptRead))
        Return w.Status(0)
    End Function

    Private Function SetConfig(b() As Byte) As LlrpWriter
        Dim w As New LlrpWriter()
        If (b(0) And &H80) <> 0 Then
            mSpecs.Clear() : mBuffered.Clear() : mRx.Clear() : mTx.Clear()
            Console.WriteLine("  reset to factory defaults")
        End If
        mSpec = New RoSpec()
        mConfiguring = True
        Dim ok = Parse(b, 1, b.Length)
        mConfiguring = False
        Return If(ok, w.Status(0), w.Status(100, "malformed parameter"))
    End Function

    ' Walks the TLV parameters in b(p..e) into mSpec (or, for SET_READER_CONFIG, the antenna settings);
    ' False when a TLV length does not fit its parent, a field is cut short or a TV parameter turns up.
    Private Function Parse(b() As Byte, p As Integer, e As Integer) As Boolean
        Do While p < e
            If p + 4 > e OrElse (b(p) And &H80) <> 0 Then Return False
            Dim t = U16(b, p) And &H3FF, l = U16(b, p + 2), q = p + 4, pe = p + l, need = 0, ok = True, s = mSpec
            If l < 4 OrElse pe > e Then Return False
            If MinBody.TryGetValue(t, need) AndAlso q + need > pe Then Return False
            Select Case t
                Case 177 : s.Id = U32(b, q) : s.State = b(q + 5) : ok = Parse(b, q + 6, pe)
                Case 178, 244 : ok = Parse(b, q, pe)
                Case 179 : s.StartType = b(q) : ok = Parse(b, q + 1, pe)
                Case 182 : s.StopType = b(q) : s.StopMs = U32(b, q + 1) : ok = Parse(b, q + 5, pe)
                Case 183
                    Dim n = U16(b, q)
                    If q + 2 + 2 * n > pe Then Return False
                    For i = 0 To n - 1 : s.Antennas.Add(U16(b, q + 2 + 2 * i)) : Next
                    ok = Parse(b, q + 2 + 2 * n, pe)
                Case 184 : s.AiStopType = b(q) : s.AiStopMs = U32(b, q + 1) : ok = Parse(b, q + 5, pe)
                Case 186 : s.InvSpecId = U16(b, q) : ok = Parse(b, q + 3, pe)
                Case 222 : mCurAnt = U16(b, q) : ok = Parse(b, q + 2, pe)
                Case 223
                    ' kept from SET_READER_CONFIG; an ROSpec's antenna settings are only shown
                    If mConfiguring Then mRx(mCurAnt) = U16(b, q)
                    Console.WriteLine("  antenna {0}: ReceiverSensitivity index {1} = {2}", mCurAnt, U16(b, q), TableText(RxValue(U16(b, q)), 1, -80))
                ' Transmit power and receive sensitivity are only logged and echoed by
                ' GET_READER_CONFIG; they never change which tags are reported or the RSSI given
                ' for them.
                Case 224
                    If mConfiguring Then mTx(mCurAnt) = {U16(b, q), U16(b, q + 2), U16(b, q + 4)}
                    Console.WriteLine("  antenna {0}: HopTableID {1}, ChannelIndex {2}, TransmitPower index {3} = {4}", mCurAnt, U16(b, q), U16(b, q + 2), U16(b, q + 4), TableText(TxValue(U16(b, q + 4)), 100, 0))
                Case 330, 331 : ok = Parse(b, q + 1, pe)
                Case 237 : s.ReportTrigger = b(q) : s.ReportN = U16(b, q + 1) : ok = Parse(b, q + 3, pe)
                Case 238 : s.Content = U16(b, q) : ok = Parse(b, q + 2, pe)
                Case 341 : s.ReadOp = U16(b, q) : s.ReadMb = b(q + 6) >> 6 : s.ReadPtr = U16(b, q + 7) : s.ReadCount = U16(b, q + 9)
                Case 348 : s.MemSel = b(q)
                Case 1023
                    Dim st = U32(b, q + 4)
                    If U32(b, q) = LlrpWriter.IMPINJ Then
                        If (st = 51 OrElse st = 65) AndAlso q + 10 > pe Then Return False
                        If st = 50 Then ok = Parse(b, q + 8, pe)
                        If st = 51 Then s.SerialTid = U16(b, q + 8) <> 0
                        If st = 65 Then s.OptRead = U16(b, q + 8) <> 0 : ok = Parse(b, q + 10, pe)
                    End If
            End Select
            If Not ok Then Return False
            p = pe
        Loop
        Return True
    End Function

    ' The reader's tables: receive sensitivity index 1 -> 0, 2..42 -> 10..50 dB above -80 dBm;
    ' transmit power index 1..81 -> 10.00..30.00 dBm in 0.25 dB steps (dBm x 100). -1 = no such index.
    Private Shared Function RxValue(i As Integer) As Integer
        Return If(i = 1, 0, If(i >= 2 AndAlso i <= 42, i + 8, -1))
    End Function
    Private Shared Function TxValue(i As Integer) As Integer
        Return If(i >= 1 AndAlso i <= 81, 1000 + 25 * (i - 1), -1)
    End Function
    Private Shared Function TableText(v As Integer, scale As Integer, offset As Integer) As String
        Return If(v < 0, "(not in the table)", (v / scale + offset).ToString("0.##", Globalization.CultureInfo.InvariantCulture) & " dBm")
    End Function
    Private Function RxOf(a As Integer) As Integer
        Return If(mRx.ContainsKey(a), mRx(a), If(mRx.ContainsKey(0), mRx(0), 1))
    End Function
    Private Function TxOf(a As Integer) As Integer()
        Return If(mTx.ContainsKey(a), mTx(a), If(mTx.ContainsKey(0), mTx(0), {1, 1, 81}))
    End Function

    ' The RequestedData of a custom ImpinjRequestedData (subtype 21) among the TLVs from p, or -1
    Private Function ImpinjRequest(b() As Byte, p As Integer) As Long
        Do While p + 16 <= b.Length AndAlso U16(b, p + 2) >= 4
            If (U16(b, p) And &H3FF) = 1023 AndAlso U32(b, p + 4) = LlrpWriter.IMPINJ AndAlso U32(b, p + 8) = 21 Then Return U32(b, p + 12)
            p += U16(b, p + 2)
        Loop
        Return -1
    End Function

    Private Function ImpinjData(requested As Long, ParamArray wanted() As Long) As Boolean
        If Not wanted.Contains(requested) Then Return False
        If Not mExtensions Then Console.WriteLine("  Impinj data left out: extensions not enabled")
        Return mExtensions
    End Function

    Private Function Capabilities(b() As Byte) As LlrpWriter
        Dim rd = b(0), w = New LlrpWriter().Status(0)
        If rd = 0 OrElse rd = 1 Then
            w.Tlv(137).U16(mSet.Antennas).U16(&H4000).U32(LlrpWriter.IMPINJ).U32(1).Utf8v("5.12.0.240")
            For i = 1 To 42 : w.Tlv(139).U16(i).U16(RxValue(i)).Done() : Next
            w.Tlv(141).U16(4).U16(4).Done()
            For a = 1 To mSet.Antennas : w.Tlv(140).U16(a).U16(1).U8(1).Done() : Next
            w.Done()
        End If
        If rd = 0 OrElse rd = 2 Then w.Tlv(142).U8(&H58).U8(1).U16(0).U32(MAX_ROSPECS).U32(32).U32(1).U32(0).U32(0).Done()
        If rd = 0 OrElse rd = 3 Then
            w.Tlv(143).U16(840).U16(1).Tlv(144)
            For i = 1 To 81 : w.Tlv(145).U16(i).U16(TxValue(i)).Done() : Next
            w.Tlv(146).U8(&H80).Tlv(147).U8(1).U8(0).U16(50)
            For c = 0 To 49 : w.U32(902750 + 500 * c) : Next
            w.Done().Done()
            w.Tlv(328).Tlv(329).U32(2).U8(&H80).U8(2).U8(2).U8(3).U32(64000).U32(2000).U32(20000).U32(20000).U32(0).Done().Done()
            w.Done().Done()
        End If
        If rd = 0 OrElse rd = 4 Then w.Tlv(327).U8(0).U16(2).Done()
        If ImpinjData(ImpinjRequest(b, 1), 1000, 1001) Then
            w.Custom(29).Utf8v("Speedway R420").Utf8v(mSet.Serial).Utf8v("5.12.0.240").Utf8v("5.12.0.240").Utf8v("5.12.0.0").Utf8v("260-005-000").Done()
        End If
        Return w
    End Function

    Private Function Config(b() As Byte) As LlrpWriter
        Dim aid = U16(b, 0), rd = b(2), w = New LlrpWriter().Status(0)
        Dim ants = Enumerable.Range(1, mSet.Antennas).Where(Function(a) aid = 0 OrElse a = aid).ToList()
        If rd = 0 OrElse rd = 1 Then w.Tlv(218).U8(0).U16(6).Bytes(mSet.Mac).Done()
        If rd = 0 OrElse rd = 2 Then
            For Each a In ants : w.Tlv(221).U8(If(mSet.Connected(a), &H80, 0)).U16(a).U16(0).Done() : Next
        End If
        If rd = 0 OrElse rd = 3 Then
            For Each a In ants
                Dim tx = TxOf(a)
                w.Tlv(222).U16(a).Tlv(223).U16(RxOf(a)).Done().Tlv(224).U16(tx(0)).U16(tx(1)).U16(tx(2)).Done().Done()
            Next
        End If
        ' KeepaliveSpec is always reported with trigger 0 and no KEEPALIVE message is ever sent,
        ' whatever SET_READER_CONFIG asked for, unlike an LLRP reader, which sends them at the
        ' configured period.
        If rd = 0 OrElse rd = 8 Then w.Tlv(220).U8(0).U32(0).Done()
        Dim imp = ImpinjRequest(b, 7)
        If ImpinjData(imp, 2000) Then
            For h = 1 To 4 : w.Custom(1538).U16(h).U16(mSet.HubConnected(h - 1)).U16(mSet.HubFault(h - 1)).Done() : Next
        End If
        If ImpinjData(imp, 2000, 2004) Then w.Custom(37).U16(mSet.Temperature).Done()
        Return w
    End Function

    Private Function TagReport(s As RoSpec, t As SimTag) As Byte()
        Dim w As New LlrpWriter(), c = s.Content, now = NowMicros()
        w.Tlv(240)
        If t.Epc.Length = 12 Then w.Tv(13).Bytes(t.Epc) Else w.Tlv(241).U16(t.Epc.Length * 8).Bytes(t.Epc).Done()
        If (c And &H8000) <> 0 Then w.Tv(9).U32(s.Id)
        If (c And &H4000) <> 0 Then w.Tv(14).U16(1)
        If (c And &H2000) <> 0 Then w.Tv(10).U16(s.InvSpecId)
        If (c And &H1000) <> 0 Then w.Tv(1).U16(t.Antenna)
        If (c And &H800) <> 0 Then w.Tv(7).U16(TxOf(t.Antenna)(1))
        If (c And &H400) <> 0 Then w.Tv(6).U8(t.Rssi)
        If (c And &H200) <> 0 Then w.Tv(2).U64(now)
        If (c And &H100) <> 0 Then w.Tv(4).U64(now)
        If (c And &H80) <> 0 Then w.Tv(8).U16(1)
        If (s.MemSel And &H40) <> 0 Then w.Tv(12).U16(t.Pc)
        If (s.MemSel And &H80) <> 0 Then w.Tv(11).U16(t.Crc)
        If (c And &H40) <> 0 Then w.Tv(16).U32(0)
        If s.OptRead Then
            Dim bank = t.Bank(s.ReadMb), n = If(s.ReadCount = 0, bank.Count - s.ReadPtr, s.ReadCount)
            Dim ok = n >= 0 AndAlso s.ReadPtr + n <= bank.Count
            w.Tlv(349).U8(If(ok, 0, 4)).U16(s.ReadOp).Words(If(ok, bank.GetRange(s.ReadPtr, n), New List(Of Integer))).Done()
        End If
        If s.SerialTid Then w.Custom(55).Words(t.Tid).Done()
        Return w.Done().ToArray()
    End Function

    ' While an ROSpec runs, every tag on one of its antennas is reported each interval (filters are not applied).
    Private Sub EmitLoop()
        Dim reported = False
        Try
            Do Until mClosed
                Thread.Sleep(20)
                SyncLock Me
                    Dim now = DateTime.UtcNow
                    If mMayDrop AndAlso ((mSet.DropSeconds > 0 AndAlso (now - mAccepted).TotalSeconds >= mSet.DropSeconds) OrElse (mSet.DropAfterReport AndAlso reported)) Then
                        Console.WriteLine("dropping the connection (--drop)")
                        Exit Do
                    End If
                    For Each s In mSpecs.Values.Where(Function(x) x.State = 2)
                        If now >= s.Ends Then
                            s.State = 1
                            Console.WriteLine("  ROSpec " & s.Id & " stopped (duration)")
                        ElseIf now >= s.NextEmit Then
                            s.NextEmit = now.AddMilliseconds(mSet.IntervalMs)
                            For Each t In mSet.Tags.Where(Function(x) mSet.Connected(x.Antenna) AndAlso (s.Antennas.Count = 0 OrElse s.Antennas.Contains(0) OrElse s.Antennas.Contains(x.Antenna)))
                                ' Any trigger but 0 sends each tag at once in its own
                                ' RO_ACCESS_REPORT and ReportN is never consulted, whereas under
                                ' LLRP the reader gathers up to N tags or waits for the end of the
                                ' AISpec or ROSpec.
                                If s.ReportTrigger = 0 Then
                                    mBuffered.Add(TagReport(s, t))
                                Else
                                    Send(New LlrpWriter().Bytes(TagReport(s, t)).ToMessage(61, 0))
                                    Console.WriteLine("  sent RO_ACCESS_REPORT " & ToHex(t.Epc) & " antenna " & t.Antenna & " rssi " & t.Rssi)
                                    reported = True
                                End If
                            Next
                        End If
                    Next
                End SyncLock
            Loop
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is ObjectDisposedException
        End Try
        mClosed = True
        mClient.Close()
    End Sub
End Class
