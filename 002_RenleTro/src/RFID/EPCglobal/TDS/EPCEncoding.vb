Namespace RFID.EPCglobal.TDS

    ''' <summary>
    ''' The contents of a Gen2 EPC memory bank as the Tag Data Standard sees it: the PC word and the
    ''' EPC words after it (no StoredCRC), in bank order, the most significant bit first. Subclasses
    ''' give the fields a meaning; bit offsets in the field helpers count from bit 15 of word 0,
    ''' which is bit 20h of the bank.
    ''' </summary>
    <System.Diagnostics.DebuggerDisplay("{ToString(),nq}")> _
    Public MustInherit Class EPCEncoding

        Protected Const EPCDataIndexHeader As Integer = 0
        Protected Const EPCDataIndexHeaderShift As Integer = 8
        Protected Const EPCDataIndexSubHeader As Integer = 0
        Protected Const ReservedByteMask As UInt16 = &HFFUS
        Protected Const DEFAULT_GEN2_DSFID As Byte = 0
        Protected Const EPCDataTooShortMessage As String = "The EPC data is too short to hold the header and sub-header"
        ''' <summary>
        ''' Exactly 28 printable ASCII characters, space through tilde.
        ''' </summary>
        Protected Const PrintableAscii28Pattern As String = "^[\x20-\x7E]{28}$"

        Private Const RawUriPrefix As String = "urn:epc:raw:"
        ''' <summary>
        ''' urn:epc:raw:[att=xAA][umi=1][xpc=xXXXX]:Length.xHex, or Length.xAFI.xHex when the toggle
        ''' bit is set; the control fields are optional and come in this order.
        ''' </summary>
        Private Const RawUriPattern As String = "^urn:epc:raw:(?:(?=\[)(?:\[att=x([0-9A-F]{2})\])?(?:\[umi=([01])\])?(?:\[xpc=x[0-9A-F]{4}\])?:)?([1-9][0-9]{0,2})\.(?:x([0-9A-F]{2})\.)?x([0-9A-F]+)$"
        ''' <summary>
        ''' The PC as four hex digits, a space, then four hex digits for each EPC word.
        ''' </summary>
        Private Const TagHexPattern As String = "^([0-9A-F]{4}) ?((?:[0-9A-F]{4})+)$"

        Protected mProtocolControl As UInt16
        Protected mEPCData() As UInt16
        Protected mNumBits As Integer

        Public MustOverride Function GetEncodingString() As String

        Protected MustOverride ReadOnly Property _EncodingScheme() As String

        Public ReadOnly Property Gen2PC() As UInt16
            Get
                Return mProtocolControl
            End Get
        End Property

        ''' <summary>
        ''' A copy, so the caller cannot change the tag through it.
        ''' </summary>
        Public ReadOnly Property EPCData() As UInt16()
            Get
                Return Utility.ArrayEx.Clone(mEPCData)
            End Get
        End Property

        ''' <summary>
        ''' Bits 7-0 of the PC; an AFI only when the toggle bit is set.
        ''' </summary>
        Public ReadOnly Property AFI() As Byte
            Get
                Return Gen2PCToAFI(mProtocolControl)
            End Get
        End Property

        ''' <summary>
        ''' The EPC raw URI; schemes with a tag URI of their own override it.
        ''' </summary>
        Public Overridable Function ToUri() As String
            Dim Controls As String = ""
            If (mProtocolControl And Gen2PCWord1.ToggleBit) = 0 AndAlso AFI <> 0 Then Controls &= "[att=x" & AFI.ToString("X2") & "]"
            If (mProtocolControl And Gen2PCWord1.UMIBit) <> 0 Then Controls &= "[umi=1]"
            If Controls.Length > 0 Then Controls &= ":"
            Dim Body As String = mNumBits.ToString & "."
            If (mProtocolControl And Gen2PCWord1.ToggleBit) <> 0 Then Body &= "x" & AFI.ToString("X2") & "."
            Return RawUriPrefix & Controls & Body & "x" & GetHexString().Substring(0, (mNumBits + 3) \ 4)
        End Function

        Public Overrides Function ToString() As String
            Return ToUri()
        End Function

        Public Function GetBinaryString() As String
            Dim Bits As New System.Text.StringBuilder
            For Each Word As UInt16 In mEPCData
                Bits.Append(Convert.ToString(CInt(Word), 2).PadLeft(16, "0"c))
            Next
            Return Bits.ToString(0, mNumBits)
        End Function

        Public Function GetHexString() As String
            Return Utility.ArrayEx.AsString(mEPCData, "X4", "")
        End Function

        ''' <summary>
        ''' A deep copy of the same type: it shares no word array with this one.
        ''' </summary>
        Public Function GetCopy() As EPCEncoding
            Dim Copy As EPCEncoding = DirectCast(MemberwiseClone(), EPCEncoding)
            Copy.mEPCData = Utility.ArrayEx.Clone(mEPCData)
            Return Copy
        End Function

        Public Function Clone() As EPCEncoding
            Return GetCopy()
        End Function

        Protected Sub _GenerateEncodings(ByVal NumBits As Int32, ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16)
            mNumBits = NumBits
            mProtocolControl = Gen2PC
            mEPCData = Utility.ArrayEx.Clone(EPCData)
        End Sub

#Region " Field helpers "

        Private Function GetBits(ByVal FieldName As String, ByVal StartBit As Integer, ByVal BitCount As Integer) As UInt64
            CheckBits(FieldName, StartBit, BitCount)
            Dim Value As UInt64 = 0
            For Bit As Integer = StartBit To StartBit + BitCount - 1
                Value = (Value << 1) Or CULng((mEPCData(Bit \ 16) >> (15 - Bit Mod 16)) And 1US)
            Next
            Return Value
        End Function

        Private Sub SetBits(ByVal FieldName As String, ByVal StartBit As Integer, ByVal BitCount As Integer, ByVal Value As UInt64)
            CheckBits(FieldName, StartBit, BitCount)
            For Bit As Integer = StartBit + BitCount - 1 To StartBit Step -1
                Dim Mask As UInt16 = CUShort(1 << (15 - Bit Mod 16))
                If (Value And 1UL) <> 0 Then
                    mEPCData(Bit \ 16) = mEPCData(Bit \ 16) Or Mask
                Else
                    mEPCData(Bit \ 16) = mEPCData(Bit \ 16) And Not Mask
                End If
                Value >>= 1
            Next
        End Sub

        Private Sub CheckBits(ByVal FieldName As String, ByVal StartBit As Integer, ByVal BitCount As Integer)
            Dim DataBits As Integer = If(mEPCData Is Nothing, 0, mEPCData.Length * 16)
            If BitCount < 1 OrElse BitCount > 64 OrElse StartBit < 0 OrElse StartBit + BitCount > DataBits Then
                Throw New TDSEncodingException(_EncodingScheme, FieldName, StartBit, 0, DataBits - BitCount)
            End If
        End Sub

        ''' <summary>
        ''' Reads four hex digits (nibbles) from the given bit offsets, the most significant first.
        ''' </summary>
        Protected Function GetHexAsUInt16(ByVal FieldName As String, ByVal Nibble0 As Integer, ByVal Nibble1 As Integer, ByVal Nibble2 As Integer, ByVal Nibble3 As Integer) As UInt16
            Return CUShort((GetBits(FieldName, Nibble0, 4) << 12) Or (GetBits(FieldName, Nibble1, 4) << 8) Or _
                (GetBits(FieldName, Nibble2, 4) << 4) Or GetBits(FieldName, Nibble3, 4))
        End Function

        Protected Sub SetHexFromUInt16(ByVal FieldName As String, ByVal Nibble0 As Integer, ByVal Nibble1 As Integer, ByVal Nibble2 As Integer, ByVal Nibble3 As Integer, ByVal Value As UInt16)
            SetBits(FieldName, Nibble0, 4, CULng(Value >> 12))
            SetBits(FieldName, Nibble1, 4, CULng((Value >> 8) And &HFUS))
            SetBits(FieldName, Nibble2, 4, CULng((Value >> 4) And &HFUS))
            SetBits(FieldName, Nibble3, 4, CULng(Value And &HFUS))
        End Sub

        Protected Function GetHexAsNumericString(ByVal FieldName As String, ByVal StartBit As Integer, ByVal BitCount As Integer, ByVal Decoder As Func(Of UInt64, String)) As String
            Return Decoder(GetBits(FieldName, StartBit, BitCount))
        End Function

        Protected Function GetHexAsMultiCharString(ByVal FieldName As String, ByVal StartBit As Integer, ByVal CharCount As Integer, ByVal BitsPerChar As Integer, ByVal Decoder As Func(Of Byte(), String)) As String
            Dim Chars(CharCount - 1) As Byte
            For i As Integer = 0 To CharCount - 1
                Chars(i) = CByte(GetBits(FieldName, StartBit + i * BitsPerChar, BitsPerChar))
            Next
            Return Decoder(Chars)
        End Function

        Protected Sub SetHexFromMultiCharString(ByVal FieldName As String, ByVal StartBit As Integer, ByVal CharCount As Integer, ByVal BitsPerChar As Integer, ByVal Encoder As Func(Of String, Byte()), ByVal Value As String)
            Dim Chars() As Byte = Encoder(Value)
            If Chars.Length <> CharCount Then
                Throw New TDSEncodingException(_EncodingScheme, FieldName, Value, String.Format("encodes to {0} characters, the field holds {1}", Chars.Length, CharCount))
            End If
            For i As Integer = 0 To CharCount - 1
                SetBits(FieldName, StartBit + i * BitsPerChar, BitsPerChar, Chars(i))
            Next
        End Sub

#End Region

#Region " Shared "

        Protected Shared Function GetNumEPCDataWords(ByVal NumBits As Integer) As Integer
            Return (NumBits + 15) \ 16
        End Function

        Protected Shared Function CreateEPCDataArray(ByVal NumWords As Integer) As UInt16()
            Return New UInt16(NumWords - 1) {}
        End Function

        ''' <summary>
        ''' Orders by bit length, then PC, then the EPC words; Nothing sorts first.
        ''' </summary>
        Public Shared Function Compare(ByVal v1 As EPCEncoding, ByVal v2 As EPCEncoding) As Integer
            If v1 Is v2 Then Return 0
            If v1 Is Nothing Then Return -1
            If v2 Is Nothing Then Return 1
            Dim Result As Integer = v1.mNumBits.CompareTo(v2.mNumBits)
            If Result = 0 Then Result = v1.mProtocolControl.CompareTo(v2.mProtocolControl)
            If Result = 0 Then Result = Utility.ArrayEx.Compare(v1.mEPCData, v2.mEPCData)
            Return Result
        End Function

        Public Shared Function Gen2PCToAFI(ByVal Gen2PC As UInt16) As Byte
            Return CByte(Gen2PC And Gen2PCWord1.NSIByteMask)
        End Function

        Public Shared Function GetAFI(ByVal Gen2PC As UInt16) As Byte
            Return Gen2PCToAFI(Gen2PC)
        End Function

        ''' <summary>
        ''' A PC with the toggle bit and the AFI but no EPC length. The PC has no room for a DSFID:
        ''' with the toggle set it is the first byte of user memory, so HasDSFID sets the UMI bit
        ''' that tells user memory holds data, and the DSFID itself stays out of the PC.
        ''' </summary>
        Public Shared Function AFIToGen2PC(ByVal AFI As Integer, ByVal HasDSFID As Boolean, ByVal DSFID As Byte) As UInt16
            If AFI < 0 OrElse AFI > Byte.MaxValue Then Throw New ArgumentOutOfRangeException("AFI", AFI, "An AFI is one byte")
            Return CUShort(Gen2PCWord1.ToggleBit Or AFI Or If(HasDSFID, Gen2PCWord1.UMIBit, 0US))
        End Function

        Public Shared Function Gen2PCHasDSFID(ByVal Gen2PC As UInt16) As Boolean
            Return (Gen2PC And Gen2PCWord1.UMIBit) <> 0
        End Function

        Public Shared Function GetDSFID(ByVal Gen2PC As UInt16) As Byte
            Return If(Gen2PCHasDSFID(Gen2PC), DEFAULT_GEN2_DSFID, CByte(0))
        End Function

        ''' <summary>
        ''' Data with the toggle bit set goes to the registered non-EPC factories; what none of them
        ''' decodes is kept as raw data, so the result is never Nothing.
        ''' </summary>
        Friend Shared Function FromTagData(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16) As EPCEncoding
            Dim Tag As NonEPCTag = Nothing
            If (Gen2PC And Gen2PCWord1.ToggleBit) <> 0 AndAlso NonEPCTag.TryCreate(NumBits, Gen2PC, EPCData, Tag) Then Return Tag
            Return New EPCRawEncoding(NumBits, Gen2PC, EPCData)
        End Function

        ''' <summary>
        ''' Takes an EPC raw URI, or a tag URI of a registered non-EPC family. On failure Tag is
        ''' Nothing; it never throws.
        ''' </summary>
        Public Shared Function TryParseFromUri(ByVal Uri As String, ByRef Tag As EPCEncoding) As Boolean
            Tag = Nothing
            If Uri Is Nothing Then Return False
            If Uri.StartsWith(RawUriPrefix, StringComparison.OrdinalIgnoreCase) Then Return TryConvertRawURIToEPCEncoding(Uri, Tag)
            Dim NonEPC As NonEPCTag = Nothing
            If NonEPCTag.TryParseTagEncodingUri(Uri, NonEPC) Then Tag = NonEPC
            Return Tag IsNot Nothing
        End Function

        Public Shared Function TryConvertTagHexToEPCEncoding(ByVal TagHex As String, ByRef Encoding As EPCEncoding) As Boolean
            Encoding = Nothing
            If TagHex Is Nothing Then Return False
            Dim m As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(TagHex.Trim, TagHexPattern, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            If Not m.Success Then Return False
            Dim Words() As UInt16 = HexToWords(m.Groups(2).Value)
            Encoding = FromTagData(Words.Length * 16, Convert.ToUInt16(m.Groups(1).Value, 16), Words)
            Return True
        End Function

        Public Shared Function TryConvertRawURIToEPCEncoding(ByVal RawURI As String, ByRef Encoding As EPCEncoding) As Boolean
            Encoding = Nothing
            If RawURI Is Nothing Then Return False
            Dim m As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(RawURI, RawUriPattern, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            If Not m.Success Then Return False
            Dim NumBits As Integer = CInt(m.Groups(3).Value)
            Dim NumWords As Integer = GetNumEPCDataWords(NumBits)
            Dim Hex As String = m.Groups(5).Value
            ' The hex payload carries the bits left-aligned; the last word is padded with zeros.
            If NumWords > Gen2PCWord1.MaxEPCWords OrElse Hex.Length <> (NumBits + 3) \ 4 Then Return False
            ' Attribute bits and an AFI share bits 7-0 of the PC, so a URI cannot give both.
            If m.Groups(1).Success AndAlso m.Groups(4).Success Then Return False
            Dim PC As Integer = NumWords << Gen2PCWord1.LengthShift
            If m.Groups(1).Success Then PC = PC Or Convert.ToByte(m.Groups(1).Value, 16)
            If m.Groups(2).Value = "1" Then PC = PC Or Gen2PCWord1.UMIBit
            If m.Groups(4).Success Then PC = PC Or Gen2PCWord1.ToggleBit Or Convert.ToByte(m.Groups(4).Value, 16)
            Encoding = FromTagData(NumBits, CUShort(PC), HexToWords(Hex.PadRight(NumWords * 4, "0"c)))
            Return True
        End Function

        Private Shared Function HexToWords(ByVal Hex As String) As UInt16()
            Dim Words(Hex.Length \ 4 - 1) As UInt16
            For i As Integer = 0 To Words.Length - 1
                Words(i) = Convert.ToUInt16(Hex.Substring(i * 4, 4), 16)
            Next
            Return Words
        End Function

#End Region

    End Class

End Namespace
