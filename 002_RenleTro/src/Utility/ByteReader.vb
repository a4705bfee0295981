' Reads binary data from an in-memory byte array, decoding multi-byte integers in a byte order
' chosen per instance: big-endian unless the constructor says otherwise. Each integer read takes
' its raw bytes from the base BinaryReader, passes them through EndianModify, which reverses them
' when the data is big-endian, and decodes them with BitConverter. The peek methods save and
' restore the stream position around a normal read. The array and list helpers repeat the
' single-value reads, so all of them follow the current IsLittleEndian setting.
Imports System.IO
Imports System.Text

Namespace Utility
Public Class ByteReader
    Inherits BinaryReader


#Region "Properties"

    ''' <summary>
    ''' Checked on every integer decode, so changing it through IsLittleEndian mid-stream affects
    ''' only the values read afterwards.
    ''' </summary>
    Protected mIsLittleEndian As Boolean

    Public Property IsLittleEndian() As Boolean
        Get
            Return Me.mIsLittleEndian
        End Get
        Set(ByVal aValue As Boolean)
            Me.mIsLittleEndian = aValue
        End Set
    End Property

    ''' <summary>
    ''' True once every byte has been consumed, so callers can loop on this instead of catching
    ''' end-of-stream errors.
    ''' </summary>
    Public ReadOnly Property EndOfData() As Boolean
        Get
            Return Me.BaseStream.Position = Me.BaseStream.Length
        End Get
    End Property

    Public ReadOnly Property Position() As Long
        Get
            Return BaseStream.Position
        End Get
    End Property

    Public ReadOnly Property Length() As Long
        Get
            Return BaseStream.Length
        End Get
    End Property

    ''' <summary>
    ''' Example: 10 bytes with position 6 leaves 4 bytes for further reads, and the value is zero
    ''' exactly when EndOfData is true.
    ''' </summary>
    Public ReadOnly Property BytesRemaining As Long
        Get
            Return BaseStream.Length - BaseStream.Position
        End Get
    End Property

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Defaults to big-endian, so integer reads reverse their bytes unless IsLittleEndian is set
    ''' later.
    ''' </summary>
    Public Sub New(ByVal Data As Byte())
        MyBase.New(New MemoryStream(Data))
        mIsLittleEndian = False
    End Sub

    Public Sub New(ByVal Data As Byte(), ByVal IsLittleEndian As Boolean)
        MyBase.New(New MemoryStream(Data))
        mIsLittleEndian = IsLittleEndian
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Reads through MyBase and then puts the position back, so the next read sees the same byte
    ''' again.
    ''' </summary>
    Public Overridable Function PeekByte() As Byte
        Dim Position As Long = BaseStream.Position
        Dim Value As Byte = MyBase.ReadByte()
        BaseStream.Position = Position
        Return Value
    End Function

    ''' <summary>
    ''' Goes through the overridden ReadUInt16, so the peeked value follows the current byte order,
    ''' and the position is restored to where it was before the two bytes were consumed.
    ''' </summary>
    Public Overridable Function PeekUInt16() As UInt16
        Dim Position As Long = BaseStream.Position
        Dim Value As UInt16 = ReadUInt16()
        BaseStream.Position = Position
        Return Value
    End Function

    Public Overridable Function PeekUInt32() As UInt32
        Dim Position As Long = BaseStream.Position
        Dim Value As UInt32 = ReadUInt32()
        BaseStream.Position = Position
        Return Value
    End Function

    ''' <summary>
    ''' Reads up to Count raw bytes and decodes them, using UTF-8 when no encoding is given. Near
    ''' the end of the stream ReadBytes returns fewer bytes, and only those are decoded. Because
    ''' Count is UInt16, a single call reads at most 65535 bytes.
    ''' </summary>
    Public Overloads Function ReadString(ByVal Count As UInt16, Optional ByVal Encoding As Encoding = Nothing) As String
        If Encoding Is Nothing Then Encoding = System.Text.Encoding.UTF8
        Dim MyBytes() As Byte = MyBase.ReadBytes(Count)
        Return Encoding.GetString(MyBytes, 0, MyBytes.Length)
    End Function

#Region "Overridden BinaryReader Methods"

    Public Overrides Function ReadDecimal() As Decimal
        Throw New NotImplementedException
    End Function

    Public Overrides Function ReadDouble() As Double
        Throw New NotImplementedException
    End Function

    ''' <summary>
    ''' Each integer override follows the same pattern: take exactly the type's width in bytes, fix
    ''' their order, then decode with BitConverter.
    ''' </summary>
    Public Overrides Function ReadInt16() As Short
        Dim MyBytes() As Byte = MyBase.ReadBytes(2)
        EndianModify(MyBytes)
        Return BitConverter.ToInt16(MyBytes, 0)
    End Function

    Public Overrides Function ReadInt32() As Integer
        Dim MyBytes() As Byte = MyBase.ReadBytes(4)
        EndianModify(MyBytes)
        Return BitConverter.ToInt32(MyBytes, 0)
    End Function

    Public Overrides Function ReadInt64() As Long
        Dim MyBytes() As Byte = MyBase.ReadBytes(8)
        EndianModify(MyBytes)
        Return BitConverter.ToInt64(MyBytes, 0)
    End Function

    Public Overrides Function ReadSingle() As Single
        Throw New NotImplementedException
    End Function

    Public Overrides Function ReadString() As String
        Throw New NotImplementedException
    End Function

    ''' <summary>
    ''' Example: bytes 01 02 read big-endian are reversed to 02 01, which BitConverter on a
    ''' little-endian host decodes as 0x0102, or 258. Read little-endian they stay 01 02 and give
    ''' 513.
    ''' </summary>
    Public Overrides Function ReadUInt16() As UShort
        Dim MyBytes() As Byte = MyBase.ReadBytes(2)
        EndianModify(MyBytes)
        Return BitConverter.ToUInt16(MyBytes, 0)
    End Function

    Public Overrides Function ReadUInt32() As UInteger
        Dim MyBytes() As Byte = MyBase.ReadBytes(4)
        EndianModify(MyBytes)
        Return BitConverter.ToUInt32(MyBytes, 0)
    End Function

    Public Overrides Function ReadUInt64() As ULong
        Dim MyBytes() As Byte = MyBase.ReadBytes(8)
        EndianModify(MyBytes)
        Return BitConverter.ToUInt64(MyBytes, 0)
    End Function

#End Region

#Region "Arrays"

    ''' <summary>
    ''' A count of zero declares an upper bound of -1, which gives an empty array and skips the
    ''' loop. Unlike the list helpers, the array is sized up front.
    ''' </summary>
    Public Function ReadInt16Array(ByVal count As Integer) As Int16()
        Dim ThisArray(count - 1) As Int16
        For i As Integer = 0 To count - 1
            ThisArray(i) = ReadInt16()
        Next
        Return ThisArray
    End Function
    Public Function ReadInt32Array(ByVal count As Integer) As Int32()
        Dim ThisArray(count - 1) As Int32
        For i As Integer = 0 To count - 1
            ThisArray(i) = ReadInt32()
        Next
        Return ThisArray
    End Function
    Public Function ReadInt64Array(ByVal count As Integer) As Int64()
        Dim ThisArray(count - 1) As Int64
        For i As Integer = 0 To count - 1
            ThisArray(i) = ReadInt64()
        Next
        Return ThisArray
    End Function
    Public Function ReadUInt16Array(ByVal count As Integer) As UInt16()
        Dim ThisArray(count - 1) As UInt16
        For i As Integer = 0 To count - 1
            ThisArray(i) = ReadUInt16()
        Next
        Return ThisArray
    End Function
    Public Function ReadUInt32Array(ByVal count As Integer) As UInt32()
        Dim ThisArray(count - 1) As UInt32
        For i As Integer = 0 To count - 1
            ThisArray(i) = ReadUInt32()
        Next
        Return ThisArray
    End Function
    Public Function ReadUInt64Array(ByVal count As Integer) As UInt64()
        Dim ThisArray(count - 1) As UInt64
        For i As Integer = 0 To count - 1
            ThisArray(i) = ReadUInt64()
        Next
        Return ThisArray
    End Function

#End Region

#Region "Lists"

    ''' <summary>
    ''' ReadChar is not overridden, so characters are decoded by BinaryReader's own encoding and the
    ''' byte-order setting does not apply.
    ''' </summary>
    Public Function ReadCharList(ByVal count As Integer) As List(Of Char)
        Dim ThisList As New List(Of Char)
        For i As Integer = 0 To count - 1
            ThisList.Add(ReadChar())
        Next
        Return ThisList
    End Function
    Public Function ReadInt16List(ByVal count As Integer) As List(Of Int16)
        Dim ThisList As New List(Of Int16)
        For i As Integer = 0 To count - 1
            ThisList.Add(ReadInt16())
        Next
        Return ThisList
    End Function
    Public Function ReadInt32List(ByVal count As Integer) As List(Of Int32)
        Dim ThisList As New List(Of Int32)
        For i As Integer = 0 To count - 1
            ThisList.Add(ReadInt32())
        Next
        Return ThisList
    End Function
    Public Function ReadInt64List(ByVal count As Integer) As List(Of Int64)
        Dim ThisList As New List(Of Int64)
        For i As Integer = 0 To count - 1
            ThisList.Add(ReadInt64())
        Next
        Return ThisList
    End Function
    ''' <summary>
    ''' Single bytes have no byte order, so no reversal happens here.
    ''' </summary>
    Public Function ReadByteList(ByVal count As Integer) As List(Of Byte)
        Dim ThisList As New List(Of Byte)
        For i As Integer = 0 To count - 1
            ThisList.Add(ReadByte())
        Next
        Return ThisList
    End Function
    Public Function ReadUInt16List(ByVal count As Integer) As List(Of UInt16)
        Dim ThisList As New List(Of UInt16)
        For i As Integer = 0 To count - 1
            ThisList.Add(ReadUInt16())
        Next
        Return ThisList
    End Function
    Public Function ReadUInt32List(ByVal count As Integer) As List(Of UInt32)
        Dim ThisList As New List(Of UInt32)
        For i As Integer = 0 To count - 1
            ThisList.Add(ReadUInt32())
        Next
        Return ThisList
    End Function
    Public Function ReadUInt64List(ByVal count As Integer) As List(Of UInt64)
        Dim ThisList As New List(Of UInt64)
        For i As Integer = 0 To count - 1
            ThisList.Add(ReadUInt64())
        Next
        Return ThisList
    End Function

#End Region

#Region "Helper Methods"

    ''' <summary>
    ''' Reverses the array in place, which is why callers pass the same array straight to
    ''' BitConverter afterwards. For big-endian data this puts the least significant byte first.
    ''' </summary>
    Private Sub EndianModify(ByVal data() As Byte)
        If Not IsLittleEndian Then
            Array.Reverse(data)
        End If
    End Sub

#End Region

#End Region

End Class
End Namespace
