' Wraps one TCP socket as a byte stream. Connect checks the address and port, opens an IPv4 stream
' socket with a one-second connect timeout, and then starts an asynchronous receive. Each
' completed receive passes its bytes to OnDataRx and posts the next receive, so the loop runs
' until a read returns nothing, an error occurs or the socket disconnects. Send, Disconnect and
' Dispose all work on the same conn field that Connect replaces.
Imports System.IO
Imports System.Net.Sockets
Imports System.Net

Namespace Communications
Public Class EthernetConnection
    Inherits ByteStreamIO

    Private Const ConnectTimeOut_Milliseconds As Integer = 1000
    ''' <summary>
    ''' Carries the buffer through BeginReceive's state argument, so the callback reads into and
    ''' reposts the same object.
    ''' </summary>
    Private NotInheritable Class ReceiveState
        ''' <summary>
        ''' This size also sets the socket's send and receive buffer sizes in Connect.
        ''' </summary>
        Public Const MaxBufferSize As Integer = 8192
        Public Buffer(MaxBufferSize - 1) As Byte
        Public WorkSocket As Socket = Nothing
    End Class

    Private _ipAddress As String = Nothing
    Private _port As Integer = 404


    Private conn As Socket

    Public Sub New()
    End Sub

    Public Sub New(IPAddress As String, Port As Integer)
        _ipAddress = IPAddress
        _port = Port
    End Sub

#Region "Properties...."

    ''' <summary>
    ''' Socket.Connected reflects the last send or receive, so this can stay True after the peer
    ''' drops until an operation fails.
    ''' </summary>
    Public Overrides ReadOnly Property IsConnected As Boolean
        Get
            If conn Is Nothing Then Return False
            Return conn.Connected
        End Get
    End Property

    Public Property IPAddress As String
        Get
            Return _ipAddress
        End Get
        Set(value As String)
            _ipAddress = value
        End Set
    End Property
    Public Property Port As Integer
        Get
            Return _port
        End Get
        Set(value As Integer)
            _port = value
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing before the first Connect or when the endpoint is not an IPEndPoint.
    ''' </summary>
    Public ReadOnly Property RemoteEndPoint As IPEndPoint
        Get
            If conn IsNot Nothing Then
                Return TryCast(conn.RemoteEndPoint, IPEndPoint)
            End If
            Return Nothing
        End Get
    End Property
#End Region
    Public Overrides Function Connect() As Boolean
        ' These checks run before the try block, so a bad setting throws instead of returning
        ' False.
        If String.IsNullOrEmpty(_ipAddress) Then Throw New Exceptions.InvalidConnectionProperty("IPAddress")
        If _port = 0 Then Throw New Exceptions.InvalidConnectionProperty("Port")

        Try
            ' A reconnect closes the previous socket first.
            If conn IsNot Nothing Then conn.Close()
            conn = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            conn.SendBufferSize = ReceiveState.MaxBufferSize
            conn.ReceiveBufferSize = ReceiveState.MaxBufferSize
            conn.DontFragment = True
            ' The receive loop is started only after a successful connect; otherwise False is
            ' returned with no callback registered.
            If Networker.ConnectWithTimeOut(conn, _ipAddress, _port, ConnectTimeOut_Milliseconds) Then
                Dim state As New ReceiveState
                conn.BeginReceive(state.Buffer, 0, ReceiveState.MaxBufferSize, SocketFlags.None, AddressOf ReceiveCallback, state)
                Return True
            Else
                Return False
            End If
        Catch ex As SocketException
            Logger.Log(Logger.LogLevel.Warning, "Error connecting to device: {0}", ex.Message)
            conn.Close()
            Return False
        Catch ex As Exception
            Logger.Log(Logger.LogLevel.Warning, "Error connecting to device: {0}", ex.Message)
            conn.Close()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The values are stored in the fields, so a later parameterless Connect reuses them.
    ''' </summary>
    Public Overloads Function Connect(IPAddress As String, Port As Integer) As Boolean
        _ipAddress = IPAddress
        _port = Port
        Return Connect()
    End Function

    ''' <summary>
    ''' Any exception from Shutdown or Close is logged at Debug level and not rethrown.
    ''' </summary>
    Public Overrides Sub Disconnect()
        Try
            conn.Shutdown(SocketShutdown.Both)
            conn.Close()
        Catch ex As Exception
            Logger.Log(Logger.LogLevel.Debug, "Socket close failed, probably already closed: {0}", ex.Message)
        End Try
    End Sub

    Public Overrides Function Send(Buffer As Byte(), Size As Integer) As Boolean
        Try
            Dim sent As Integer = 0
            Dim ret As Boolean = False
            sent = conn.Send(Buffer, Size, SocketFlags.None)
            ' A partial write counts as failure: Size 100 with 60 bytes sent returns False, and
            ' the other 40 bytes are not resent.
            If sent = Size Then
                ret = True
            Else
                ret = False
            End If
            Return ret
        Catch ex As Exception
            Logger.Log(Logger.LogLevel.Warning, "Send failed: {0}", ex.Message)
            Return False
        End Try
    End Function

    Private Sub ReceiveCallback(ByVal ar As IAsyncResult)
        Try
            ' When the socket is no longer connected, the callback returns without reposting,
            ' which ends the receive loop.
            If conn.Connected Then
                Dim state As ReceiveState = TryCast(ar.AsyncState, ReceiveState)
                If state Is Nothing Then Return 'object disposed, socket transferred, etc.
                Dim read As Integer = 0
                Dim receiveError As SocketError
                ' This overload reports socket errors through receiveError instead of throwing.
                read = conn.EndReceive(ar, receiveError)
                ' A zero-byte read means the peer closed the connection, so nothing is reposted
                ' and the loop stops.
                If read > 0 And receiveError = SocketError.Success Then
                    OnDataRx(state.Buffer, read)
                    ' A fresh array is used for the next receive, so the buffer just passed to
                    ' OnDataRx is not overwritten.
                    state.Buffer = New Byte(ReceiveState.MaxBufferSize - 1) {}
                    conn.BeginReceive(state.Buffer, 0, ReceiveState.MaxBufferSize, SocketFlags.None, AddressOf ReceiveCallback, state)
                End If
            End If
        Catch ex As Exception
            ' An exception here also ends the loop, because no new receive is posted.
            Logger.Log(Logger.LogLevel.Warning, "Wholesale read error: {0}", ex.Message)
        End Try
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)

        If disposing Then
            If conn IsNot Nothing Then
                ' Shutdown is called only on a connected socket, but Close runs either way to
                ' release it.
                If conn.Connected Then
                    conn.Shutdown(SocketShutdown.Both)
                End If
                conn.Close()
            End If
        End If
    End Sub

End Class
End Namespace
