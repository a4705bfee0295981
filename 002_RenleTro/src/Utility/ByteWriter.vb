' Serializes values into an in-memory stream, writing multi-byte integers in a byte order that is
' chosen per writer and can be changed between writes. Each integer overload gets its bytes from
' BitConverter, passes them through SwapIfBigEndian, and hands them to the base writer. The array
' and list overloads loop over the single-value ones. Decimal, Double and Single values raise
' NotSupportedException, and Data copies out the stream's contents.
Namespace Utility
Public Class ByteWriter
	Inherits IO.BinaryWriter

	''' <summary>
	''' Read by SwapIfBigEndian on every integer write, so a change affects only later writes.
	''' </summary>
	Protected mIsLittleEndian As Boolean

	Public Sub New()
		MyBase.New(New IO.MemoryStream)
		mIsLittleEndian = True
	End Sub

	Public Sub New(ByVal IsLittleEndian As Boolean)
		MyBase.New(New IO.MemoryStream)
		mIsLittleEndian = IsLittleEndian
	End Sub

	''' <summary>
	''' Wraps the given array in a fixed-size stream, so writes overwrite it in place from index 0
	''' and writing past its end throws NotSupportedException.
	''' </summary>
	Public Sub New(ByVal Data() As Byte)
		MyBase.New(New IO.MemoryStream(Data))
		mIsLittleEndian = True
	End Sub

	Public Sub New(ByVal Data() As Byte, ByVal IsLittleEndian As Boolean)
		MyBase.New(New IO.MemoryStream(Data))
		mIsLittleEndian = IsLittleEndian
	End Sub

	Public Property IsLittleEndian As Boolean
		Get
			Return mIsLittleEndian
		End Get
		Set(value As Boolean)
			mIsLittleEndian = value
		End Set
	End Property

	''' <summary>
	''' ToArray copies the whole stream whatever the current position, so a writer built over an
	''' array returns all of that array's bytes, written or not.
	''' </summary>
	Public ReadOnly Property Data() As Byte()
		Get
			Return DirectCast(MyBase.BaseStream, IO.MemoryStream).ToArray
		End Get
	End Property

	Public Overrides Sub Write(value As Boolean)
		MyBase.Write(value)
	End Sub

	Public Overrides Sub Write(value As Byte)
		MyBase.Write(value)
	End Sub

	Public Overrides Sub Write(buffer() As Byte)
		MyBase.Write(buffer)
	End Sub

	Public Overrides Sub Write(buffer() As Byte, index As Integer, count As Integer)
		MyBase.Write(buffer, index, count)
	End Sub

	''' <summary>
	''' Characters go through the base writer's text encoding and are never byte-swapped.
	''' </summary>
	Public Overrides Sub Write(ch As Char)
		MyBase.Write(ch)
	End Sub

	Public Overrides Sub Write(chars() As Char)
		MyBase.Write(chars)
	End Sub

	Public Overrides Sub Write(chars() As Char, index As Integer, count As Integer)
		MyBase.Write(chars, index, count)
	End Sub

	Public Overrides Sub Write(value As Decimal)
		Throw New System.NotSupportedException
	End Sub

	Public Overrides Sub Write(value As Double)
		Throw New System.NotSupportedException
	End Sub

	''' <summary>
	''' On a little-endian host, 16909060 (hex 01020304) gives 04 03 02 01, which the big-endian
	''' setting reverses to 01 02 03 04.
	''' </summary>
	Public Overrides Sub Write(value As Integer)
		Dim b() As Byte = BitConverter.GetBytes(value)
		SwapIfBigEndian(b)
		MyBase.Write(b)
	End Sub

	Public Overrides Sub Write(value As Long)
		Dim b() As Byte = BitConverter.GetBytes(value)
		SwapIfBigEndian(b)
		MyBase.Write(b)
	End Sub

	Public Overrides Sub Write(value As SByte)
		MyBase.Write(value)
	End Sub

	Public Overrides Sub Write(value As Short)
		Dim b() As Byte = BitConverter.GetBytes(value)
		SwapIfBigEndian(b)
		MyBase.Write(b)
	End Sub

	Public Overrides Sub Write(value As Single)
		Throw New System.NotSupportedException
	End Sub

	''' <summary>
	''' Writes only the encoded bytes with no length prefix, so a reader must learn the length some
	''' other way; UTF-8 is used when no encoding is passed.
	''' </summary>
	Public Overloads Sub Write(ByVal value As String, Optional Encoding As Text.Encoding = Nothing)
		If Encoding Is Nothing Then
			Encoding = Text.Encoding.UTF8
		End If
		Write(Encoding.GetBytes(value))
	End Sub

	Public Overrides Sub Write(value As UInteger)
		Dim b() As Byte = BitConverter.GetBytes(value)
		SwapIfBigEndian(b)
		MyBase.Write(b)
	End Sub

	Public Overrides Sub Write(value As ULong)
		Dim b() As Byte = BitConverter.GetBytes(value)
		SwapIfBigEndian(b)
		MyBase.Write(b)
	End Sub

	Public Overrides Sub Write(value As UShort)
		Dim b() As Byte = BitConverter.GetBytes(value)
		SwapIfBigEndian(b)
		MyBase.Write(b)
	End Sub

	''' <summary>
	''' Each element follows the current byte order, and an empty array writes nothing.
	''' </summary>
	Public Overloads Sub Write(ByVal values() As Short)
		For Each v As Short In values
			Write(v)
		Next
	End Sub

	Public Overloads Sub Write(ByVal values() As Integer)
		For Each v As Integer In values
			Write(v)
		Next
	End Sub

	Public Overloads Sub Write(ByVal values() As Long)
		For Each v As Long In values
			Write(v)
		Next
	End Sub

	Public Overloads Sub Write(ByVal values() As UShort)
		For Each v As UShort In values
			Write(v)
		Next
	End Sub

	Public Overloads Sub Write(ByVal values() As UInteger)
		For Each v As UInteger In values
			Write(v)
		Next
	End Sub

	Public Overloads Sub Write(ByVal values() As ULong)
		For Each v As ULong In values
			Write(v)
		Next
	End Sub

	''' <summary>
	''' Byte lists are written raw, while the other list overloads reach the array overloads and so
	''' keep the byte order.
	''' </summary>
	Public Overloads Sub Write(values As List(Of Byte))
		Write(values.ToArray)
	End Sub

	Public Overloads Sub Write(values As List(Of UShort))
		Write(values.ToArray)
	End Sub

	Public Overloads Sub Write(values As List(Of UInteger))
		Write(values.ToArray)
	End Sub

	Public Overloads Sub Write(values As List(Of ULong))
		Write(values.ToArray)
	End Sub

	Private Sub SwapIfBigEndian(ByVal b() As Byte)
		If Not mIsLittleEndian Then
			Array.Reverse(b)
		End If
	End Sub
End Class
End Namespace
