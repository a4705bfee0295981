' Gives every concrete logger a shared front end. Callers use LogMsg, which filters by level, or
' LogMsgUncond, which does not; both stamp the current local time and pass through LogTheMessage
' to the derived LogMessage. When that returns False or throws, the same timestamp and arguments
' go to the alternate logger, if one was given. Derived classes can call FormatMessage to build a
' "~"-separated line using TimestampFormat. No exception from LogMsg or LogMsgUncond reaches the
' caller.
Namespace Logger

    Public MustInherit Class Logger
        Protected mCurrentLogLevel As LogLevel = LogLevel.Information
        Protected mAltLogger As Logger = Nothing
        ''' <summary>
        ''' The default keeps seven fractional-second digits, the full tick resolution of Date;
        ''' FormatMessage applies it, so changing it alters every line a derived class builds that
        ''' way.
        ''' </summary>
        Protected mTimestampFormat As String = "yyyy-MM-dd HH:mm:ss.fffffff"

        'Basic Constructor: Starting LogLevel set == Information
        Public Sub New()
            mCurrentLogLevel = LogLevel.Information
            mAltLogger = Nothing
        End Sub

        'Sometimes, developers may want to carry a "backup" logger around to make sure that messages get logged soon
        'enough for the developer to see produced errors.
        Public Sub New(ByVal AltLogger As Logger)
            mCurrentLogLevel = LogLevel.Information
            mAltLogger = AltLogger
        End Sub

        'This allows starting a logger above or below an Information level
        Public Sub New(ByVal LogLevel As LogLevel)
            ' This goes through the property setter, which only stores the value, so the effect
            ' matches the field assignment in the other constructors.
            CurrentLogLevel = LogLevel
            mAltLogger = Nothing
        End Sub

        'Initialize with both an altlogger and a loglevel; same rule applies
        Public Sub New(ByVal LogLevel As LogLevel, ByVal AltLogger As Logger)
            CurrentLogLevel = LogLevel
            mAltLogger = AltLogger
        End Sub

        '=================================================================================================
        'PROPERTY: CurrentLogLevel
        '=================================================================================================
        Public Property CurrentLogLevel() As LogLevel
            Get
                Return mCurrentLogLevel
            End Get
            Set(ByVal Value As LogLevel)
                mCurrentLogLevel = Value
            End Set
        End Property

        Public Property TimestampFormat() As String
            Get
                Return mTimestampFormat
            End Get
            Set(ByVal Value As String)
                mTimestampFormat = Value
            End Set
        End Property

        '=================================================================================================
        'METHOD: LogMsg
        '=================================================================================================
        Public Sub LogMsg(ByVal Level As LogLevel, ByVal Fmt As String, _
                          ByVal ParamArray Params() As Object)
            ' A message passes when its level's value is not greater than the current level's, so
            ' setting CurrentLogLevel to a higher value lets more levels through; an equal level
            ' always passes.
            If Level <= mCurrentLogLevel Then
                LogMsgUncond(Level, Fmt, Params)
            End If
        End Sub

        '=================================================================================================
        'METHOD: LogMsgUncond
        '=================================================================================================
        Public Sub LogMsgUncond(ByVal Level As LogLevel, ByVal Fmt As String, _
                                ByVal ParamArray Params() As Object)
            ' Any exception, including one thrown by the alternate logger, is swallowed here so
            ' logging never breaks the caller; a failed message is simply lost.
            Try
                ' Now() is local time, taken once so that primary and alternate loggers record the
                ' same instant.
                LogTheMessage(Now(), Level, Fmt, Params)
            Catch ex As Exception
            End Try
        End Sub

        '=================================================================================================
        'METHOD: LogTheMessage
        '=================================================================================================
        Protected Sub LogTheMessage(ByVal Timestamp As Date, ByVal Level As LogLevel, _
                                    ByVal Fmt As String, ByVal ParamArray Params() As Object)

            Dim LogSucceeded As Boolean = False

            Try
                ' A thrown exception is treated the same as a False result.
                LogSucceeded = LogMessage(Timestamp, Level, Fmt, Params)
            Catch ex As Exception
            End Try

            If (Not LogSucceeded) AndAlso (Not mAltLogger Is Nothing) Then
                ' This calls the alternate's LogMessage directly, bypassing its level filter and
                ' its own alternate, so fallback goes only one step and its result is ignored.
                mAltLogger.LogMessage(Timestamp, Level, Fmt, Params)
            End If

        End Sub

        '=================================================================================================
        'METHOD: FormatMessage
        '=================================================================================================
        Protected Function FormatMessage(ByVal Timestamp As Date, ByVal Level As LogLevel, _
                                         ByVal Fmt As String, ByVal ParamArray Params() As Object) As String

            Dim RetStr As String = ""

            Try
                ' A Fmt that does not match Params, e.g. "Item {1}" with one argument, throws
                ' FormatException and falls to the catch; a null Fmt also throws.
                RetStr = String.Format(Fmt, Params)
            Catch ex As Exception
                ' The fallback keeps the level and the raw Fmt but drops Params, so a line is
                ' still produced rather than lost.
                RetStr = String.Format("(Logger::FormatMessage) Unable to format message Level:{0} [{1}]", _
                                       Level, Fmt)
            End Try

            ' Fields are separated by "~"; with Fmt "Thread {0}" and Params {"W1"} the result is
            ' "<timestamp>~Warning~Thread W1".
            Return _
                String.Format("{0}~{1}~{2}", Timestamp.ToString(mTimestampFormat), Level, RetStr)

        End Function

        '=================================================================================================
        'METHOD: LogMessage
        'DESC: This must be overridden by child classes to actually log the message in question!
        '=================================================================================================
        Protected Friend MustOverride Function LogMessage(ByVal Timestamp As Date, ByVal Level As LogLevel, _
                                                          ByVal Fmt As String, _
                                                          ByVal ParamArray Params() As Object) _
           As Boolean

    End Class

End Namespace
