#Region "Imports"

Imports RenleTro.Logger

#End Region

Namespace Threading
''' <summary>
''' A utility class that provides user threads with a standard interface.
''' </summary>
''' <remarks>
''' This abstract class is used as the base-class for user-spawned threads.  Once instantiated, the Start() method
''' MUST be called to actually start up the thread.  The primary difference between this and the standard .NET
''' implementation of threading is that this one allows the launched thread access to non-static member variables.
''' 
''' SHUTDOWN EVENT: Each call to Start() while no shutdown event exists creates a new ManualResetEvent and a new
'''                 primary thread that runs the derived class's ThreadMain().  Shutdown() sets that event and calls
'''                 OnShutdownEventSet(); the derived ThreadMain() is expected to watch ShutdownEvent and return.
'''                 When ThreadMain() ends, the shutdown event is released so that the thread may be started again.
''' </remarks>

Public MustInherit Class ThreadManager
    ''' <summary>
    ''' Kept after the thread ends so that IsRunning and the wait methods still refer to the last
    ''' thread started; Start() replaces it.
    ''' </summary>
    Protected mThread As System.Threading.Thread
    ''' <summary>
    ''' Non-Nothing from Start() until ThreadMain() returns; StartThread uses this, not IsRunning,
    ''' to decide whether a new thread may be started.
    ''' </summary>
    Private mShutdownEvent As System.Threading.ManualResetEvent

    ''' <summary>Index of ShutdownEvent in a derived thread's wait-handle array, which it heads.</summary>
    Protected Const WHI_BaseThreadEvent As Integer = 0
    Protected Const NO_TIMEOUT As Integer = System.Threading.Timeout.Infinite
    ''' <summary>How long, in ms, a thread waits for a queued item before it checks for shutdown again.</summary>
    Protected Const ITEM_POP_TIMEOUT As Integer = 100

#Region " Abstract Methods Implemented by Derived Threadmanager Classes "

#Region " Public MustOverride MyDerivedThreadmanager.Name() As String "

    ''' <summary>
    ''' Provides a short, unique string to identify the thread that is being managed by this manager
    ''' </summary>
    ''' <value>The name of the thread employed internally to run this threadmanager's ThreadMain.</value>
    ''' <remarks>
    ''' This value is used as the name of the managed thread and in log messages.
    ''' </remarks>

    Public MustOverride ReadOnly Property Name() As String

#End Region

#Region " Protected MustOverride MyDerivedThreadmanager.ThreadMain() "

    ''' <summary>
    ''' Executable loop that does asynchronous user processing as part of this manager's thread
    ''' </summary>
    ''' <remarks>
    ''' The ThreadMain() method, as its name implies, is the main executable logic loop for the thread that is being
    ''' managed by this threadmanager class.  The substance of this method body will differ widely based on the specific
    ''' type of threadmanager being used, as well as the job that the thread is intended to perform.
    ''' </remarks>

    Protected MustOverride Sub ThreadMain()

#End Region

#End Region

#Region " Protected Constructor MyDerivedThreadmanager.New() "

    ''' <summary>
    ''' Protected constructor for ThreadManager-derived classes
    ''' </summary>
    ''' <remarks>
    ''' The thread is not started by the constructor; Start() must be called afterwards.
    ''' </remarks>

    Protected Sub New()
    End Sub

#End Region

#Region " Primary Read-Only Properties Of A ThreadManager-Derived Object "

#Region " Public ReadOnly Property MyThreadmanager.IsRunning() As [Boolean] "

    '''<summary>
    ''' Returns a Boolean value indicating if the primary thread associated with this manager is running
    ''' </summary>
    ''' <value>TRUE if the primary thread IsAlive, FALSE otherwise</value>

    Public ReadOnly Property IsRunning() As [Boolean]
        'Thread must be A) not in NULL state, and then IsAlive == True
        Get
            ' A thread object that has finished or has not been started reports IsAlive as False.
            If mThread Is Nothing OrElse Not mThread.IsAlive Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

#End Region

#End Region

#Region " Primary Public Methods Of ThreadManager-derived Objects "

#Region "Group: Start/Shutdown/Wait Methods "

#Region " Public Method MyDerivedThreadmanager.Start() "

    ''' <summary>
    ''' Starts or restarts the thread under control of this threadmanager
    ''' </summary>
    ''' <remarks>
    ''' Does nothing while a shutdown event from an earlier start still exists.
    ''' </remarks>

    Public Sub Start()
        ' A second call while ThreadMain() is still running does nothing; a restart only takes
        ' effect once ThreadProc has cleared the shutdown event.
        StartThread()
    End Sub

#End Region

#Region " Public Method MyDerivedThreadmanager.Shutdown() "

    ''' <summary>
    ''' Sets the ShutdownEvent and calls the OnShutdownEventSet() method of the derived class.
    ''' </summary>
    ''' <remarks>
    ''' Does not terminate the thread itself; the derived ThreadMain() must watch the ShutdownEvent.
    ''' </remarks>

    Public Sub Shutdown()
        ' Does nothing if the thread was never started or ThreadMain() has already returned,
        ' because the event is Nothing then.
        SignalShutdown()
    End Sub

#End Region

#Region " Public Method MyThreadmanager.Interrupt() "

    ''' <summary>
    ''' Interrupts the thread encapsulated by this threadmanager.
    ''' </summary>
    ''' <remarks>
    ''' The derived ThreadMain() can catch a ThreadInterruptedException and exit gracefully.
    ''' </remarks>

    Public Sub Interrupt()
        InterruptThread()
    End Sub

#End Region

#Region " Public Method MyThreadmanager.Abort() "

    ''' <summary>
    ''' Aborts the thread encapsulated by this threadmanager by raising a ThreadAbortException in it.
    ''' </summary>
    ''' <remarks>
    ''' Use this method only when the thread cannot be ended by Shutdown() or Interrupt().
    ''' </remarks>

    Public Sub Abort()
        AbortThread()
    End Sub

#End Region

#Region " Public Method MyThreadmanager.ShutdownWithWait() "

    ''' <summary>
    ''' Sets the ShutdownEvent, then waits for the thread to exit.
    ''' </summary>
    ''' <param name="millisecondsTimeout">Set to ZERO (0) for immediate non-blocking return, -1 (or left out) to wait indefinitely</param>
    ''' <returns>Returns FALSE if the process timed out, TRUE otherwise.</returns>

    Public Function ShutdownWithWait(Optional ByVal millisecondsTimeout As Integer = -1) As Boolean
        ' Signal before joining; joining first would spend the whole timeout on a thread that was
        ' never told to stop.
        SignalShutdown()
        Return WaitForThreadExit(millisecondsTimeout)
    End Function

#End Region

#Region " Public Method MyThreadmanager.WaitForShutdown() "

    ''' <summary>
    ''' Blocks/waits for the thread controlled by this threadmanager to exit.
    ''' </summary>
    ''' <param name="millisecondsTimeout">Blocks for the specified duration at most (set to ZERO (0) for a NON-BLOCKING CALL).</param>
    ''' <returns>TRUE if process terminated before timeout.  FALSE if process timed out.</returns>

    Public Function WaitForShutdown(Optional ByVal millisecondsTimeout As Integer = -1) As Boolean
        ' Does not signal the thread, so with the default of -1 this blocks until ThreadMain()
        ' returns on its own.
        Return WaitForThreadExit(millisecondsTimeout)
    End Function

#End Region

#Region " Public Method MyThreadmanager.Sleep() "

    ''' <summary>
    ''' Implements a wrapper method about System.Threading.Thread.Sleep.
    ''' </summary>
    ''' <param name="Timeout_ms">The amount of time in milliseconds that this thread should sleep</param>

    Public Sub Sleep(ByVal Timeout_ms As Integer)
        ' Thread.Sleep is shared and always sleeps the calling thread, not the managed thread.
        System.Threading.Thread.Sleep(Timeout_ms)
    End Sub

#End Region

#Region " Public Shared Sub ThreadManager.ShutdownThreads (ByVal Threads() As ThreadManager) "

    ''' <summary>
    ''' Class method that signals all of the threads in the list to shut down and then waits for each of them to
    ''' terminate
    ''' </summary>
    ''' <param name="millisecondsTimeout">The time to wait for each thread</param>
    ''' <param name="Threads">Array of threadmanagers to be signalled to terminate then waited upon for termination</param>

    Public Shared Sub ShutdownThreads(ByVal millisecondsTimeout As Integer, ByVal ParamArray Threads() As ThreadManager)
        ' All threads are signalled before any wait, so they wind down together; Nothing entries
        ' are skipped and an empty list does nothing.
        For Each ManagedThread As ThreadManager In Threads
            If ManagedThread IsNot Nothing Then
                ManagedThread.Shutdown()
            End If
        Next
        ' The timeout applies to each join in turn, so 3 threads at 1000 ms can block for up to
        ' 3000 ms in all.
        For Each ManagedThread As ThreadManager In Threads
            If ManagedThread IsNot Nothing Then
                ManagedThread.WaitForShutdown(millisecondsTimeout)
            End If
        Next
    End Sub

#End Region

#End Region         '==================================================================================================================

#End Region

#Region " Protected Events And Properties For Derived Classes "

#Region " Protected ReadOnly Property ThreadManager.ShutdownEvent() As ManualResetEvent"

    ''' <summary>
    ''' A wait Event that can be used by a derived class to test if a derived threadmanager should shutdown
    ''' </summary>
    ''' <value>The event that is set when the thread has been instructed to shut down</value>

    Protected ReadOnly Property ShutdownEvent() As System.Threading.ManualResetEvent
        Get
            ' Created before the thread starts and cleared only after ThreadMain() returns, so it
            ' is non-Nothing while ThreadMain() runs but may be Nothing outside it.
            Return mShutdownEvent
        End Get
    End Property

#End Region

#Region " Protected Sub ThreadManager.OnShutdownEventSet() "

    ''' <summary>
    ''' THIS METHOD MAY BE OVERRIDDEN BY THE DERIVED ThreadManager CLASS TO PERFORM ANY NECESSARY CLEANUP WHEN THE
    ''' SHUTDOWN EVENT IS SET.
    ''' </summary>

    Protected Overridable Sub OnShutdownEventSet()
    End Sub

#End Region

#End Region

#Region " Private Methods For Starting and Handling ThreadManager-Spawned Threads "

    Private Sub StartThread()
        If mShutdownEvent Is Nothing Then
            ' Starts unsignalled; once Set it stays signalled, so every later wait on it returns
            ' at once.
            mShutdownEvent = New System.Threading.ManualResetEvent(False)

            'Spin off the thread that runs the derived class's ThreadMain().
            mThread = New System.Threading.Thread(AddressOf ThreadProc)
            ' Name is read from the derived override on the calling thread, before the new thread
            ' runs.
            mThread.Name = Name
            mThread.Start()
        End If
    End Sub

    Private Sub SignalShutdown()
        ' Read once: ThreadProc may clear the field between the check and the Set.
        Dim ShutdownEvt As System.Threading.ManualResetEvent = mShutdownEvent
        If ShutdownEvt IsNot Nothing Then
            ShutdownEvt.Set()    'Does not terminate the thread itself.
            ' Runs on the thread that called Shutdown(), not on the managed thread, so overrides
            ' must not assume they run inside ThreadMain().
            OnShutdownEventSet()
        End If
    End Sub

    Private Sub InterruptThread()
        If mThread IsNot Nothing Then
            ' If the thread is not blocked, the ThreadInterruptedException is raised the next time
            ' it waits, sleeps or joins.
            mThread.Interrupt()
        End If
    End Sub

    Private Sub AbortThread()
        If mThread IsNot Nothing Then
            ' The ThreadAbortException reaches ThreadProc's Catch and is logged, and the Finally
            ' still clears the shutdown event.
            mThread.Abort()
        End If
    End Sub

    Private Function WaitForThreadExit(ByVal millisecondsTimeout As Integer) As Boolean
        Dim ProcessFinished As Boolean = False

        ' A manager that was never started counts as already shut down.
        If mThread Is Nothing Then
            Return True
        End If

        ' A timeout of 0 only tests whether the thread has ended; -1 waits without limit.
        If mThread.Join(millisecondsTimeout) Then
            ProcessFinished = True
        Else
            AppLogger.LogMsgUncond(RenleTro.Logger.LogLevel.Warning, "(ThreadManager::WaitForShutdown) Thread {0} Already Shut Down", _
                mThread.Name)
        End If

        Return ProcessFinished
    End Function

    Private Sub ThreadProc()
        ' Without this catch, an exception escaping ThreadMain() would be unhandled on this thread
        ' and end the whole process.
        Try
            ThreadMain()
        Catch ex As Exception
            AppLogger.LogMsgUncond(RenleTro.Logger.LogLevel.Error, "(ThreadManager::ThreadProc) Thread {0} ended with an exception: {1}", _
                mThread.Name, ex)
        Finally
            ' Clearing the event is what lets Start() run again; this can happen a moment before
            ' the old thread has fully ended.
            mShutdownEvent = Nothing
        End Try
    End Sub

#End Region

End Class
End Namespace
