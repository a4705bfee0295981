Option Explicit On

Imports System.IO.Ports
Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports RenleTro.Logger

Namespace Communications

    ''' <summary>
    ''' Base for byte streams. Derived classes supply Connect, Disconnect, raw Send and IsConnected,
    ''' and call OnDataRx with received bytes to get DataRx and LineRx events.
    ''' </summary>
    Public MustInherit Class ByteStreamIO
        Implements IDisposable

        '
        ' Delegates
        '

        Public Delegate Sub ConnectionStatusChangedDelegate(ByVal Sender As ByteStreamIO, ByVal IsConnected As Boolean)

        Public Delegate Sub DataRxDelegate(ByVal Sender As ByteStreamIO, ByVal Data() As Byte, ByVal Count As Integer)

        Public Delegate Sub LineRxDelegate(ByVal Sender As ByteStreamIO, ByVal Line As String)

        '
        ' Events
        '

        ''' <summary>
        ''' Update handler on connection status changed, fires whenever a connection to the remote source has been either established or lost.
        ''' </summary>
        ''' <param name="Sender">The connection object which IsConnected changed.</param>
        ''' <param name="IsConnected">The new state of the connection, True=Connected and False=Disconnected.</param>
        Public Event ConnectionStatusChanged As ConnectionStatusChangedDelegate

        ''' <summary>
        ''' Update handler when data has been received. Note: This could yield partial lines, that is, lets say the data source would want to send in one:
        ''' "FE_XDATA_GETPARAM_STATUS=0;OBJECT=SETTING1" the DataRx() event could fire out the first ten characters: "FE_XDATA_G" and possibly even one or more subsequent events.
        ''' The event is used for an uncorrupted stream of data, for full lines (with one or more characters preceded with the LineDelimiter) there's another class event LineRx() used.
        ''' </summary>
        ''' <param name="Sender">The connection interface on which the data was received.</param>
        ''' <param name="Data">The data buffer containg the received data</param>
        ''' <param name="Count">The amount of valid Bytes (chars) in the buffer</param>
        Public Event DataRx As DataRxDelegate

        ''' <summary>
        ''' Update handler. When data has been received and gotten buffered to represent a full line, the LineRx() event will notify the user about available data.
        ''' </summary>
        ''' <param name="Sender">The connection interface on which the data was received.</param>
        ''' <param name="Line">The received line as a string</param>
        Public Event LineRx As LineRxDelegate

        '
        ' Properties
        '

        ''' <summary>
        ''' Set/Get the line delimiter to parse a line from the data recevied from the serial com port.
        ''' </summary>
        Public Property LineDelimiter() As String
            Set(value As String)
                mLineDelimiter = value
            End Set
            Get
                Return mLineDelimiter
            End Get
        End Property

        ''' <summary>
        ''' Nothing by default, so LineRx is silent until a delimiter is assigned.
        ''' </summary>
        Protected mLineDelimiter As String = Nothing
        ''' <summary>
        ''' Holds undelimited text carried between received chunks; it is not cleared on connect or
        ''' disconnect.
        ''' </summary>
        Protected PartialLine As String = ""
        ''' <summary>
        ''' Keeps the leading bytes of a UTF-8 character split between received chunks.
        ''' </summary>
        Private mDecoder As System.Text.Decoder = System.Text.Encoding.UTF8.GetDecoder()

        '
        ' Public functions
        '

        ''' <summary>
        ''' Connect to target stream
        ''' </summary>
        ''' <returns>True if successful, False if failed.</returns>
        Public MustOverride Function Connect() As Boolean

        ''' <summary>
        ''' Close the target stream
        ''' </summary>
        Public MustOverride Sub Disconnect()

        ''' <summary>
        ''' Send a buffer of data.
        ''' </summary>
        ''' <param name="Buffer">Buffer containing the data.</param>
        ''' <param name="Size">Amount of data in Buffer.</param>
        ''' <returns>True if successful, False if failed</returns>
        Public MustOverride Function Send(ByVal Buffer() As Byte, ByVal Size As Integer) As Boolean

        ''' <summary>
        ''' [Read-Only] Returns a boolean depending on the connection status. Could currently return False or True.
        ''' </summary>
        Public MustOverride ReadOnly Property IsConnected() As Boolean

        ''' <summary>
        ''' Send the specified data to the connected client
        ''' </summary>
        ''' <param name="Text">The text to send.</param>
        Public Overridable Function Send(ByVal Text As String) As Boolean
            ' UTF-8 can give more bytes than characters. For example, "é" becomes 2 bytes, so Size
            ' is the byte count, not Text.Length.
            Dim Buffer() As Byte = System.Text.Encoding.UTF8.GetBytes(Text)
            Return Send(Buffer, Buffer.Length)
        End Function

        ''' <summary>
        ''' Send the specified data to the connected client
        ''' </summary>
        ''' <param name="Buffer">The data to send.</param>
        Public Overridable Function Send(ByVal Buffer As Byte()) As Boolean
            ' A Nothing buffer throws here, before the overridable Send is reached, and the
            ' exception goes to the caller.
            Return Send(Buffer, Buffer.Length)
        End Function

        '
        ' Protected functions
        '

        Protected Overridable Sub OnConnectionStatusChanged(ByVal IsConnected As Boolean)
            RaiseEvent ConnectionStatusChanged(Me, IsConnected)
        End Sub

        ''' <summary>
        ''' DataRx is raised before any LineRx for the same chunk. Both run on the thread SerialPort
        ''' uses for DataReceived, not the UI thread, so UI handlers must marshal.
        ''' </summary>
        Protected Overridable Sub OnDataRx(ByVal Data() As Byte, ByVal Count As Integer)
            RaiseEvent DataRx(Me, Data, Count)
            ' A Nothing delimiter turns line parsing off entirely; only DataRx fires.
            If Not mLineDelimiter Is Nothing Then
                ParseLine(Data, Count, mLineDelimiter)
            End If
        End Sub

        Protected Overridable Sub OnLineRx(ByVal Line As String)
            RaiseEvent LineRx(Me, Line)
        End Sub

        ''' <summary>
        ''' Splits decoded text on the delimiter and keeps the text after the last delimiter in
        ''' PartialLine for the next chunk. Example with delimiter vbCrLf: PartialLine "AB" plus
        ''' data "C" &amp; vbCrLf &amp; "DE" &amp; vbCrLf &amp; "F" gives parts "ABC", "DE", "F";
        ''' LineRx fires for "ABC" and "DE", and "F" waits.
        ''' </summary>
        Private Sub ParseLine(ByVal data() As Byte, ByVal count As Integer, ByVal delimiter As String)
            ' An exception here is logged and does not reach the caller. One thrown by a LineRx
            ' handler is logged and the remaining lines of the chunk are still raised.
            Try
                Dim chars(mDecoder.GetCharCount(data, 0, count) - 1) As Char
                mDecoder.GetChars(data, 0, count, chars, 0)
                Dim lines As String = PartialLine & New String(chars)
                If Not lines Is Nothing Then
                    ' Empty text skips the split; any other text, however short, is split.
                    If lines.Length > 0 Then

                        Dim delimiters(0) As String
                        delimiters(0) = delimiter
                        ' StringSplitOptions.None keeps empty entries, so two delimiters in a row
                        ' raise an empty line. A chunk ending with the delimiter leaves an empty
                        ' PartialLine.
                        Dim parts() As String = lines.Split(delimiters, StringSplitOptions.None)

                        If parts.Length > 0 Then

                            ' No delimiter yet, so the whole text is held and nothing is raised.
                            If parts.Length = 1 Then
                                PartialLine = parts(0)
                                Exit Sub
                            Else
                                PartialLine = parts(parts.Length - 1)
                                ' Drops the trailing fragment just saved in PartialLine, so only
                                ' complete lines are raised.
                                ReDim Preserve parts(parts.Length - 2)
                            End If

                            For Each line As String In parts
                                Try
                                    OnLineRx(line)
                                Catch ex As Exception
                                    Log(LogLevel.Error, "LineRx handler failed, error message: {0}", ex.Message)
                                End Try
                            Next

                        End If

                    End If
                End If
            Catch ex As Exception
                Log(LogLevel.Error, "Failed to parse received data, error message: {0}", ex.Message)
            End Try
        End Sub

        Private disposed As Boolean = False

        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposed Then
                If disposing Then
                End If
            End If
            ' Set unconditionally, so repeated calls leave the object marked disposed.
            Me.disposed = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

    End Class

    ''' <summary>
    ''' Serial port transport. Settings are stored in fields and applied only when Connect opens the
    ''' port.
    ''' </summary>
    Public Class SerialConnection
        Inherits ByteStreamIO

        Private Const SERIAL_INIT_WAIT_MS As Integer = 1000

        Private Const SERIAL_MEASURE_TIME_MS As Integer = 1500

        Private mReceiveBytesThreshold As Integer = 1

        Private mComPort As SerialPort

        Private mComPortStr As String = Nothing

        Private mBaudRate As Integer = 9600

        Private mDataBits As Integer = 8

        Private mParity As Parity = Parity.None

        Private mStopBits As StopBits = StopBits.One

        Private mHandShaking As Handshake = Handshake.None

        ''' <summary>
        ''' Constructor
        ''' </summary>
        ''' <remarks>Pre-initialized with: 9600, None, 8, One</remarks>
        Public Sub New()

        End Sub

        ''' <summary>
        ''' Same as the full constructor with Handshake.None.
        ''' </summary>
        Public Sub New(ByVal ComPort As String, ByVal BaudRate As Integer, ByVal Parity As Parity, ByVal DataBits As Integer, ByVal StopBits As StopBits)
            Me.New(ComPort, BaudRate, Parity, DataBits, StopBits, Handshake.None)
        End Sub

        Public Sub New(ByVal ComPort As String, ByVal BaudRate As Integer, ByVal Parity As Parity, _
                       ByVal DataBits As Integer, ByVal StopBits As StopBits, _
                       ByVal HandShaking As Handshake)
            MyBase.New()

            mComPortStr = ComPort
            mBaudRate = BaudRate
            mParity = Parity
            mDataBits = DataBits
            mStopBits = StopBits
            mHandShaking = HandShaking
        End Sub

        ''' <summary>
        ''' Get/set the number of bytes needed in the serial interface buffer before a com-port interrupt is triggered.
        ''' </summary>
        Public Property ReceiveBytesThreshold() As Integer
            Get
                Return mReceiveBytesThreshold
            End Get
            Set(value As Integer)
                mReceiveBytesThreshold = value
            End Set
        End Property

        ''' <summary>
        ''' Get/set the string parameter COM1-255 opened when Connect() is called.
        ''' </summary>
        Public Property ComPort() As String
            Get
                Return mComPortStr
            End Get
            Set(value As String)
                mComPortStr = value
            End Set
        End Property

        ''' <summary>
        ''' Get/set the baud rate used when ComPort is opened when Connect() is called.
        ''' </summary>
        Public Property BaudRate() As Integer
            Get
                Return mBaudRate
            End Get
            Set(value As Integer)
                mBaudRate = value
            End Set
        End Property

        ''' <summary>
        ''' Get/set the number of data bits used when ComPort is opened when Connect() is called.
        ''' </summary>
        Public Property DataBits() As Integer
            Get
                Return mDataBits
            End Get
            Set(value As Integer)
                mDataBits = value
            End Set
        End Property

        ''' <summary>
        ''' Get/set the parity used when ComPort is opened when Connect() is called.
        ''' </summary>
        Public Property Parity() As Parity
            Get
                Return mParity
            End Get
            Set(value As Parity)
                mParity = value
            End Set
        End Property

        ''' <summary>
        ''' Get/set the stop-bits used when ComPort is opened when Connect() is called.
        ''' </summary>
        Public Property StopBits() As StopBits
            Get
                Return mStopBits
            End Get
            Set(value As StopBits)
                mStopBits = value
            End Set
        End Property

        ''' <summary>
        ''' Get/set the com port handshake used when ComPort is opened when Connect() is called.
        ''' </summary>
        Public Property HandShaking() As Handshake
            Get
                Return mHandShaking
            End Get
            Set(value As Handshake)
                mHandShaking = value
            End Set
        End Property

        ''' <summary>
        ''' Get the value of the serial connection object IsOpen property
        ''' </summary>
        Public Overrides ReadOnly Property IsConnected() As Boolean
            Get
                ' False both before the first Connect and after the port has been closed.
                If mComPort Is Nothing Then
                    Return False
                Else
                    Return mComPort.IsOpen
                End If
            End Get
        End Property

        ''' <summary>
        ''' Open the com port using the ComPort, BaudRate, Parity, DataBits and StopBits parameters. Then register the SerialDataReceived event.
        ''' </summary>
        ''' <returns>True if successful, False if failed.</returns>
        ''' <remarks>Raises an ApplicationException if either ComPort or BaudRate has not been set.</remarks>
        Public Overrides Function Connect() As Boolean

            If String.IsNullOrEmpty(mComPortStr) Then
                Throw New ApplicationException("COM port not set, call Connect first.")
            End If

            ' Nothing compared with an Integer is 0, so this only rejects a baud rate of zero.
            If mBaudRate = Nothing Then
                Throw New ApplicationException("Baud rate not set, call Connect first.")
            End If

            Try
                ' A new SerialPort is built on every Connect using the current field values, after
                ' the previous one is closed. Property changes after connecting take effect only on
                ' the next Connect.
                CloseSerialPort(mComPort)
                mComPort = New SerialPort(mComPortStr, mBaudRate, mParity, mDataBits, mStopBits)
                mComPort.Handshake = mHandShaking
                ' Fixed 1024-byte driver buffers, whatever the baud rate.
                mComPort.WriteBufferSize = 1024
                mComPort.ReadBufferSize = 1024
                ' DataReceived fires once at least this many bytes are waiting. The default of 1
                ' gives an event per arrival.
                mComPort.ReceivedBytesThreshold = mReceiveBytesThreshold

                mComPort.Open()

                ' Register the DataReceived event to handle incoming serial data     
                AddHandler mComPort.DataReceived, AddressOf DataReceivedHandler

                OnConnectionStatusChanged(True)

                Return True

            Catch ex As Exception

                Log(LogLevel.Error, "Failed to connect, error message: {0}", ex.Message)

                Return False

            End Try

        End Function

        ''' <summary>
        ''' Set the com port and open the port
        ''' </summary>
        ''' <param name="ComPort">COM1-255</param>
        ''' <param name="BaudRate">for example: 9600</param>
        ''' <param name="Parity">Parity.None (etc).</param>
        ''' <param name="DataBits">Normally 8</param>
        ''' <param name="StopBits">StopBits.One (etc.)</param>
        ''' <returns>True if successful, False if failed.</returns>
        ''' <remarks>Calls Connect()</remarks>
        Public Overloads Function Connect(ByVal ComPort As String, ByVal BaudRate As Integer, ByVal Parity As Parity, _
                                ByVal DataBits As Integer, ByVal StopBits As StopBits) As Boolean

            ' Uses Handshake.None, replacing any handshake set earlier.
            Return Connect(ComPort, BaudRate, Parity, DataBits, StopBits, Handshake.None)

        End Function

        ''' <summary>
        ''' Set the com port, settings and open the port
        ''' </summary>
        ''' <param name="ComPort">COM1-255</param>
        ''' <param name="BaudRate">for example: 9600</param>
        ''' <param name="Parity">Parity.None (etc).</param>
        ''' <param name="DataBits">Normally 8</param>
        ''' <param name="StopBits">StopBits.One (etc.)</param>
        ''' <param name="HandShaking">One of the Handshake enumeration parameters, see: Handshake.XOnXOff</param>
        ''' <returns>True if successful, False if failed.</returns>
        ''' <remarks>Calls Connect()</remarks>
        Public Overloads Function Connect(ByVal ComPort As String, ByVal BaudRate As Integer, ByVal Parity As Parity, _
                                ByVal DataBits As Integer, ByVal StopBits As StopBits, _
                                ByVal HandShaking As Handshake) As Boolean

            ' Stores the settings first, so they persist even if opening fails.
            mComPortStr = ComPort
            mBaudRate = BaudRate
            mParity = Parity
            mDataBits = DataBits
            mStopBits = StopBits
            mHandShaking = HandShaking

            Return Connect()
        End Function

        ''' <summary>
        ''' Close the serial com port
        ''' </summary>
        Public Overrides Sub Disconnect()
            Try

                ' Raised before the port is closed, so handlers still see IsConnected as True
                ' while this event runs.
                OnConnectionStatusChanged(False)

                CloseSerialPort(mComPort)
            Catch ex As Exception
                Log(LogLevel.Error, "Failed to disconnect, error message: {0}", ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Write the specified amount of bytes to the COM port
        ''' </summary>
        ''' <param name="Buffer">Buffer of bytes to write to the serial port</param>
        ''' <param name="Size">Number of bytes from the buffer to write.</param>
        ''' <returns>True if successful, false if failed</returns>
        ''' <remarks>May raise an exception e.g. if there's a write timeout.</remarks>
        Public Overrides Function Send(ByVal Buffer() As Byte, ByVal Size As Integer) As Boolean

            Try
                ' If Connect never succeeded or the port is not open, the resulting exception is
                ' logged and False is returned rather than thrown.
                FlushSerialBuffers(mComPort)

                mComPort.BaseStream.Flush()
                mComPort.Write(Buffer, 0, Size)

                Return True
            Catch ex As Exception
                Log(LogLevel.Error, "Failed to send data to com port, error message: {0}", ex.Message)
                Return False
            End Try

        End Function

        Private Sub CloseSerialPort(ByVal Port As SerialPort)
            If Port Is Nothing Then Return
            RemoveHandler Port.DataReceived, AddressOf DataReceivedHandler
            Port.Close()
        End Sub

        Private Sub FlushSerialBuffers(ByVal Port As SerialPort)
            Port.DiscardInBuffer()
            Port.DiscardOutBuffer()
        End Sub

        ''' <summary>
        ''' DataReceivedHandler handles the asynchronous reading of data from the serial port.
        ''' </summary>
        ''' <param name="sender">The serial port raising the event.</param>
        ''' <param name="e">The event data.</param>
        Private Sub DataReceivedHandler(ByVal sender As Object, ByVal e As SerialDataReceivedEventArgs)
            Try
                Dim bytesToRead As Integer = mComPort.BytesToRead
                If bytesToRead > 0 Then

                    Dim buffer(bytesToRead - 1) As Byte

                    Dim bytesRead As Integer = mComPort.Read(buffer, 0, bytesToRead)

                    OnDataRx(buffer, bytesRead)

                End If

            Catch ex As Exception
                Log(LogLevel.Error, "Failed to read data from com port, error message: {0}", ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' The dispose method, will dispose me
        ''' </summary>
        ''' <param name="disposing">True when called from Dispose().</param>
        Protected Overrides Sub Dispose(disposing As Boolean)

            ' Base disposal runs first and only sets its flag. The port is disposed here only when
            ' called through Dispose().
            MyBase.Dispose(disposing)

            ' If this is a call to Dispose, dispose all managed resources.
            If disposing Then
                ' Dispose managed resources.
                If Not mComPort Is Nothing Then
                    mComPort.Dispose()
                End If
            End If

        End Sub

    End Class

End Namespace
