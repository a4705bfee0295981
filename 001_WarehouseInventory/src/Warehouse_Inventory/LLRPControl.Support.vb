Namespace Warehouse_Inventory
    ''' <summary>
    ''' LLRPControl's check for a setting left empty.
    ''' </summary>
    Friend Module LLRPControlSupport
        <System.Runtime.CompilerServices.Extension>
        Public Function IsNotSet(ByVal Value As String) As Boolean
            Return String.IsNullOrEmpty(Value)
        End Function
    End Module

    ''' <summary>
    ''' The exitContext argument of WaitHandle.WaitOne.
    ''' </summary>
    Public Enum SignaledState
        NotSignaled
        Signaled
    End Enum

    Partial Public Class LLRPControl
        ''' <summary>
        ''' The results of the control's steps.
        ''' </summary>
        Protected Const SUCCESS As Boolean = True
        Protected Const FAILED As Boolean = False

        ''' <summary>
        ''' The control's log: a message marks its arguments `0`, `1`, ... and goes to every active logger.
        ''' </summary>
        Protected NotInheritable Class LOG
            Public Shared Sub Add(ByVal Level As RenleTro.Logger.LogLevel, ByVal Fmt As String, ByVal ParamArray Params() As Object)
                Dim Text As String = Fmt.Replace("{", "{{").Replace("}", "}}")
                Text = System.Text.RegularExpressions.Regex.Replace(Text, "`(\d+)`", "{$1}")
                RenleTro.Logger.AppLogger.LogMsg(Level, Text, Params)
            End Sub
        End Class
    End Class
End Namespace
