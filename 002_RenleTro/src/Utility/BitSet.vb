' Stores a fixed number of bits packed into a byte array, bit n living in byte n \ 8 under mask 1
' << (n Mod 8), so byte 0 holds the lowest bits. Constructors build the array from a bit count,
' another set, raw bytes or a hex string. Single-bit methods, range helpers and shifts then edit
' it in place, while the shift operators work on a copy. Whole-set operations keep the unused high
' bits of the last byte at zero, so counts, strings and comparisons see only real bits.
Namespace Utility
    Public Class BitSet
        Implements ICloneable, IComparable, IEquatable(Of BitSet)
        ''' <summary>
        ''' Logical size in bits; every per-bit method throws for an index at or above it.
        ''' </summary>
        Dim TotalBits As Integer
        ''' <summary>
        ''' Packed storage of (TotalBits + 7) \ 8 bytes, lowest-order byte first.
        ''' </summary>
        Dim BitData() As Byte

        Sub New(NumBits As Integer)
            TotalBits = NumBits
            ' Rounds up to whole bytes: 12 bits gives (12 + 7) \ 8 = 2 bytes, and the top 4 bits
            ' of byte 1 are padding.
            Dim NumBytes As Integer = ((NumBits + 7) \ 8)
            ReDim BitData((NumBytes - 1))
            Reset()
        End Sub

        ''' <summary>
        ''' Deep copy, so later edits to either set leave the other alone; Clone and both shift
        ''' operators rely on this.
        ''' </summary>
        Public Sub New(BitSet As BitSet)
            TotalBits = BitSet.TotalBits
            ReDim BitData(BitSet.BitData.Length - 1)
            Array.Copy(BitSet.BitData, BitData, BitSet.BitData.Length)
        End Sub
        ''' <summary>
        ''' Each byte counts as eight bits, and ByteArray(0) becomes bits 0 to 7.
        ''' </summary>
        Public Sub New(ByteArray() As Byte)
            TotalBits = ByteArray.Length * 8
            ReDim BitData(ByteArray.Length - 1)
            Array.Copy(ByteArray, BitData, ByteArray.Length)
        End Sub
        Public Sub New(HexString As String)
            ' Size is taken before any padding, so each hex digit gives four bits.
            TotalBits = HexString.Length * 4

            ' An odd digit count gets a leading zero so the digits pair into bytes: "1A3" has 12
            ' bits and becomes "01A3", parsed as 01 and A3.
            If HexString.Length Mod 2 = 1 Then
                HexString = "0" & HexString
            End If
            ReDim BitData(HexString.Length \ 2 - 1)

            For i = 0 To HexString.Length \ 2 - 1
                Try
                    ' Any parse failure, such as a non-hex character, comes out as an
                    ' ArithmeticException rather than the parser's own exception.
                    BitData(i) = Byte.Parse(HexString.Substring(i * 2, 2), System.Globalization.NumberStyles.HexNumber)
                Catch ex As Exception
                    Throw New ArithmeticException("Could not parse string")
                End Try
            Next
            ' The string is written highest byte first, so reversing puts its last pair in byte 0:
            ' "01A3" ends as {A3, 01}, the order GetHexString prints back.
            Array.Reverse(BitData)
        End Sub

        ReadOnly Property Any As Boolean
            Get
                For Each B In BitData
                    ' A nonzero byte converts to True, so one set bit anywhere is enough.
                    If B Then Return True
                Next
                Return False
            End Get
        End Property

        ReadOnly Property None As Boolean
            Get
                For Each B In BitData
                    If B Then Return False
                Next
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Tests all eight bits of each byte, padding included, so the count relies on the padding
        ''' being zero.
        ''' </summary>
        ReadOnly Property Count As Integer
            Get
                Dim Result As Integer = 0
                For i = 0 To BitData.Length - 1
                    For j = 0 To 7
                        Dim BitMask As Byte = CByte(1 << (j And 7))
                        If BitData(i) And BitMask Then Result += 1
                    Next
                Next
                Return Result
            End Get
        End Property

        ReadOnly Property Size As Integer
            Get
                Return TotalBits
            End Get
        End Property


        Sub Resize(NumBits As Integer)
            TotalBits = NumBits
            Dim NumBytes As Integer = ((NumBits + 7) \ 8)
            ' Preserve keeps the current bytes; growing appends zero bytes, and shrinking drops
            ' whole bytes from the high end.
            ReDim Preserve BitData(NumBytes - 1)
        End Sub

        ''' <summary>
        ''' Shifts a copy, leaving the operand unchanged.
        ''' </summary>
        Public Shared Operator >>(Value As BitSet, Amount As Integer) As BitSet
            Dim Result As BitSet = New BitSet(Value)
            Result.RightShift(Amount)
            Return Result
        End Operator
        Public Shared Operator <<(Value As BitSet, Amount As Integer) As BitSet
            Dim Result As BitSet = New BitSet(Value)
            Result.LeftShift(Amount)
            Return Result
        End Operator

        'NOTE: This is an LOGICAL Left Shift
        Sub LeftShift(ShiftBits As Integer)
            If ShiftBits > 0 Then
                Dim ByteShift As Integer = Math.Min(ShiftBits \ 8, BitData.Length)   ' a shift past the storage clears it all
                If ByteShift > 0 Then
                    ' Copies run from the top down, so each source byte is read before it is
                    ' overwritten. Bits pushed past Size are dropped and Size does not change.
                    For i = BitData.Length - 1 To ByteShift Step -1
                        BitData(i) = BitData(i - ByteShift)
                    Next
                    For i = ByteShift - 1 To 0 Step -1
                        BitData(i) = 0
                    Next
                End If

                ' The remaining 0 to 7 bits move within bytes: each byte shifts up and takes the
                ' top bits of the byte below it, working downward so the lower byte is still
                ' unshifted when read. Example: 12 bits {A3, 01} shifted by 4 gives byte 1 = 10 Or
                ' 0A = 1A and byte 0 = 30, then the padding mask turns 1A into 0A, giving A30.
                ShiftBits = ShiftBits Mod 8
                If ShiftBits > 0 Then
                    For i = BitData.Length - 1 To 0 Step -1
                        BitData(i) = BitData(i) << (ShiftBits And 7)
                        If i > 0 Then BitData(i) = BitData(i) Or (BitData(i - 1) >> ((8 - ShiftBits) And 7))
                    Next
                End If

                ' Bits shifted into the padding above TotalBits are cleared.
                If TotalBits Mod 8 <> 0 Then BitData(BitData.Length - 1) = BitData(BitData.Length - 1) And CByte((1 << (TotalBits Mod 8)) - 1)
            ElseIf ShiftBits < 0 Then
                ' A negative amount shifts the other way, so LeftShift(-3) acts as RightShift(3).
                RightShift(-ShiftBits)
            End If
        End Sub
        'NOTE: This is an LOGICAL Right Shift
        Sub RightShift(ShiftBits As Integer)
            If ShiftBits > 0 Then
                Dim ByteShift As Integer = Math.Min(ShiftBits \ 8, BitData.Length)   ' a shift past the storage clears it all
                If ByteShift > 0 Then
                    ' Moves bytes toward index 0, each source sitting above its destination so it
                    ' is read before being overwritten; the vacated top bytes are then zeroed.
                    For i = 0 To BitData.Length - 1 - ByteShift
                        BitData(i) = BitData(i + ByteShift)
                    Next
                    For i = BitData.Length - ByteShift To BitData.Length - 1
                        BitData(i) = 0
                    Next
                End If

                ShiftBits = ShiftBits Mod 8
                If ShiftBits > 0 Then
                    ' Each byte shifts down and receives the low bits of the byte above, and
                    ' working upward keeps that byte unshifted when read. Bits only move toward
                    ' lower positions, so the padding stays clear without masking.
                    For i = 0 To BitData.Length - 1
                        BitData(i) = BitData(i) >> (ShiftBits And 7)
                        If i < BitData.Length - 1 Then BitData(i) = BitData(i) Or (BitData(i + 1) << ((8 - ShiftBits) And 7))
                    Next
                End If
            ElseIf ShiftBits < 0 Then
                LeftShift(-ShiftBits)
            End If
        End Sub

        Sub Flip()
            For i = 0 To BitData.Length - 1
                BitData(i) = BitData(i) Xor &HFF
            Next

            ' Masks off padding in the last byte: with TotalBits Mod 8 = 3 the mask is 8 - 1 = 7,
            ' keeping bits 0 to 2; with a multiple of 8 the shift gives 1 and the whole byte is
            ' kept as FF.
            Dim BitMask = CByte(&H1 << (TotalBits Mod 8 And 7))
            If BitMask = 1 Then BitMask = &HFF Else BitMask -= 1
            BitData(BitData.Length - 1) = BitData(BitData.Length - 1) And BitMask
        End Sub

        Sub Flip(BitNum As Integer)
            If BitNum >= TotalBits Then Throw New ArgumentOutOfRangeException
            Dim ByteIndex As Integer = BitNum \ 8
            ' Byte BitNum \ 8, bit BitNum Mod 8: bit 10 is mask 4 in byte 1.
            Dim BitMask As Byte = CByte(&H1 << (BitNum Mod 8 And 7))

            BitData(ByteIndex) = BitData(ByteIndex) Xor BitMask
        End Sub

        Sub Reset()
            For i = 0 To BitData.Length - 1
                BitData(i) = 0
            Next
        End Sub

        Sub Reset(BitNum As Integer)
            If BitNum >= TotalBits Then Throw New ArgumentOutOfRangeException
            Dim ByteIndex As Integer = BitNum \ 8
            Dim BitMask As Byte = CByte(&H1 << (BitNum Mod 8 And 7))

            BitData(ByteIndex) = BitData(ByteIndex) And Not BitMask
        End Sub

        Sub [Set]()
            For i = 0 To BitData.Length - 1
                BitData(i) = &HFF
            Next
            ' Same padding mask as Flip, assigned directly so the last byte holds only its real
            ' bits.
            Dim BitMask = CByte(&H1 << (TotalBits Mod 8 And 7))
            If BitMask = 1 Then BitMask = &HFF Else BitMask -= 1
            BitData(BitData.Length - 1) = BitMask
        End Sub

        Sub [Set](BitNum As Integer)
            If BitNum >= TotalBits Then Throw New ArgumentOutOfRangeException
            Dim ByteIndex As Integer = BitNum \ 8
            Dim BitMask As Byte = CByte(&H1 << (BitNum Mod 8 And 7))

            BitData(ByteIndex) = BitData(ByteIndex) Or BitMask
        End Sub

        Sub SetState(BitNum As Integer, State As Integer)
            If BitNum >= TotalBits Then Throw New ArgumentOutOfRangeException

            Dim Index As Integer = BitNum \ 8
            Dim Bitmask As Byte = CByte(&H1 << (BitNum Mod 8 And 7))
            Dim Value = BitData(Index)
            ' Clears the bit first, then sets it again for any nonzero State, so State acts as a
            ' boolean.
            Value = Value And Not Bitmask
            If State Then Value = Value Or Bitmask
            BitData(Index) = Value
        End Sub

        ''' <summary>
        ''' Returns 1 or 0 as an Integer, which GetBits uses directly as a condition.
        ''' </summary>
        Function Test(BitNum As Integer) As Integer
            If BitNum >= TotalBits Then Throw New ArgumentOutOfRangeException
            Dim ByteIndex As Integer = BitNum \ 8
            Dim BitMask As Byte = CByte(&H1 << (BitNum Mod 8 And 7))

            If BitData(ByteIndex) And BitMask Then
                Return 1
            Else
                Return 0
            End If
        End Function

        Sub SetBits(Data As ULong, LastBit As Integer, FirstBit As Integer)
            ' FirstBit receives the lowest bit of Data and each higher position the next one:
            ' SetBits(5, 3, 1) writes 1, 0, 1 to bits 1, 2, 3. Bits of Data beyond the range are
            ' ignored.
            For i = FirstBit To LastBit
                SetState(i, CInt(Data And &H1))
                Data = Data >> 1
            Next
        End Sub

        Sub SetBits(Data As Byte, LastBit As Integer, FirstBit As Integer)
            SetBits(CULng(Data), LastBit, FirstBit)
        End Sub
        Sub SetBits(Data As Integer, LastBit As Integer, FirstBit As Integer)
            SetBits(CULng(Data And &HFFFFFFFFL), LastBit, FirstBit)   ' the 32 bits as they are, so a negative value is no overflow
        End Sub
        Sub SetBits(Data As UInteger, LastBit As Integer, FirstBit As Integer)
            SetBits(CULng(Data), LastBit, FirstBit)
        End Sub

        Function GetBits(LastBit As Integer, FirstBit As Integer) As ULong
            Dim i As Integer
            Dim Result As ULong = 0

            ' Reads from LastBit downward, shifting left each time, so LastBit lands in the
            ' result's highest used bit: on {A3, 01}, GetBits(7, 4) reads 1, 0, 1, 0 and returns
            ' 10.
            For i = LastBit To FirstBit Step -1
                Result = Result << 1
                If Test(i) Then
                    Result = Result Or &H1
                End If
            Next
            Return Result
        End Function

        Function GetBytes() As Byte()
            ' Returns a copy, so callers cannot change the set's storage through it.
            Dim Result(BitData.Length - 1) As Byte
            Array.Copy(BitData, Result, BitData.Length)
            Return Result
        End Function

        Function GetBinString() As String
            Dim Result As String = ""
            ' Highest byte first and most significant bit first, with padding bits printed too, so
            ' the length is always a multiple of 8.
            For i = BitData.Length - 1 To 0 Step -1
                For j = 7 To 0 Step -1
                    Dim BitMask As Byte = CByte(1 << (j Mod 8 And 7))
                    If BitData(i) And BitMask Then
                        Result &= "1"
                    Else
                        Result &= "0"
                    End If
                Next
            Next

            Return Result
        End Function

        Function GetHexString() As String
            Dim Result As String = ""
            For i = BitData.Length - 1 To 0 Step -1
                ' Two lowercase digits per byte, highest byte first, so a 12-bit set prints as
                ' "01a3", which the hex constructor reads back as 16 bits.
                Result &= BitData(i).ToString("x2")
            Next

            Return Result
        End Function

        Public Function Clone() As Object Implements ICloneable.Clone
            Return New BitSet(Me)
        End Function

        Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
            Dim Other As BitSet = TryCast(obj, BitSet)
            ' Anything that is not a BitSet, including Nothing, orders before this one.
            If Other Is Nothing Then Return 1
            Dim MinLength As Integer = Math.Min(BitData.Length, Other.BitData.Length)
            ' Bytes are compared from index 0, the lowest-order byte, so the first differing low
            ' byte decides; only when all shared bytes match does the longer storage order after
            ' the shorter.
            For i = 0 To MinLength - 1
                If BitData(i) < Other.BitData(i) Then Return -1
                If BitData(i) > Other.BitData(i) Then Return 1
            Next
            If BitData.Length < Other.BitData.Length Then Return -1
            If BitData.Length > Other.BitData.Length Then Return 1
            Return 0
        End Function

        Public Overloads Function Equals(other As BitSet) As Boolean Implements IEquatable(Of BitSet).Equals
            ' Equality means the same byte length and the same bytes; TotalBits is not compared,
            ' so sets of 12 and 16 bits with equal bytes are equal.
            Return (CompareTo(other) = 0)
        End Function
    End Class
End Namespace
