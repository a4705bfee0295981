Namespace Logger
''' <remarks>
''' Maintains a list of active <see cref="Logger">loggers</see>.
''' A <see cref="LogMsg">message</see> is logged by all active loggers.
''' </remarks>
Public NotInheritable Class AppLogger

    ''' <value>
    ''' The active loggers.
    ''' </value>
    Private Shared _Loggers As List(Of Logger) = New List(Of Logger)

    Shared Sub New()
        ' The list starts with two debug loggers, one per level; Clear removes these too.
        _Loggers.Add(New DebugLogger(LogLevel.None))
        _Loggers.Add(New DebugLogger(LogLevel.Error))
    End Sub

#Region " Create / Reset Loggers "

    ''' <summary>
    ''' Clears the active loggers.
    ''' </summary>
    Public Shared Sub Clear()
        SyncLock _Loggers
            _Loggers.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Adds a logger to active loggers if not already present.
    ''' </summary>
    Public Shared Sub Add(ByVal Logger As Logger)
        SyncLock _Loggers
            ' Adding the same logger twice keeps a single entry.
            If Not _Loggers.Contains(Logger) Then _Loggers.Add(Logger)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Removes a logger from active loggers if present.
    ''' </summary>
    Public Shared Sub Remove(ByVal Logger As Logger)
        SyncLock _Loggers
            If _Loggers.Contains(Logger) Then
                _Loggers.Remove(Logger)
            End If
        End SyncLock
    End Sub

#End Region

#Region " Log Messages To All Active Loggers "

    ''' <summary>
    ''' Logs a message to all able loggers.
    ''' </summary>
    ''' <param name="Level">Used to turn logging on/off.</param>
    ''' <param name="Fmt">Formatting instructions about how to display Params.</param>
    ''' <param name="Params">Used as String.Format(Fmt, Params).</param>
    ''' <remarks>
    ''' Call <seealso cref="LogMsgUncond"/> helper function
    ''' to bypass logger threshold level.
    ''' </remarks>
    Public Shared Sub LogMsg(ByVal Level As LogLevel, ByVal Fmt As String, ByVal ParamArray Params() As Object)
        ' The lock is held while every logger writes, so Add, Remove and Clear on other threads
        ' wait until all loggers have the message.
        SyncLock _Loggers
            For Each Logger As Logger In _Loggers
                ' A logger that throws is reported, and the remaining loggers still receive the
                ' message.
                Try
                    Logger.LogMsg(Level, Fmt, Params)
                Catch ex As Exception
                    ExceptionLogger.HandleException(ex)
                End Try
            Next
        End SyncLock
    End Sub

    Public Shared Sub LogMsgUncond(ByVal Level As LogLevel, ByVal Fmt As String, ByVal ParamArray Params() As Object)
        SyncLock _Loggers
            For Each Logger As Logger In _Loggers
                ' Exceptions are not caught here: a throwing logger ends the loop, later loggers
                ' miss the message, and the exception reaches the caller.
                Logger.LogMsgUncond(Level, Fmt, Params)
            Next
        End SyncLock
    End Sub

#End Region

End Class
End Namespace
