Imports System.Net.Sockets

Namespace Communications
    Public NotInheritable Class Networker
        ''' <summary>
        ''' Connects the socket, giving up when the connection is not made within Timeout_ms.
        ''' </summary>
        ''' <returns>True when connected, False on a timeout. A refused connection throws SocketException.</returns>
        Public Shared Function ConnectWithTimeOut(ByVal s As Socket, ByVal Host As String, ByVal Port As Integer, ByVal Timeout_ms As Integer) As Boolean
            Dim Result As IAsyncResult = s.BeginConnect(Host, Port, Nothing, Nothing)
            If Not Result.AsyncWaitHandle.WaitOne(Timeout_ms) Then
                s.Close()
                Return False
            End If
            s.EndConnect(Result)
            Return True
        End Function
    End Class

    Namespace Exceptions
        Public Class InvalidConnectionProperty
            Inherits Exception
            Public Sub New(ByVal PropertyName As String)
                MyBase.New(String.Format("Connection property {0} is not set.", PropertyName))
            End Sub
        End Class
    End Namespace
End Namespace
