' Converts byte representations: it reinterprets a byte as a signed byte, and parses hex text two
' digits at a time into arrays, padding odd-length text on the left.
Namespace Utility
Public Module Misc
	''' <summary>
	''' Two's-complement reinterpretation: 200 becomes -256 + 200 = -56, and values below 128 are
	''' unchanged.
	''' </summary>
	Public Function ByteToSByte(ByVal b As Byte) As SByte
		If b < 128 Then
			Return CType(b, SByte)
		Else
			Return CType(-256 + b, SByte)
		End If
	End Function

	Public Function HexStringToByteArray(ByVal HexString As String) As Byte()
		Dim Result As Byte()
		If HexString Is Nothing Then
			Return Nothing
		ElseIf HexString.Length = 0 Then
			Return New Byte() {}
		Else
			' Odd lengths round up, so "ABC" gives two pairs, is padded to "0ABC", and parses to
			' 0A and BC; any bad pair raises FormatException.
			Dim PairCount As Integer = (HexString.Length + 1) \ 2
			HexString = HexString.PadLeft(PairCount * 2, "0"c)

			ReDim Result(0 To PairCount - 1)
			Try
				For i As Integer = 0 To Result.Length - 1
					Result(i) = Byte.Parse(HexString.Substring(i * 2, 2), Globalization.NumberStyles.HexNumber)
				Next
			Catch ex As Exception
				Throw New FormatException("Invalid hexadecimal sequence.")
			End Try
		End If
		Return Result
	End Function

	Public Function HexStringToUInt16Array(HexString As String) As UInt16()
		Dim Result As UInt16()
		If HexString Is Nothing Then
			Return Nothing
		ElseIf HexString.Length = 0 Then
			Return New UInt16() {}
		Else
			' Each element still comes from two digits, so values stay between 0 and 255; for
			' example, "1FF" gives 1 and 255.
			Dim PairCount As Integer = (HexString.Length + 1) \ 2
			HexString = HexString.PadLeft(PairCount * 2, "0"c)

			ReDim Result(0 To PairCount - 1)
			Try
				For i As Integer = 0 To Result.Length - 1
					Result(i) = UInt16.Parse(HexString.Substring(i * 2, 2), Globalization.NumberStyles.HexNumber)
				Next
			Catch ex As Exception
				Throw New FormatException("Invalid hexadecimal sequence.")
			End Try
		End If
		Return Result
	End Function
End Module
End Namespace
