' Stands in for an RFID reader (a device) for this program's runs and tests: the stand-in's own
' big-endian LLRP 1.0.1 writer and reader helpers (it shares no code with the program's LLRP classes).
Public Class LlrpWriter
    Public Const IMPINJ As Long = 25882
    Private ReadOnly mBuf As New List(Of Byte)
    Private ReadOnly mOpen As New Stack(Of Integer)

    Public Function U8(v As Integer) As LlrpWriter
        mBuf.Add(CByte(v And &HFF))
        Return Me
    End Function
    Public Function U16(v As Integer) As LlrpWriter
        Return U8(v >> 8).U8(v)
    End Function
    Public Function U32(v As Long) As LlrpWriter
        Return U16(CInt((v >> 16) And &HFFFF)).U16(CInt(v And &HFFFF))
    End Function
    Public Function U64(v As Long) As LlrpWriter
        Return U32((v >> 32) And &HFFFFFFFFL).U32(v And &HFFFFFFFFL)
    End Function
    Public Function Bytes(b As IEnumerable(Of Byte)) As LlrpWriter
        mBuf.AddRange(b)
        Return Me
    End Function
    ' u16v: a word count, then the words
    Public Function Words(w As IList(Of Integer)) As LlrpWriter
        U16(w.Count)
        For Each x In w : U16(x) : Next
        Return Me
    End Function
    Public Function Utf8v(s As String) As LlrpWriter
        Dim b = Encoding.UTF8.GetBytes(s)
        Return U16(b.Length).Bytes(b)
    End Function
    ' TV parameter: 1 | type(7), then a fixed-length value
    Public Function Tv(type As Integer) As LlrpWriter
        Return U8(&H80 Or type)
    End Function
    ' TLV parameter: rsvd(6) | type(10), length (filled in by Done), fields, sub-parameters
    Public Function Tlv(type As Integer) As LlrpWriter
        mOpen.Push(mBuf.Count)
        Return U16(type).U16(0)
    End Function
    Public Function Custom(subtype As Long) As LlrpWriter
        Return Tlv(1023).U32(IMPINJ).U32(subtype)
    End Function
    Public Function Done() As LlrpWriter
        Dim p = mOpen.Pop(), n = mBuf.Count - p
        mBuf(p + 2) = CByte(n >> 8)
        mBuf(p + 3) = CByte(n And &HFF)
        Return Me
    End Function
    Public Function Status(code As Integer, Optional text As String = "") As LlrpWriter
        Return Tlv(287).U16(code).Utf8v(text).Done()
    End Function
    Public Function ToArray() As Byte()
        Return mBuf.ToArray()
    End Function
    ' Message header: rsvd(3) | version 1 (3) | type(10), u32 length (header included), u32 message id
    Public Function ToMessage(type As Integer, id As Long) As Byte()
        Return New LlrpWriter().U16((1 << 10) Or type).U32(10 + mBuf.Count).U32(id).Bytes(mBuf).ToArray()
    End Function
End Class

Public Module Be
    Public Function U16(b() As Byte, p As Integer) As Integer
        Return (CInt(b(p)) << 8) Or b(p + 1)
    End Function
    Public Function U32(b() As Byte, p As Integer) As Long
        Return (CLng(U16(b, p)) << 16) Or U16(b, p + 2)
    End Function
    Public Function ToHex(b As IEnumerable(Of Byte)) As String
        Return String.Concat(b.Select(Function(x) x.ToString("X2")))
    End Function
    Public Function FromHex(s As String) As Byte()
        If s.Length Mod 2 <> 0 Then Throw New FormatException("odd hex length: " & s)
        Return Enumerable.Range(0, s.Length \ 2).Select(Function(i) Convert.ToByte(s.Substring(2 * i, 2), 16)).ToArray()
    End Function
    ' Gen2 CRC-16 (polynomial 1021, preset FFFF, result inverted), as a tag stores it over PC + EPC
    Public Function Crc16(data As IEnumerable(Of Byte)) As Integer
        Dim crc = &HFFFF
        For Each d In data
            crc = crc Xor (CInt(d) << 8)
            For i = 1 To 8
                crc = If((crc And &H8000) <> 0, (crc << 1) Xor &H1021, crc << 1) And &HFFFF
            Next
        Next
        Return (Not crc) And &HFFFF
    End Function
End Module
