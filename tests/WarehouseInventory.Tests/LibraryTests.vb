Imports RenleTro.Communications
Imports RenleTro.Data
Imports RenleTro.Logger
Imports RenleTro.Threading
Imports RenleTro.Utility
Imports RenleTro.Windows.Forms

''' <summary>
''' The utility library (002) as the program and its callers use it, then the error paths they rest on.
''' </summary>
Public Class LibraryTests

#Region "Helpers"
    ''' <summary>A thread whose ThreadMain watches the shutdown event, as ReaderManager and TagManager do.</summary>
    Private Class Worker
        Inherits ThreadManager
        ''' <summary>
        ''' Set each time ThreadMain begins; a ManualResetEvent stays set, so callers Reset it
        ''' before each Start.
        ''' </summary>
        Public ReadOnly Started As New System.Threading.ManualResetEvent(False)
        ''' <summary>
        ''' Written by the worker thread and read by the test thread, hence the Interlocked
        ''' increments.
        ''' </summary>
        Public Runs As Integer
        ''' <summary>
        ''' Counts calls of the base class's OnShutdownEventSet hook.
        ''' </summary>
        Public ShutdownCalls As Integer
        ''' <summary>
        ''' When True, ThreadMain throws right after signalling Started.
        ''' </summary>
        Public Fail As Boolean
        ''' <summary>
        ''' When set, ThreadMain blocks on it before it ever looks at the shutdown event, so the
        ''' thread does not notice a shutdown request while it waits.
        ''' </summary>
        Public Hold As System.Threading.ManualResetEvent

        Public Overrides ReadOnly Property Name As String
            Get
                Return "Worker"
            End Get
        End Property

        ''' <summary>
        ''' Returns only once ShutdownEvent is signalled, polling it every 20 ms.
        ''' </summary>
        Protected Overrides Sub ThreadMain()
            System.Threading.Interlocked.Increment(Runs)
            Started.Set()
            If Fail Then Throw New InvalidOperationException("worker failed")
            If Hold IsNot Nothing Then Hold.WaitOne()
            Do
            Loop Until ShutdownEvent.WaitOne(20, False)
        End Sub

        ''' <summary>
        ''' Only counts; the tests compare the count with the number of shutdowns they requested.
        ''' </summary>
        Protected Overrides Sub OnShutdownEventSet()
            System.Threading.Interlocked.Increment(ShutdownCalls)
        End Sub
    End Class

    ''' <summary>
    ''' Public type with public fields and an implicit parameterless constructor, which
    ''' XmlSerializer requires.
    ''' </summary>
    Public Class XmlSample
        Public Name As String
        Public Count As Integer
    End Class

    Private Shared Function NewTempDir() As String
        Return System.IO.Path.Combine(System.IO.Path.GetTempPath(), "LibraryTests_" & Guid.NewGuid().ToString("N"))
    End Function

    ''' <summary>Runs the call on its own thread and fails the test if it has not returned within ms.</summary>
    Private Shared Function CallWithin(ByVal ms As Integer, ByVal action As Action) As Exception
        ' Holds any exception the call throws on its own thread; it is returned so the caller can
        ' check its type.
        Dim err As Exception = Nothing
        Dim t As New System.Threading.Thread(Sub()
                                                 Try
                                                     action()
                                                 Catch ex As Exception
                                                     err = ex
                                                 End Try
                                             End Sub)
        ' Background, so a call that never finishes cannot keep the test process alive.
        t.IsBackground = True
        t.Start()
        ' Join returns False if the call is still running after ms.
        Dim done As Boolean = t.Join(ms)
        If Not done Then t.Abort()
        Assert.True(done, "the call was still running after " & ms & " ms")
        ' Nothing when the call returned normally.
        Return err
    End Function
#End Region

#Region "ThreadManager"
    <Fact>
    Public Sub ThreadManager_StartRunsThreadMain_ShutdownWithWaitEndsIt_AndItRestarts()
        Dim w As New Worker
        For run As Integer = 1 To 2
            ' Reset so the wait below sees this run's start, not the previous run's.
            w.Started.Reset()
            w.Start()
            Assert.True(w.Started.WaitOne(5000))
            w.Start()   ' ignored while ThreadMain runs
            Assert.True(w.IsRunning)
            ' True means ThreadMain returned within 5 s of the shutdown signal.
            Assert.True(w.ShutdownWithWait(5000))
            Assert.False(w.IsRunning)
        Next
        ' Two runs, not four, because each second Start was ignored; two hook calls, one per
        ' ShutdownWithWait.
        Assert.Equal(2, w.Runs)
        Assert.Equal(2, w.ShutdownCalls)
    End Sub

    <Fact>
    Public Sub ThreadManager_ShutdownThreads_SignalsAndWaitsForEveryThread()
        Dim a As New Worker, b As New Worker
        a.Start()
        b.Start()
        Assert.True(a.Started.WaitOne(5000) AndAlso b.Started.WaitOne(5000))
        ' The Nothing entry is skipped; both workers are signalled and waited on within the one 5
        ' s limit.
        ThreadManager.ShutdownThreads(5000, a, Nothing, b)
        Assert.False(a.IsRunning)
        Assert.False(b.IsRunning)
        Assert.Equal(1, a.ShutdownCalls)
        Assert.Equal(1, b.ShutdownCalls)
    End Sub

    <Fact>
    Public Sub ThreadManager_ErrorPaths_FailingThreadMainIsContained_IgnoredSignalTimesOut()
        Dim failing As New Worker With {.Fail = True}
        failing.Start()
        ' The exception ends ThreadMain without reaching the test, and WaitForShutdown still sees
        ' the thread finish.
        Assert.True(failing.WaitForShutdown(5000))
        failing.Start()   ' the exception still released the shutdown event
        Assert.True(failing.WaitForShutdown(5000))
        ' Both Starts ran ThreadMain, so a failed run leaves the worker restartable.
        Assert.Equal(2, failing.Runs)

        Dim stubborn As New Worker With {.Hold = New System.Threading.ManualResetEvent(False)}
        stubborn.Start()
        Assert.True(stubborn.Started.WaitOne(5000))
        ' ThreadMain is blocked on Hold, so it misses the signal for 200 ms; the call returns
        ' False while the thread keeps running.
        Assert.False(stubborn.ShutdownWithWait(200))
        Assert.True(stubborn.IsRunning)
        stubborn.Hold.Set()
        ' Once released, the loop finds the shutdown event already signalled and returns on its
        ' first check.
        Assert.True(stubborn.WaitForShutdown(5000))

        Assert.True(New Worker().ShutdownWithWait(0))   ' never started counts as shut down
    End Sub
#End Region

#Region "BlockingQueue"
    <Fact>
    Public Sub BlockingQueue_KeepsOrderAcrossTheWrap_AndBlocksUntilAnotherThreadActs()
        Dim q As New BlockingQueue(Of Integer)(3)
        For i As Integer = 1 To 3
            q.Enqueue(i)
        Next
        Assert.True(q.IsFull)
        Dim consumer As New System.Threading.Thread(Sub()
                                                        System.Threading.Thread.Sleep(100)
                                                        q.Dequeue()
                                                    End Sub)
        consumer.Start()
        ' Blocks until the consumer takes the 1, then stores the 4.
        q.Enqueue(4, 5000)   ' waits for the consumer, then wraps into the freed slot
        consumer.Join()
        ' A zero timeout returns at once because items are present; first-in first-out order
        ' survives the wrap: 2, 3, 4.
        Assert.Equal(New Integer() {2, 3, 4}, New Integer() {q.Dequeue(0), q.Dequeue(0), q.Dequeue(0)})
        Assert.True(q.IsEmpty)

        Dim producer As New System.Threading.Thread(Sub()
                                                        System.Threading.Thread.Sleep(100)
                                                        q.Enqueue(5)
                                                    End Sub)
        producer.Start()
        ' Blocks until the producer adds 5 about 100 ms later.
        Assert.Equal(5, q.Dequeue(5000))
        producer.Join()
    End Sub

    <Fact>
    Public Sub BlockingQueue_ErrorPaths_EmptyAndFullQueuesTimeOut()
        Dim q As New BlockingQueue(Of String)(2)
        Dim item As String = "x"
        ' An empty queue makes a timed Dequeue throw TimeoutException after 50 ms.
        Assert.Throws(Of TimeoutException)(Function() q.Dequeue(50))
        ' A failed TryDequeue sets the out value to the type's default, Nothing for String,
        ' replacing "x".
        Assert.False(q.TryDequeue(item, 50))
        Assert.Null(item)
        ' Without a timeout, TryDequeue fails at once.
        Assert.False(q.TryDequeue(item))
        ' Peek on an empty queue throws instead of waiting.
        Assert.Throws(Of InvalidOperationException)(Function() q.Peek())

        q.Enqueue("a")
        q.Enqueue("b")
        ' Full at capacity 2, so a timed Enqueue throws and both TryEnqueue forms return False.
        Assert.Throws(Of TimeoutException)(Sub() q.Enqueue("c", 50))
        Assert.False(q.TryEnqueue("c"))
        Assert.False(q.TryEnqueue("c", 50))
        ' Peek returns the oldest item without removing it.
        Assert.Equal("a", q.Peek())
        q.Clear()
        ' After Clear there is room, so even a zero timeout succeeds.
        Assert.True(q.TryEnqueue("c", 0))
        Assert.Equal("c", q.Dequeue(0))
    End Sub

    <Fact>
    Public Sub BlockingQueue_OfSizeOne_AsTagManagerUsesIt_TimesOutWhenEmptyAndWhenFull()
        Dim q As New BlockingQueue(Of Integer)(1)
        q.Enqueue(7)
        Assert.Equal(7, q.Dequeue(1000))
        ' CallWithin bounds each call to 1 s, so a queue that ignored its 100 ms timeout fails the
        ' test instead of hanging it.
        Assert.IsType(Of TimeoutException)(CallWithin(1000, Sub() q.Dequeue(100)))
        q.Enqueue(8)
        ' With capacity 1 and the 8 stored, a timed Enqueue times out.
        Assert.IsType(Of TimeoutException)(CallWithin(1000, Sub() q.Enqueue(9, 100)))
    End Sub

    ''' <summary>A queue whose put/get hook, while Hold is set, keeps the queue's lock until Release is set.</summary>
    Private Class HoldingQueue
        Inherits BlockingQueue(Of Integer)
        ''' <summary>
        ''' Set by the thread that enters the hook, telling Race that the queue's lock is now held.
        ''' </summary>
        Public ReadOnly Holding As New System.Threading.ManualResetEvent(False)
        ''' <summary>
        ''' Set by Race once all racing calls have started.
        ''' </summary>
        Public ReadOnly Release As New System.Threading.ManualResetEvent(False)
        ''' <summary>
        ''' One-shot: only the first put or get after Race arms it blocks.
        ''' </summary>
        Public Hold As Boolean

        Public Sub New()
            ' Capacity 2, so two Enqueue calls fill it.
            MyBase.New(2)
        End Sub

        Protected Overrides Sub OnPutObject(ByVal Item As Integer)
            ' Put and get share one hook body, so either kind of holder call can block.
            OnGetObject(Item)
        End Sub

        Protected Overrides Sub OnGetObject(ByVal Item As Integer)
            If Not Hold Then Return
            ' Cleared before blocking, so the racing calls pass through the hook without waiting.
            Hold = False
            Holding.Set()
            ' Blocking here keeps the queue's lock, so every racer waits behind it.
            Release.WaitOne()
        End Sub

        ''' <summary>Starts every call on its own thread while another thread holds the lock
        ''' right after freeing the last slot (or queueing the one item), then lets them race.</summary>
        Public Function Race(ByVal holder As Action, ByVal ParamArray calls() As Func(Of String)) As String()
            ' Arms the hook for the holder's call.
            Hold = True
            Dim h As New System.Threading.Thread(Sub() holder())
            h.Start()
            ' The racers start only after the holder is inside the hook.
            Assert.True(Holding.WaitOne(5000))
            Dim results(calls.Length - 1) As String
            Dim threads As New List(Of System.Threading.Thread)
            For i As Integer = 0 To calls.Length - 1
                ' A per-iteration copy: a VB lambda capturing the For variable would see its later
                ' values.
                Dim n As Integer = i
                threads.Add(New System.Threading.Thread(Sub()
                                                            Try
                                                                results(n) = calls(n)()
                                                            Catch ex As TimeoutException
                                                                results(n) = "timeout"
                                                            End Try
                                                        End Sub) With {.IsBackground = True})
                threads.Last().Start()
            Next
            System.Threading.Thread.Sleep(300)   ' each call is past its unlocked check by now
            Release.Set()
            ' The holder finishes its call after the release, which unlocks the queue for the
            ' racers.
            h.Join()
            For Each t As System.Threading.Thread In threads
                ' Each racer must finish within 5 s; a deadlocked queue fails here.
                Assert.True(t.Join(5000))
            Next
            ' Results come back in the order the calls were passed.
            Return results
        End Function
    End Class

    <Fact>
    Public Sub BlockingQueue_ThreadsRacingForTheOneFreeSlotOrTheOneItem_OnlyOneGetsIt()
        Dim q As New HoldingQueue()
        q.Enqueue(1)
        q.Enqueue(2)
        ' The holder's Dequeue removes the 1 and holds the lock with one slot free; four puts of
        ' 10 to 13 then race for it.
        Dim puts() As String = q.Race(Sub() q.Dequeue(),
                                      Function() q.TryEnqueue(10).ToString(),
                                      Function() q.TryEnqueue(11).ToString(),
                                      Function() q.TryEnqueue(12, 300).ToString(),
                                      Function()
                                          q.Enqueue(13, 300)
                                          Return "True"
                                      End Function)
        ' Exactly one put may succeed; the rest return False or time out.
        Assert.Equal(1, puts.Count(Function(r) r = "True"))
        Assert.Equal(2, q.Count)
        ' The winner's value is 10 plus its index: if the third call won, IndexOf gives 2 and the
        ' winner is 12.
        Dim winner As Integer = 10 + Array.IndexOf(puts, "True")
        ' The queue holds the 2, then the winning value.
        Assert.Equal(New Integer() {2, winner}, New Integer() {q.Dequeue(0), q.Dequeue(0)})

        Dim q2 As New HoldingQueue()
        ' The holder queues 7 and holds the lock with that one item stored; four gets then race
        ' for it.
        Dim gets() As String = q2.Race(Sub() q2.Enqueue(7),
                                       Function()
                                           Dim item As Integer
                                           Return If(q2.TryDequeue(item), item.ToString(), "False")
                                       End Function,
                                       Function()
                                           Dim item As Integer
                                           Return If(q2.TryDequeue(item), item.ToString(), "False")
                                       End Function,
                                       Function()
                                           Dim item As Integer
                                           Return If(q2.TryDequeue(item, 300), item.ToString(), "False")
                                       End Function,
                                       Function() q2.Dequeue(300).ToString())
        ' Only one get may return 7; the others must report False or a timeout.
        Assert.Equal(1, gets.Count(Function(r) r = "7"))
        Assert.True(gets.All(Function(r) r = "7" OrElse r = "False" OrElse r = "timeout"), String.Join(",", gets))
        ' No item stays behind.
        Assert.Equal(0, q2.Count)
    End Sub
#End Region

#Region "ByteWriter / ByteReader, ArrayEx, BitSet, XmlHelper"
    <Fact>
    Public Sub ByteWriter_AndByteReader_RoundTripInBothByteOrders()
        ' Both byte orders go through the same writes and reads.
        For Each little As Boolean In {False, True}
            Dim w As New ByteWriter(little)
            w.Write(&H102US)
            w.Write(&H1020304UI)
            w.Write(-2S)
            w.Write(-3)
            w.Write(&H1122334455667788L)
            w.Write(UInt64.MaxValue - 1UL)
            w.Write(New UShort() {7US, 8US})
            w.Write("Aé")   ' encoded bytes only, no length prefix
            w.Write(CByte(9))
            Dim data() As Byte = w.Data
            ' &H102 is written first: little-endian puts 02 before 01, big-endian 01 before 02.
            Assert.Equal(If(little, New Byte() {2, 1}, New Byte() {1, 2}), ArrayEx.GetSubset(data, 0, 2))
            ' Sizes: 2+4+2+4+8+8 for the scalars, 4 for the two UShorts, 3 for "Aé" (one byte for
            ' A, two for é as UTF-8 encodes it), 1 for the byte: 36 bytes.
            Assert.Equal(2 + 4 + 2 + 4 + 8 + 8 + 4 + 3 + 1, data.Length)

            Dim r As New ByteReader(data, little)
            ' Peek reads without moving the position, so ReadUInt16 returns the same value.
            Assert.Equal(&H102US, r.PeekUInt16())
            Assert.Equal(&H102US, r.ReadUInt16())
            Assert.Equal(&H1020304UI, r.ReadUInt32())
            Assert.Equal(-2S, r.ReadInt16())
            Assert.Equal(-3, r.ReadInt32())
            Assert.Equal(&H1122334455667788L, r.ReadInt64())
            Assert.Equal(UInt64.MaxValue - 1UL, r.ReadUInt64())
            Assert.Equal(New UShort() {7US, 8US}, r.ReadUInt16Array(2))
            ' The string is read by its byte count, 3, not by its 2 characters.
            Assert.Equal("Aé", r.ReadString(3))
            Assert.Equal(9, r.ReadByte())
            ' All 36 bytes have been consumed.
            Assert.True(r.EndOfData)
        Next
    End Sub

    <Fact>
    Public Sub ByteWriter_AndByteReader_ErrorPaths()
        Dim w As New ByteWriter()
        ' Floating-point writes are rejected at both widths.
        Assert.Throws(Of NotSupportedException)(Sub() w.Write(1.5))
        Assert.Throws(Of NotSupportedException)(Sub() w.Write(1.5F))
        ' This writer's 2-byte buffer holds fewer bytes than a 4-byte Integer needs.
        Dim fixedSize As New ByteWriter(New Byte(1) {})
        Assert.Throws(Of NotSupportedException)(Sub() fixedSize.Write(1))

        Dim r As New ByteReader(New Byte() {1, 2, 3})
        ' Doubles cannot be read either.
        Assert.Throws(Of NotImplementedException)(Function() r.ReadDouble())
        Assert.Equal(&H102US, r.ReadUInt16())
        Assert.ThrowsAny(Of ArgumentException)(Function() r.ReadUInt32())   ' only one byte was left
        ' After the failed read, even peeking one byte throws EndOfStreamException.
        Assert.Throws(Of System.IO.EndOfStreamException)(Function() r.PeekByte())
        ' A string read asking for more bytes than remain returns the bytes that exist.
        Assert.Equal("A", New ByteReader(New Byte() {&H41}).ReadString(5))
    End Sub

    <Fact>
    Public Sub ArrayEx_AsStringFormatsEachElement_AndGetSubsetCopiesARange()
        Dim words() As UShort = {&H3000US, &HABCUS, 1US}
        ' Each element is formatted with X4 and joined with no separator: 3000, 0ABC, 0001.
        Assert.Equal("30000ABC0001", ArrayEx.AsString(words, "X4", ""))
        ' Default form: decimal values joined by ", ".
        Assert.Equal("12288, 2748, 1", ArrayEx.AsString(words))
        Assert.Equal("", ArrayEx.AsString(New Byte() {}))
        Dim part() As UShort = ArrayEx.GetSubset(words, 1, 2)
        Assert.Equal(New UShort() {&HABCUS, 1US}, part)
        ' Changing the subset leaves the source alone, so GetSubset returned separate storage.
        part(0) = 0
        Assert.Equal(&HABCUS, words(1))
        ' Start equal to the length with count 0 is allowed and gives an empty array.
        Assert.Empty(ArrayEx.GetSubset(words, 3, 0))
    End Sub

    <Fact>
    Public Sub ArrayEx_AppendAndAppendAndReverse_OntoNothing_GiveJustTheSource()
        Dim dst() As Byte = Nothing
        ' A Nothing destination becomes an array holding the source's elements; the next call
        ' appends after them.
        ArrayEx.Append(New Byte() {1, 2}, dst)
        Assert.Equal(New Byte() {1, 2}, dst)
        ArrayEx.Append(New Byte() {3}, dst)
        Assert.Equal(New Byte() {1, 2, 3}, dst)
        Dim rev() As Byte = Nothing
        ' The source goes in reversed, 3, 2, 1.
        ArrayEx.AppendAndReverse(New Byte() {1, 2, 3}, rev)
        Assert.Equal(New Byte() {3, 2, 1}, rev)
    End Sub

    <Fact>
    Public Sub BitSet_SetsTestsShiftsAndFlipsBits()
        ' 12 bits, all clear.
        Dim b As New BitSet(12)
        ' Writes 5, binary 101, into bits 6 down to 4: bits 6 and 4 are set, giving hex 0050.
        b.SetBits(5, 6, 4)
        Assert.Equal("0050", b.GetHexString())
        Assert.Equal(5UL, b.GetBits(6, 4))
        Assert.Equal(1, b.Test(6))
        Assert.Equal(0, b.Test(5))
        ' Shifts move every set bit: 0x50 << 4 is 0x500, and 0x50 >> 2 is 0x14.
        Assert.Equal("0500", (b << 4).GetHexString())
        Assert.Equal("0014", (b >> 2).GetHexString())
        Assert.Equal("0000", (b << 9).GetHexString())   ' both set bits pass the 12 bits
        ' Flipping 12 bits turns 0x050 into 0xFAF, leaving 10 of the 12 bits set.
        b.Flip()
        Assert.Equal("0faf", b.GetHexString())
        Assert.Equal(10, b.Count)
        ' Set turns on all 12 bits and Reset clears bit 11, giving 0x7FF, equal to a set parsed
        ' from "7ff".
        b.Set()
        b.Reset(11)
        Assert.True(b.Equals(New BitSet("7ff")))
        ' GetBits(11, 0) returns the whole 12-bit value.
        Assert.Equal(&HABCUL, New BitSet("abc").GetBits(11, 0))
    End Sub

    <Fact>
    Public Sub BitSet_ShiftsPastTheStorageClearIt_BitsPastTheSizeAreDropped_AndANegativeIntegerSetsBits()
        ' Sixteen bits from four hex digits.
        Dim full As New BitSet("ffff")
        Assert.Equal("0000", (full << 24).GetHexString())
        Assert.Equal("0000", (full >> 24).GetHexString())
        Dim b As New BitSet("fff")   ' 12 bits
        ' Shifting 0xFFF left by 4 drops the top 4 bits past bit 11: 0xFF0, with 8 bits set.
        Assert.Equal("0ff0", (b << 4).GetHexString())
        Assert.Equal(8, (b << 4).Count)
        ' The dropped bits do not come back on the right shift, so 0xFF0 >> 4 is 0x0FF.
        Assert.Equal("00ff", (b << 4 >> 4).GetHexString())
        Dim m As New BitSet(12)
        ' -1 has every bit set, so writing it into bits 7 to 0 sets those 8 bits: 0x0FF.
        m.SetBits(-1, 7, 0)
        Assert.Equal("00ff", m.GetHexString())
    End Sub

    <Fact>
    Public Sub XmlHelper_SerializesToUtf8XmlAndBack()
        Dim xml As String = XmlHelper.XmlSerialize(New XmlSample With {.Name = "Dock 3", .Count = 7})
        ' The declaration names UTF-8, and the xsi namespace declaration is left out.
        Assert.Contains("encoding=""utf-8""", xml)
        Assert.DoesNotContain("xmlns:xsi", xml)
        Assert.Contains("<Name>Dock 3</Name>", xml)
        ' Reading the text back restores both fields.
        Dim back As XmlSample = XmlHelper.XmlDeserialize(Of XmlSample)(xml)
        Assert.Equal("Dock 3", back.Name)
        Assert.Equal(7, back.Count)
    End Sub

    <Fact>
    Public Sub Utilities_ErrorPaths_RejectBadInput()
        Dim words() As UShort = {1US, 2US, 3US}
        ' Start 2 plus count 2 runs past the end of the 3 elements.
        Assert.ThrowsAny(Of ArgumentException)(Function() ArrayEx.GetSubset(words, 2, 2))
        ' A Nothing source gives Nothing rather than an exception.
        Assert.Null(ArrayEx.GetSubset(CType(Nothing, UShort()), 0, 1))
        ' Valid bit indexes run from 0 to 11.
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() New BitSet(12).Test(12))
        ' "zz" is not hex.
        Assert.Throws(Of ArithmeticException)(Function() New BitSet("zz"))
        ' Truncated XML; XmlSerializer reports parse failures as InvalidOperationException.
        Assert.Throws(Of InvalidOperationException)(Function() XmlHelper.XmlDeserialize(Of XmlSample)("<XmlSample><Name>"))
    End Sub
#End Region

#Region "FormValidator"
    <Fact>
    Public Sub FormValidator_RulesMarkControls_RaiseControlValidated_AndAllControlsAreValid()
        Using form As New Form()
            Dim name As New TextBox With {.Name = "name"}, count As New TextBox With {.Name = "count"}
            Dim spare As New TextBox With {.Name = "spare"}, code As New TextBox With {.Name = "code"}
            Dim mac As New TextBox With {.Name = "mac"}
            form.Controls.AddRange(New Control() {name, count, spare, code, mac})
            Dim original As Color = name.BackColor
            Dim v As New FormValidator()
            Dim seen As New List(Of String)
            ' Records each validation in order as name=result.
            AddHandler v.ControlValidated, Sub(c, ok) seen.Add(c.Name & "=" & ok.ToString())

            ' Each Add call validates at once with its second argument as the value and raises
            ' ControlValidated: "   " is blank, 5 lies in 1..10, the blank spare is allowed, AB12
            ' fits the pattern, and "00:1" is not 17 characters long.
            v.AddNotBlank(name, "   ")
            v.AddInteger(count, 5, 1, 10)
            v.AddInteger(spare, "", 5, 10, AlwaysAllowZero:=True, AllowBlank:=True)
            v.AddCustomRegEx(code, "AB12", "^[A-Z]{2}\d{2}$")
            v.AddCustom(mac, "00:1", Function(c As Control) c.Text.Length = 17)
            Assert.Equal(New String() {"name=False", "count=True", "spare=True", "code=True", "mac=False"}, seen)
            ' A failing control gets InvalidBackColor.
            Assert.Equal(FormValidator.InvalidBackColor, name.BackColor)
            Assert.False(v.AllControlsAreValid())
            ' The first invalid control in the order the rules were added.
            Assert.Same(name, v.GetFirstInvalidControl())

            ' Changing the text re-validates the control with no explicit call and raises the
            ' event again.
            name.Text = "Dock 3"
            Assert.Equal("name=True", seen.Last())
            ' A valid control gets its original colour back.
            Assert.Equal(original, name.BackColor)
            mac.Text = "00:16:25:10:2A:3B"
            Assert.True(v.AllControlsAreValid())

            ' "11" is above the maximum of 10, "x" is not a number, and "" is blank with
            ' AllowBlank unset.
            For Each t As String In {"11", "x", ""}
                count.Text = t
                Assert.False(v.IsControlValid(count), t)
            Next
            count.Text = "10"
            ' AlwaysAllowZero accepts 0 below the minimum of 5, but 4 still fails.
            spare.Text = "0"
            Assert.True(v.IsControlValid(spare))
            spare.Text = "4"
            Assert.False(v.IsControlValid(spare))
            code.Text = "A1"
            Assert.False(v.IsControlValid(code))
            ' count is valid again at 10, so spare is now the first invalid control, ahead of
            ' code.
            Assert.Same(spare, v.GetFirstInvalidControl())
        End Using
    End Sub

    <Fact>
    Public Sub FormValidator_NumberRules_MarkDigitsPastTheTypesRangeInvalid()
        Using form As New Form()
            Dim ui As New TextBox, ul As New TextBox, lg As New TextBox
            form.Controls.AddRange(New Control() {ui, ul, lg})
            Dim v As New FormValidator()
            v.AddUInteger(ui, "", 0UI, UInteger.MaxValue)
            v.AddULong(ul, "", 0UL, ULong.MaxValue)
            v.AddLong(lg, "", 0L, Long.MaxValue)
            ui.Text = "4294967295"
            Assert.True(v.IsControlValid(ui))
            ' Digits past UInteger.MaxValue make the text invalid instead of throwing.
            ui.Text = "9999999999"
            Assert.False(v.IsControlValid(ui))
            ul.Text = "18446744073709551615"
            Assert.True(v.IsControlValid(ul))
            ul.Text = "99999999999999999999"
            Assert.False(v.IsControlValid(ul))
            ' 9999999999999999999 exceeds Long.MaxValue, 9223372036854775807, though it would fit
            ' a ULong.
            lg.Text = "9999999999999999999"
            Assert.False(v.IsControlValid(lg))
        End Using
    End Sub

    <Fact>
    Public Sub ControlUtils_CloneControl_CopiesAGridWithItsColumnsButNotItsRowsOrCurrentCell()
        Using form As New Form()
            Dim grid As New DataGridView With {.Name = "grid", .AllowUserToAddRows = False}
            grid.Columns.Add("Reader", "Reader")
            grid.Rows.Add("Dock door 1")
            form.Controls.Add(grid)
            ' Shown so the grid has a handle and accepts a current cell.
            form.Show()
            grid.CurrentCell = grid(0, 0)
            ' The "2" is appended to the clone's name; the columns come across, but the rows and
            ' the current cell do not.
            Dim copy As DataGridView = DirectCast(ControlUtils.CloneControl(grid, "2", False), DataGridView)
            Assert.Equal("grid2", copy.Name)
            Assert.Equal("Reader", copy.Columns(0).Name)
            ' Any rows left in the copy are the new-row placeholder.
            Assert.True(copy.Rows.Cast(Of DataGridViewRow)().All(Function(r) r.IsNewRow))
            Assert.Null(copy.CurrentCell)
            ' Cloning leaves the original's current cell where it was.
            Assert.Same(grid(0, 0), grid.CurrentCell)
        End Using
    End Sub
#End Region

#Region "SqlConnectionManager, Data.Misc"
    <Fact>
    Public Sub SqlConnectionManager_AsValueString_QuotesTruncatesAndMarksNulls()
        ' Cut to 5 characters first, "O'Bri", then the quote is doubled and the result quoted.
        Assert.Equal("'O''Bri'", SqlConnectionManager.AsValueString("O'Brien", 5, False))
        Assert.Equal("NULL", SqlConnectionManager.AsValueString(CStr(Nothing), 5, True))
        ' With AllowNull False, a Nothing string becomes an empty string, not a quoted literal.
        Assert.Equal("", SqlConnectionManager.AsValueString(CStr(Nothing), 5, False))
        Assert.Equal("''''", SqlConnectionManager.AsValueString("'"c, False))
        ' ChrW(0) is the null marker for a Char.
        Assert.Equal("NULL", SqlConnectionManager.AsValueString(ChrW(0), True))
        Assert.Equal("1", SqlConnectionManager.AsValueString(True))
        Assert.Equal("'2024-05-06T07:08:09.010'", SqlConnectionManager.AsValueString(New Date(2024, 5, 6, 7, 8, 9, 10)))
        ' Date.MinValue, like TimeSpan.Zero below, serves as a null marker when AllowNull is set.
        Assert.Equal("NULL", SqlConnectionManager.AsValueString(Date.MinValue, AllowNull:=True))
        Assert.Equal("NULL", SqlConnectionManager.AsValueString(TimeSpan.Zero, AllowNull:=True))
        ' A TimeSpan is quoted in its hh:mm:ss.fffffff form.
        Assert.Equal("'01:02:03.0000000'", SqlConnectionManager.AsValueString(New TimeSpan(1, 2, 3)))
    End Sub

    <Fact>
    Public Sub SqlAndOleConnectionManagers_AsValueString_WriteADoubleWithAPointUnderACommaCulture()
        Dim saved As System.Globalization.CultureInfo = System.Threading.Thread.CurrentThread.CurrentCulture
        ' de-DE writes 25.5 as 25,5, which would break the SQL text.
        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("de-DE")
        Try
            Assert.Equal("25.5", SqlConnectionManager.AsValueString(25.5))
            Assert.Equal("25.5", OleConnectionManager.AsValueString(25.5))
        Finally
            ' Restores the thread's culture so later tests on this thread see the original.
            System.Threading.Thread.CurrentThread.CurrentCulture = saved
        End Try
    End Sub

    <Fact>
    Public Sub SqlConnectionManager_AsSqlParameter_TruncatesAndMapsNullMarkersToDBNull()
        Dim p As System.Data.SqlClient.SqlParameter = SqlConnectionManager.AsSqlParameter("@Name", "abcdef", 4, False)
        Assert.Equal("@Name", p.ParameterName)
        ' The value is cut to 4 characters.
        Assert.Equal("abcd", p.Value)
        ' With AllowNull a Nothing string becomes DBNull; without it, an empty string.
        Assert.Equal(DBNull.Value, SqlConnectionManager.AsSqlParameter("@N", CStr(Nothing), 4, True).Value)
        Assert.Equal("", SqlConnectionManager.AsSqlParameter("@N", CStr(Nothing), 4, False).Value)
        Assert.Equal(DBNull.Value, SqlConnectionManager.AsSqlParameter("@C", ChrW(0), True).Value)
        Assert.Equal(42, SqlConnectionManager.AsSqlParameter("@I", 42).Value)
        ' A UInteger is passed as its decimal text.
        Assert.Equal("4294967295", SqlConnectionManager.AsSqlParameter("@U", UInteger.MaxValue).Value)
        Assert.Equal(DBNull.Value, SqlConnectionManager.AsSqlParameter("@D", Date.MinValue, True).Value)
        ' For parameters TimeSpan.MinValue is the null marker and TimeSpan.Zero stays a value,
        ' unlike AsValueString, which treats Zero as null.
        Assert.Equal(DBNull.Value, SqlConnectionManager.AsSqlParameter("@T", TimeSpan.MinValue, True).Value)
        Assert.Equal(TimeSpan.Zero, SqlConnectionManager.AsSqlParameter("@T", TimeSpan.Zero, True).Value)
    End Sub

    <Fact>
    Public Sub DataMisc_SetSqlConnectTimeout_AppendsOrReplacesTheTimeout()
        ' The trailing "; " is trimmed before the timeout is appended.
        Assert.Equal("Data Source=db;Connection Timeout=30", RenleTro.Data.Misc.SetSqlConnectTimeout("Data Source=db; ", 30))
        ' An existing key, in any case and with spaces around "=", is replaced in place, and the
        ' rest of the string is kept.
        Assert.Equal("Server=x;Connection Timeout=5;User=u", RenleTro.Data.Misc.SetSqlConnectTimeout("Server=x;connection timeout = 15;User=u", 5))
        Assert.Null(RenleTro.Data.Misc.SetSqlConnectTimeout(Nothing, 5))   ' on error the input comes back unchanged
    End Sub
#End Region

#Region "FileLogger, AppLogger"
    <Fact>
    Public Sub FileLogger_WritesMessagesAtOrBelowItsLevelToTheDaysFile()
        Dim dir As String = NewTempDir()
        Try
            ' Information level: the Warning below is written, the Debug message is not.
            Dim log As New FileLogger(LogLevel.Information, dir, "LibTest")
            log.LogMsg(LogLevel.Warning, "Reader {0} lost", "R1")
            log.LogMsg(LogLevel.Debug, "not written")
            ' The file name is the prefix, an underscore and the current date as yyyyMMdd, in the
            ' given folder.
            Assert.Equal(System.IO.Path.Combine(dir, "LibTest_" & Date.Now.ToString("yyyyMMdd") & ".txt"), log.CurrentLogFileName)
            ' One line: a timestamp with seven fractional digits, the level between tildes, then
            ' the formatted message.
            Assert.Matches("^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d\.\d{7}~Warning~Reader R1 lost\r?\n$", System.IO.File.ReadAllText(log.CurrentLogFileName))
        Finally
            System.IO.Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub AppLogger_PassesMessagesToEachAddedLoggerUntilRemoved()
        Dim dir As String = NewTempDir()
        ' Warning level, so the Information message below is filtered out.
        Dim fileLog As New FileLogger(LogLevel.Warning, dir, "App")
        Try
            AppLogger.Add(fileLog)
            AppLogger.Add(fileLog)   ' kept once
            Try
                ' LogFunctions.Log reaches the loggers added to AppLogger.
                LogFunctions.Log(LogLevel.Error, "Reader {0} down", "R2")
                AppLogger.LogMsg(LogLevel.Information, "filtered")
                ' LogMsgUncond writes regardless of the level.
                AppLogger.LogMsgUncond(LogLevel.Debug, "forced")
            Finally
                AppLogger.Remove(fileLog)
            End Try
            ' Removed loggers get nothing.
            AppLogger.LogMsg(LogLevel.Error, "after remove")
            Dim lines() As String = System.IO.File.ReadAllLines(fileLog.CurrentLogFileName)
            ' Two lines: the Error and the forced Debug entry, each written once despite the
            ' double Add.
            Assert.Equal(2, lines.Length)
            Assert.EndsWith("~Error~Reader R2 down", lines(0))
            Assert.EndsWith("~Debug~forced", lines(1))
        Finally
            System.IO.Directory.Delete(dir, True)
        End Try
    End Sub

    ''' <summary>A GUILogger with an alternate logger, which the library's GUILogger offers to subclasses.</summary>
    Private Class GUILoggerWithBackup
        Inherits GUILogger
        Public Sub New(ByVal list As ListView, ByVal backup As RenleTro.Logger.Logger)
            MyBase.New(LogLevel.Information, list)
            ' mAltLogger receives the messages the GUI logger cannot handle itself.
            mAltLogger = backup
        End Sub
    End Class

    <Fact>
    Public Sub GUILogger_ListsMessages_AndPassesOneItCannotFormatToItsAlternateLogger()
        Dim dir As String = NewTempDir()
        Try
            Dim backup As New FileLogger(LogLevel.Information, dir, "Gui")
            Using list As New ListView
                Dim log As New GUILoggerWithBackup(list, backup)
                log.LogMsg(LogLevel.Warning, "Reader {0} lost", "R1")
                ' Two placeholders but only one argument, so formatting fails.
                log.LogMsg(LogLevel.Error, "Reader {0} on {1}", "R1")
                ' Only the well-formed message reaches the list.
                Assert.Equal(1, list.Items.Count)
                ' The third column holds the message text.
                Assert.Equal("Reader R1 lost", list.Items(0).SubItems(2).Text)
                ' The alternate logger records the format failure together with the raw format
                ' string.
                Assert.EndsWith("~Error~(Logger::FormatMessage) Unable to format message Level:Error [Reader {0} on {1}]", System.IO.File.ReadAllLines(backup.CurrentLogFileName).Single())
            End Using
        Finally
            ' The Exists check keeps a failure before the folder was made from raising a second
            ' error.
            If System.IO.Directory.Exists(dir) Then System.IO.Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub FileLogger_ErrorPaths_RecreatesARemovedFolder_AndKeepsABadlyFormattedMessage()
        Dim dir As String = NewTempDir()
        Try
            Dim log As New FileLogger(LogLevel.Information, dir, "LibTest")
            ' The folder is removed after the logger is built.
            System.IO.Directory.Delete(dir, True)
            log.LogMsg(LogLevel.Error, "after the folder went")
            ' The next write recreates the folder and the file.
            Assert.EndsWith("~Error~after the folder went", System.IO.File.ReadAllLines(log.CurrentLogFileName)(0))
            log.LogMsg(LogLevel.Error, "Reader {0} on {1}", "R1")
            Dim lines() As String = System.IO.File.ReadAllLines(log.CurrentLogFileName)
            Assert.Equal(2, lines.Length)
            ' The badly formatted message is not dropped: a line reporting the failure, with the
            ' raw format string, takes its place.
            Assert.EndsWith("~Error~(Logger::FormatMessage) Unable to format message Level:Error [Reader {0} on {1}]", lines(1))
        Finally
            If System.IO.Directory.Exists(dir) Then System.IO.Directory.Delete(dir, True)
        End Try
    End Sub
#End Region

#Region "EthernetConnection"
    <Fact>
    Public Sub EthernetConnection_ConnectsSendsReceivesThroughItsEventsAndDisconnects()
        ' Port 0 lets the OS pick a free port, which is read back below.
        Dim listener As New System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, 0)
        listener.Start()
        Try
            Dim port As Integer = CType(listener.LocalEndpoint, System.Net.IPEndPoint).Port
            Using conn As New EthernetConnection("127.0.0.1", port)
                Dim received As New List(Of Byte), lines As New List(Of String)
                Dim twoLines As New System.Threading.ManualResetEvent(False)
                ' Lines are split on CRLF.
                conn.LineDelimiter = vbCrLf
                ' DataRx hands over raw chunks, d holding n valid bytes; the lock guards the list
                ' against the test thread reading it.
                AddHandler conn.DataRx, Sub(s, d, n)
                                            SyncLock received
                                                received.AddRange(d.Take(n))
                                            End SyncLock
                                        End Sub
                AddHandler conn.LineRx, Sub(s, l)
                                            lines.Add(l)
                                            If lines.Count = 2 Then twoLines.Set()
                                        End Sub
                ' Connect succeeds before AcceptTcpClient because the listener's backlog completes
                ' the TCP connection.
                Assert.True(conn.Connect())
                Using peer As System.Net.Sockets.TcpClient = listener.AcceptTcpClient()
                    Dim stream As System.Net.Sockets.NetworkStream = peer.GetStream()
                    stream.ReadTimeout = 5000
                    Assert.True(conn.IsConnected)

                    Assert.True(conn.Send("PING" & vbCrLf))
                    ' buf holds 6 bytes, the length of "PING" plus CRLF; the loop keeps reading
                    ' because a TCP read may return fewer bytes.
                    Dim buf(5) As Byte, got As Integer = 0
                    While got < buf.Length
                        Dim n As Integer = stream.Read(buf, got, buf.Length - got)
                        If n = 0 Then Exit While
                        got += n
                    End While
                    Assert.Equal("PING" & vbCrLf, System.Text.Encoding.ASCII.GetString(buf, 0, got))

                    ' Two complete lines and a trailing "PART" with no delimiter.
                    Dim reply() As Byte = System.Text.Encoding.ASCII.GetBytes("READY" & vbCrLf & "TAG 1" & vbCrLf & "PART")
                    stream.Write(reply, 0, reply.Length)
                    Assert.True(twoLines.WaitOne(5000))
                    ' Only the two delimited lines are raised, without their CRLF; "PART" is still
                    ' waiting for its delimiter.
                    Assert.Equal(New String() {"READY", "TAG 1"}, lines)
                    ' DataRx still delivers every byte, including "PART".
                    Assert.True(System.Threading.SpinWait.SpinUntil(Function() received.Count = reply.Length, 5000))
                    SyncLock received
                        Assert.Equal(reply, received.ToArray())
                    End SyncLock

                    conn.Disconnect()
                    Assert.False(conn.IsConnected)
                    Assert.Equal(0, stream.Read(buf, 0, buf.Length))   ' the peer sees the close
                End Using
            End Using
        Finally
            listener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub EthernetConnection_RaisesAShortLineThatArrivesAlone()
        Dim listener As New System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, 0)
        listener.Start()
        Try
            Using conn As New EthernetConnection("127.0.0.1", CType(listener.LocalEndpoint, System.Net.IPEndPoint).Port)
                Dim lines As New List(Of String), gotLine As New System.Threading.ManualResetEvent(False)
                conn.LineDelimiter = vbCrLf
                AddHandler conn.LineRx, Sub(s, l)
                                            lines.Add(l)
                                            gotLine.Set()
                                        End Sub
                Assert.True(conn.Connect())
                Using peer As System.Net.Sockets.TcpClient = listener.AcceptTcpClient()
                    Dim ok() As Byte = System.Text.Encoding.ASCII.GetBytes("OK" & vbCrLf)
                    ' The whole line arrives as one 4-byte chunk.
                    peer.GetStream().Write(ok, 0, ok.Length)
                    Assert.True(gotLine.WaitOne(5000))
                    ' A chunk holding just one short line still raises it.
                    Assert.Equal(New String() {"OK"}, lines)
                End Using
            End Using
        Finally
            listener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub EthernetConnection_ErrorPaths_RefusedConnectionReturnsFalse_MissingSettingsThrow()
        ' Binding and then stopping a listener leaves a port with nothing listening on it.
        Dim closed As New System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, 0)
        closed.Start()
        Dim port As Integer = CType(closed.LocalEndpoint, System.Net.IPEndPoint).Port
        closed.Stop()
        Using conn As New EthernetConnection("127.0.0.1", port)
            ' A refused connection returns False instead of throwing.
            Assert.False(conn.Connect())
            Assert.False(conn.IsConnected)
        End Using
        ' Sending on a connection that was never set up returns False.
        Assert.False(New EthernetConnection().Send(New Byte() {1}, 1))
        ' Connect throws when neither host nor port is set, and also when the port is 0.
        Assert.Throws(Of Exceptions.InvalidConnectionProperty)(Function() New EthernetConnection().Connect())
        Assert.Throws(Of Exceptions.InvalidConnectionProperty)(Function() New EthernetConnection("127.0.0.1", 0).Connect())
    End Sub
#End Region

End Class
