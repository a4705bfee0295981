Imports System.Threading

Namespace Utility
Public Class BlockingQueue(Of T)

#Region " Variables "

    ' Our buffer
    Protected mBuffer() As T

    ' Number of items currently in Q
    Protected mCount As Integer

    ' Size of Q
    Protected mSize As Integer

    ' Front of Q
    Protected mHead As Integer

    ' End of Q
    Protected mTail As Integer

    ' Syncronization object to allow gating of multiple threads
    Protected ReadOnly mSyncRoot As Object

    ' Wait if Q is full
    Protected mWaitEnqueue As ManualResetEvent

    ' Wait if Q is empty
    Protected mWaitDequeue As ManualResetEvent

#End Region

#Region " Properties "

    ''' <summary>
    ''' Read without the lock, so the value can change as soon as it is read.
    ''' </summary>
    Public ReadOnly Property Count() As Integer
        Get
            Return mCount
        End Get
    End Property

    Public ReadOnly Property Size() As Integer
        Get
            Return mSize
        End Get
    End Property

    Public ReadOnly Property IsEmpty() As Boolean
        Get
            Return (mCount = 0)
        End Get
    End Property

    Public ReadOnly Property IsFull() As Boolean
        Get
            Return (mCount = mSize)
        End Get
    End Property

    ''' <summary>
    ''' Signalled while at least one item is queued.
    ''' </summary>
    Public ReadOnly Property WaitDequeue() As WaitHandle
        Get
            Return mWaitDequeue
        End Get
    End Property

    ''' <summary>
    ''' Signalled while there is free space.
    ''' </summary>
    Public ReadOnly Property WaitEnqueue() As WaitHandle
        Get
            Return mWaitEnqueue
        End Get
    End Property

#End Region

    ' Constructor
    Public Sub New(ByVal Size As Integer)

        ' Make sure size is > 0
        If (Size < 1) Then
            Throw New ArgumentOutOfRangeException("size", "Must be >= 1.")
        End If

        ' Syncronization objects
        mSyncRoot = New Object

        ' Allocate memory for Q
        mSize = Size
        ' ReDim gives mSize + 1 elements. Only indices 0 to mSize - 1 are reached through Mod
        ' mSize.
        ReDim mBuffer(mSize)

        mCount = 0
        mHead = 0
        mTail = 0

        ' Events
        mWaitEnqueue = New ManualResetEvent(True)   ' Space Available
        ' Enqueue starts open because the queue is empty. Dequeue starts closed until the first
        ' item arrives.
        mWaitDequeue = New ManualResetEvent(False)  ' Nothing on the array

    End Sub

    ' Blocking Enqueue
    Public Sub Enqueue(ByVal Item As T)
        Enqueue(Item, Timeout.Infinite)
    End Sub

    Public Sub Enqueue(ByVal Item As T, ByVal millisecondsTimeout As Integer)

        Do
            ' Wait for event
            While (mCount = mSize)

                ' Wait until we can put something in the queue
                If (Not WaitOnManualResetEvent(mWaitEnqueue, millisecondsTimeout)) Then
                    Throw New TimeoutException
                End If

            End While

            ' Place the item on the Q, checking again under the lock, as another producer may
            ' have taken the free slot since the check above (then wait again).
            SyncLock (mSyncRoot)
                If (mCount < mSize) Then
                    PutObject(Item)
                    Return
                End If
            End SyncLock
        Loop

    End Sub

    ' Non-Blocking Enqueue
    Public Overridable Function TryEnqueue(ByVal Item As T) As Boolean

        SyncLock (mSyncRoot)
            If (mCount < mSize) Then
                PutObject(Item)
                Return True
            End If
        End SyncLock

        Return False

    End Function

    Public Overridable Function TryEnqueue(ByVal item As T, ByVal millisecondsTimeout As Integer) As Boolean

        Do
            ' Wait for event
            While (mCount >= mSize)

                ' Wait until we can put something in the queue
                If (Not WaitOnManualResetEvent(mWaitEnqueue, millisecondsTimeout)) Then
                    Return False
                End If

            End While

            ' Place the item on the Q, checking again under the lock (see Enqueue)
            SyncLock (mSyncRoot)
                If (mCount < mSize) Then
                    PutObject(item)
                    Return True
                End If
            End SyncLock
        Loop

    End Function

    ' Blocking Dequeue
    Public Function Dequeue() As T
        Return Dequeue(Timeout.Infinite)
    End Function

    Public Function Dequeue(ByVal millisecondsTimeout As Integer) As T

        Do
            ' Wait for event
            While (mCount = 0)

                ' Wait until something enters the array
                If (Not WaitOnManualResetEvent(mWaitDequeue, millisecondsTimeout)) Then
                    Throw New TimeoutException
                End If

            End While

            ' Return the item from the queue, checking again under the lock, as another consumer
            ' may have taken the item since the check above (then wait again).
            SyncLock (mSyncRoot)
                If (mCount > 0) Then Return GetObject()
            End SyncLock
        Loop

    End Function

    ' Non-Blocking Dequeue
    Public Function TryDequeue(ByRef Item As T) As Boolean
        SyncLock (mSyncRoot)
            If (mCount > 0) Then
                Item = GetObject()
                Return True
            Else
                ' On failure the item is set to the default value of T.
                Item = Nothing
                Return False
            End If
        End SyncLock
    End Function

    Public Function TryDequeue(ByRef item As T, ByVal millisecondsTimeout As Integer) As Boolean

        Do
            ' Wait for event
            While (mCount = 0)

                ' Wait until something enters the array
                If (Not WaitOnManualResetEvent(mWaitDequeue, millisecondsTimeout)) Then
                    item = Nothing
                    Return False
                End If

            End While

            ' Return the item from the queue, checking again under the lock (see Dequeue)
            SyncLock (mSyncRoot)
                If (mCount > 0) Then
                    Item = GetObject()
                    Return True
                End If
            End SyncLock
        Loop

    End Function

    ' Peek at the next item
    Public Function Peek() As T
        Dim item As T

        SyncLock (mSyncRoot)

            ' Return the next object in the Q
            If (mCount = 0) Then
                Throw New InvalidOperationException("Queue Empty.")
            Else
                ' Reads the head slot under the lock, so a concurrent dequeue cannot move mHead
                ' during the read.
                Item = mBuffer(mHead)
            End If

        End SyncLock

        Return item

    End Function

    Public Function TryPeek(ByRef item As T) As Boolean

        SyncLock (mSyncRoot)

            If (mCount > 0) Then
                Item = mBuffer(mHead)
                Return True
            Else
                Item = Nothing
                Return False
            End If

        End SyncLock

    End Function

    ' Clear the Queue
    Public Sub Clear()

        SyncLock (mSyncRoot)

            ' Reset the queue
            mCount = 0
            mHead = 0
            mTail = 0

            ' Clear references
            For i As Integer = 0 To mBuffer.Length - 1
                mBuffer(i) = Nothing
            Next

            ' Nothing can be dequeued, space is available
            mWaitDequeue.Reset()
            ' Waiting producers are released, because the queue is empty after a clear.
            mWaitEnqueue.Set()

        End SyncLock

    End Sub

#Region " Helper Functions "

    ' What to do when we enqueue
    Protected Sub PutObject(ByVal Item As T)

        ' Make sure we are the only ones doing something to the Q
        SyncLock (mSyncRoot)

            ' Put the item on the Q
            mBuffer(mTail) = Item
            ' Wraps to the start of the buffer. With size 4, a tail of 3 becomes 0.
            mTail = (mTail + 1) Mod mSize
            ' Callers wait on these events, so each change to mCount must update them under the
            ' same lock.
            mCount += 1

            ' Determine if we should signal

            If (mCount = 1) Then

                ' Something can be dequeued
                mWaitDequeue.Set()

            End If
            If (mCount = mSize) Then

                ' Q is full - don't let anyone put anything in
                mWaitEnqueue.Reset()

            End If

            ' Notify inheritor that we have put something on the Q
            OnPutObject(Item)

        End SyncLock

    End Sub

    ' Get what is next in the Q
    Protected Function GetObject() As T
        Dim item As T

        ' Make sure we are the only one doing something to the Q
        SyncLock (mSyncRoot)

            ' Get the next item from the queue
            Item = mBuffer(mHead)

            ' Clean up
            mBuffer(mHead) = Nothing
            ' The slot is set to Nothing first, so the buffer drops its reference to the item.
            mHead = (mHead + 1) Mod mSize
            mCount -= 1

            ' Determine if we should signal
            If (mCount = (mSize - 1)) Then

                ' Someone can put something in
                mWaitEnqueue.Set()

            End If
            If (mCount = 0) Then

                ' Don't let anyone get anything out - nothing is in
                mWaitDequeue.Reset()

            End If

            ' Notify inheritors that we pulled an object
            OnGetObject(item)

        End SyncLock

        Return Item

    End Function

    ' What to do when an item is put on the Q
    Protected Overridable Sub OnPutObject(ByVal Item As T)
    End Sub

    ' What to do when an item is pulled off the Q
    Protected Overridable Sub OnGetObject(ByVal Item As T)
    End Sub

    ''' <summary>
    ''' Waits on the event and charges the elapsed time against the caller's timeout, which is
    ''' passed ByRef so the retry loops share one budget. For example, 500 ms with a wait that
    ''' returns after 120 ms leaves 380 ms. Timeout.Infinite is never reduced.
    ''' </summary>
    Protected Function WaitOnManualResetEvent(ByVal mre As System.Threading.ManualResetEvent, ByRef millisecondsTimeout As Integer) As Boolean
        Dim StartTime As DateTime

        ' Check for special value (and don't wait, inf wait)
        If ((millisecondsTimeout <> System.Threading.Timeout.Infinite) AndAlso _
            (millisecondsTimeout <= 0)) Then
            ' A zero or negative timeout other than Timeout.Infinite fails at once without
            ' waiting, so a zero-timeout call on a full or empty queue returns at once.
            Return False
        End If

        ' Track our start time
        StartTime = DateTime.Now

        ' Wait
        If (Not mre.WaitOne(millisecondsTimeout, False)) Then
            ' A timed-out wait leaves the timeout unchanged.
            Return False
        End If

        ' Adjust timeout
        If (millisecondsTimeout <> System.Threading.Timeout.Infinite) Then

            ' Reduce the number of ms left on our timer
            millisecondsTimeout -= CInt(CLng((DateTime.Now - StartTime).TotalMilliseconds))

        End If

        Return True

    End Function

#End Region

End Class
End Namespace
