' Sends log lines to the registered System.Diagnostics Trace listeners, using the base class's
' "~"-separated format and level filtering.
Namespace Logger

    Public Class TraceLogger
        Inherits Logger

        Public Sub New()
        End Sub

        Public Sub New(ByVal LogLevel As LogLevel)
            MyBase.New(LogLevel)
        End Sub

        '=================================================================================================
        'METHOD: LogMessage
        'DESC: Writes the formatted message to the trace listeners
        '=================================================================================================
        Protected Friend Overrides Function LogMessage(ByVal Timestamp As Date, ByVal Level As LogLevel, _
                                                       ByVal Fmt As String, _
                                                       ByVal ParamArray Params() As Object) _
           As Boolean
            Try
                ' FormatMessage handles bad format strings itself, so failures caught here come
                ' from the listeners.
                Trace.WriteLine(FormatMessage(Timestamp, Level, Fmt, Params))
                Return True
            Catch ex As Exception
                ' The failure note also goes to Trace. The False result lets the base try an
                ' alternate logger, though these constructors set none.
                Trace.WriteLine("(TraceLogger::LogMessage) Unable to write message: " & ex.Message)
            End Try
            Return False
        End Function

    End Class

End Namespace
