' Stands in for an RFID reader (a device) for this program's runs and tests: an LLRP 1.0.1 reader with
' Impinj's extensions, listening on 127.0.0.1, that reports the tags given on its command line.
Public Class SimTag
    Public Epc As Byte()
    Public Antenna As Integer
    Public Rssi As Integer
    Public Tid As New List(Of Integer)
    Public Pc As Integer
    Public Crc As Integer

    ' EPC:ANT:RSSI[:TID[:PC]], all hex except the antenna and the RSSI (dBm)
    Public Sub New(spec As String)
        Dim f = spec.Trim().Split(":"c)
        If f.Length < 3 Then Throw New FormatException("tag needs EPC:ANT:RSSI[:TID[:PC]]: " & spec)
        Epc = FromHex(f(0))
        If Epc.Length = 0 OrElse Epc.Length Mod 2 <> 0 Then Throw New FormatException("EPC must be whole 16-bit words: " & f(0))
        Antenna = Integer.Parse(f(1))
        Rssi = Integer.Parse(f(2))
        If f.Length > 3 Then
            Dim t = FromHex(f(3))
            For i = 0 To t.Length - 2 Step 2 : Tid.Add(U16(t, i)) : Next
        End If
        Pc = If(f.Length > 4, Convert.ToInt32(f(4), 16), (Epc.Length \ 2) << 11)
        Crc = Crc16({CByte(Pc >> 8), CByte(Pc And &HFF)}.Concat(Epc))
    End Sub

    ' Gen2 memory banks as words: 0 Reserved (kill and access passwords, both 0), 1 EPC (CRC, PC, EPC), 2 TID, 3 User
    Public Function Bank(mb As Integer) As List(Of Integer)
        Select Case mb
            Case 0 : Return New List(Of Integer)({0, 0, 0, 0})
            Case 1
                Dim l As New List(Of Integer)({Crc, Pc})
                For i = 0 To Epc.Length - 2 Step 2 : l.Add(U16(Epc, i)) : Next
                Return l
            Case 2 : Return New List(Of Integer)(Tid)
            Case Else : Return New List(Of Integer)()
        End Select
    End Function
End Class

Public Class ReaderSettings
    Public Port As Integer = 5084
    Public Serial As String = "370-17-01-0001"
    Public Mac As Byte()
    Public Antennas As Integer = 4
    Public HubConnected As Integer()
    Public HubFault As Integer() = {0, 0, 0, 0}
    Public Tags As New List(Of SimTag)
    Public IntervalMs As Integer = 300
    Public Refuse As String = ""
    Public DropSeconds As Integer
    Public DropAfterReport As Boolean
    ''' <summary>
    ''' No option sets this, so ImpinjReaderTemperature always reports 32 in this stub, whatever a
    ''' reader would measure.
    ''' </summary>
    Public Temperature As Integer = 32

    ' Antennas 1-8 hang on hub 1, 9-16 on hub 2 ... when the reader reports 32; otherwise all are connected.
    Public Function Connected(antenna As Integer) As Boolean
        If antenna < 1 OrElse antenna > Antennas Then Return False
        Return Antennas <> 32 OrElse HubConnected((antenna - 1) \ 8) = 2
    End Function
End Class

Public Module Program
    Private Const USAGE As String =
"Usage: mono LlrpReader.exe [options]   (an LLRP reader stand-in on 127.0.0.1)
  --port N               TCP port (default 5084)
  --serial S             serial number in ImpinjDetailedVersion (default 370-17-01-0001)
  --mac HEX12            6-byte reader ID in Identification (default 001625 + last 6 digits of the serial)
  --antennas N           antennas reported and read (default 4; 32 = 4 hubs of 8)
  --hubs C[/F],...       hubs 1-4 in order: Connected 0 Unknown, 1 Disconnected, 2 Connected,
                         optional /Fault 0-8 (default 2,2,2,2 with 32 antennas, else 1,1,1,1)
  --tag EPC:ANT:RSSI[:TID[:PC]]
                         a tag in the field: hex EPC (whole words; 96 bits go out as EPC-96, others
                         as EPCData), antenna, peak RSSI in dBm, hex TID words, hex PC word
                         (default: EPC word count << 11); repeatable
  --tags FILE            tags, one per line in the --tag form (# starts a comment)
  --interval MS          every tag is reported again each MS while an ROSpec runs (default 300)
  --refuse add|enable    answer ADD_ROSPEC or ENABLE_ROSPEC with LLRPStatus 100 M_ParameterError
  --drop SECS|report     close the first connection SECS seconds after accepting it, or right after
                         its first RO_ACCESS_REPORT (later connections stay up)"

    Public Function Main(args() As String) As Integer
        Dim s As New ReaderSettings()
        Try
            For i = 0 To args.Length - 1
                Dim a = args(i), v = If(i + 1 < args.Length, args(i + 1), "")
                If a = "-h" OrElse a = "--help" Then Console.WriteLine(USAGE) : Return 0
                If Not a.StartsWith("--") OrElse i + 1 >= args.Length Then Throw New ArgumentException("bad argument: " & a)
                i += 1
                Select Case a
                    Case "--port" : s.Port = Integer.Parse(v)
                    Case "--serial" : s.Serial = v
                    Case "--mac" : s.Mac = FromHex(v)
                    Case "--antennas" : s.Antennas = Integer.Parse(v)
                    Case "--hubs"
                        Dim h = v.Split(","c)
                        s.HubConnected = {1, 1, 1, 1}
                        For j = 0 To Math.Min(h.Length, 4) - 1
                            Dim p = h(j).Split("/"c)
                            s.HubConnected(j) = Integer.Parse(p(0))
                            If p.Length > 1 Then s.HubFault(j) = Integer.Parse(p(1))
                        Next
                    Case "--tag" : s.Tags.Add(New SimTag(v))
                    Case "--tags"
                        For Each l In File.ReadAllLines(v).Select(Function(x) x.Split("#"c)(0).Trim()).Where(Function(x) x <> "")
                            s.Tags.Add(New SimTag(l))
                        Next
                    Case "--interval" : s.IntervalMs = Integer.Parse(v)
                    Case "--refuse"
                        If v <> "add" AndAlso v <> "enable" Then Throw New ArgumentException("--refuse takes add or enable")
                        s.Refuse = v
                    Case "--drop"
                        If v = "report" Then s.DropAfterReport = True Else s.DropSeconds = Integer.Parse(v)
                    Case Else : Throw New ArgumentException("unknown option: " & a)
                End Select
            Next
            If s.Antennas < 1 OrElse s.IntervalMs < 1 Then Throw New ArgumentException("--antennas and --interval must be positive")
            If s.Mac Is Nothing Then
                Dim d = New String(s.Serial.Where(AddressOf Char.IsDigit).ToArray()).PadLeft(6, "0"c)
                s.Mac = FromHex("001625" & d.Substring(d.Length - 6))
            End If
            If s.Mac.Length <> 6 Then Throw New ArgumentException("--mac needs 6 bytes")
            If s.HubConnected Is Nothing Then s.HubConnected = If(s.Antennas = 32, {2, 2, 2, 2}, {1, 1, 1, 1})
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Console.Error.WriteLine(USAGE)
            Return 2
        End Try

        Dim listener As New TcpListener(IPAddress.Loopback, s.Port)
        listener.Start()
        Console.WriteLine("listening on 127.0.0.1:" & s.Port & " (serial " & s.Serial & ", " & s.Antennas & " antennas, " & s.Tags.Count & " tags)")
        Dim n = 0
        Do
            Dim c = listener.AcceptTcpClient()
            n += 1
            Console.WriteLine("connection " & n & " from " & c.Client.RemoteEndPoint.ToString())
            ' Sessions run one after another on this thread, so a second client waits in the
            ' listen backlog until the first session ends and then gets a Success
            ' ConnectionAttemptEvent; an LLRP reader instead answers such a client at once with a
            ' failed ConnectionAttemptEvent.
            Call New ReaderSession(s, c, n = 1).Run()
            Console.WriteLine("connection " & n & " closed")
        Loop
    End Function
End Module
