' Writes log messages as Windows event log entries under a named source and log, which default to
' the executing assembly's name and "Application". Setting a source registers it with the current
' log name when it does not yet exist, so the log name must be set first; the four-argument
' constructor keeps that order. Each message's level picks both the entry type and the category.
Namespace Logger

    Public Class WindowsEventLogLogger
        Inherits Logger

        Public Const DEFAULT_SYSTEM_EVENT_LOG_NAME As String = "Application"

        ''' <summary>
        ''' Created empty; constructors then fill in Log and Source, and every entry is written
        ''' through this one instance.
        ''' </summary>
        Protected mEventLog As New EventLog()
        Protected mLogName As String = DEFAULT_SYSTEM_EVENT_LOG_NAME

        Public Sub New()
            InitEventLog()
        End Sub

        Public Sub New(ByVal LogLevel As LogLevel)
            MyBase.New(LogLevel)
            InitEventLog()
        End Sub

        Public Sub New(ByVal LogLevel As LogLevel, ByVal Source As String)
            MyBase.New(LogLevel)
            SetEventSource(Source)
        End Sub

        Public Sub New(ByVal LogLevel As LogLevel, ByVal Source As String, ByVal LogName As String)
            MyBase.New(LogLevel)
            ' The log name comes first because SetEventSource registers a new source in mLogName;
            ' reversed, the source would be created under "Application".
            SetEventLogName(LogName)
            SetEventSource(Source)
        End Sub

        Public Property Source() As String
            Get
                Return mEventLog.Source
            End Get
            Set(ByVal Value As String)
                SetEventSource(Value)
            End Set
        End Property

        Public Property LogName() As String
            Get
                Return mEventLog.Log
            End Get
            Set(ByVal Value As String)
                SetEventLogName(Value)
            End Set
        End Property

        '=================================================================================================
        'METHOD: SetEventSource
        'DESC: Registers the event source with the current log if needed, then uses it for new entries
        '=================================================================================================
        Public Sub SetEventSource(ByVal Source As String)
            Try
                ' A source that already exists, even under another log, is not re-registered, so
                ' later log-name changes do not move it.
                If Not EventLog.SourceExists(Source) Then
                    ' Creation usually needs administrative rights; any failure is swallowed and
                    ' the previous Source stays in place.
                    EventLog.CreateEventSource(Source, mLogName)
                End If
                mEventLog.Source = Source
            Catch ex As Exception
            End Try
        End Sub

        Public Sub SetEventLogName(ByVal LogName As String)
            mLogName = LogName
            mEventLog.Log = LogName
        End Sub

        '=================================================================================================
        'METHOD: LogMessage
        'DESC: Writes the formatted message to the Windows event log
        '=================================================================================================
        Protected Friend Overrides Function LogMessage(ByVal Timestamp As Date, ByVal Level As LogLevel, _
                                                       ByVal Fmt As String, _
                                                       ByVal ParamArray Params() As Object) _
           As Boolean
            Try
                ' Only the formatted text is written, without the Timestamp argument, since the
                ' event log records its own time. Event ID is 0 and the category is the level's
                ' numeric value; a format error returns False so the base can fall back.
                mEventLog.WriteEntry(String.Format(Fmt, Params), LogLevelToEventLogEntryType(Level), 0, CShort(Level))
                Return True
            Catch ex As Exception
            End Try
            Return False
        End Function

        Protected Function LogLevelToEventLogEntryType(ByVal Level As LogLevel) As EventLogEntryType
            Select Case Level
                Case LogLevel.Critical
                    Return EventLogEntryType.Error
                Case LogLevel.Error
                    Return EventLogEntryType.Error
                Case LogLevel.Warning
                    Return EventLogEntryType.Warning
                Case LogLevel.Information
                    Return EventLogEntryType.Information
                Case LogLevel.Debug
                    Return EventLogEntryType.Information
                ' Debug and any unlisted level map to Information.
                Case Else
                    Return EventLogEntryType.Information
            End Select
        End Function

        Protected Sub InitEventLog()
            ' GetExecutingAssembly names the assembly holding this class, not necessarily the
            ' calling application.
            SetEventSource(System.Reflection.Assembly.GetExecutingAssembly().GetName().Name)
        End Sub

    End Class

End Namespace
