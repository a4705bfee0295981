Namespace Logger
''' <remarks>
''' Outputs log messages to debug output stream.
''' </remarks>
Public Class DebugLogger
    Inherits Logger

    Sub New()
    End Sub

    Sub New(ByVal LogLevel As LogLevel)
        MyBase.New(LogLevel)
    End Sub

    ''' <param name="Level">Not used.</param>
    ''' <remarks>
    ''' LogMessage is not typechecking the Fmt arguments.
    ''' </remarks>
    Protected Friend Overrides Function LogMessage(ByVal Timestamp As Date, ByVal Level As LogLevel, ByVal Fmt As String, ByVal ParamArray Params() As Object) As Boolean
        Try
            ' Debug.Print is only compiled when DEBUG is defined, so release builds print nothing.
            Debug.Print(Timestamp.ToString() & " " & CiscoStringUtils.TryFormat(Fmt, Params))
        Catch ex As Exception
            ' Formatting or output failures are reported here and never reach the caller.
            ExceptionLogger.HandleException(ex)
            Debugger.Break()
        End Try
        ' Returns False whether or not printing succeeded.
        Return False
    End Function

End Class
End Namespace
