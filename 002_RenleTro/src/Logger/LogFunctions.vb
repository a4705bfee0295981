Namespace Logger
    ''' <summary>
    ''' The entry point the library's classes log through: the message goes to every active logger.
    ''' </summary>
    Public Module LogFunctions
        Public Sub Log(ByVal Level As LogLevel, ByVal Fmt As String, ByVal ParamArray Params() As Object)
            AppLogger.LogMsg(Level, Fmt, Params)
        End Sub
    End Module

    ''' <summary>
    ''' Reports a failure of the logging itself, outside the loggers, so it cannot fail again.
    ''' </summary>
    Public NotInheritable Class ExceptionLogger
        Public Shared Sub HandleException(ByVal ex As Exception)
            Trace.WriteLine(ex.ToString())
        End Sub
    End Class

    Public NotInheritable Class CiscoStringUtils
        ''' <summary>
        ''' String.Format that gives the format text itself when the arguments do not fit it.
        ''' </summary>
        Public Shared Function TryFormat(ByVal Fmt As String, ByVal Params() As Object) As String
            Try
                Return String.Format(Fmt, Params)
            Catch ex As FormatException
                Return Fmt
            End Try
        End Function
    End Class
End Namespace

Public NotInheritable Class GLog
    Public Shared Sub Debug(ByVal Text As String)
        Logger.AppLogger.LogMsg(Logger.LogLevel.Debug, "{0}", Text)
    End Sub
End Class
