' Encodes and decodes a 240-bit tag that carries a 16-bit tag type and a 28-character,
' space-padded ASCII description. Its 3-bit filter value sits in the low bits of an AFI from &HC0
' to &HC7, which occupies the low byte of the Gen2 PC word. A tag can be built from filter, type
' and description, copied from another instance, or rebuilt from a raw PC and 15 EPC words. It can
' also come from hex text or a URI through shared Try methods, which return Nothing instead of
' throwing. ParseTagEncodingURI reads the long urn:mellelio:tag:GE-240:f.t.desc form or the short
' GE-240:f.t.desc form back into the three fields and the constructor, and ToUri writes the long
' form. EncodeDescription and DecodeDescription check the description text on its way into and out
' of the stored bits.
Imports System.Text.RegularExpressions
Imports RenleTro.RFID.EPCglobal.TDS
Imports RenleTro.RFID.EPCglobal.TDS.EPCEncoding
Imports RenleTro.Utility
Imports RenleTro.GalaxyTrack.GE.MelleLio

Namespace RenleTro.GalaxyTrack.GE
    Public Class GE240
        Inherits MelleLioTag
        Implements IComparable(Of GE240)
        Implements IEquatable(Of GE240)

        ''' <summary>
        ''' 240 bits is the 15 EPC words (15 × 16) that TryConvertTagDataToGE240 requires, split as
        ''' a 16-bit tag type plus 28 eight-bit description characters (16 + 224).
        ''' </summary>
        Public Const NumBits As Integer = 240
        Public Const EncodingScheme As String = "GE-240"
        Public Const UriTagType As String = "GE-240"
        Public Const UriRegexPatternPrefix As String = "urn:mellelio:tag:" & EncodingScheme & ":"
        ''' <summary>
        ''' One to 28 characters from space through tilde, the same length bounds that
        ''' EncodeDescription enforces.
        ''' </summary>
        Public Const CONTAINER_ID_REGEX As String = "^[\x20-\x7E]{1,28}$"
        ''' <summary>
        ''' Each of these pairs a tag type digit and a space with exactly 28 characters, the padded
        ''' width of a description.
        ''' </summary>
        Private Const CONTAINER_REGEX As String = "^0 [\x20-\x7E]{28}$"
        Private Const LOCATION_LEVEL_1_REGEX As String = "^1 [\x20-\x7E]{28}$"
        Private Const LOCATION_LEVEL_2_REGEX As String = "^2 [\x20-\x7E]{28}$"
        ''' <summary>
        ''' Only 0 to 3 are accepted in a URI, a narrower range than the 0 to 7 that the AFI and
        ''' ValidateFilterValue allow.
        ''' </summary>
        Private Const FILTER_VALUE_REGEX As String = "[0-3]"
        ''' <summary>
        ''' One digit from 0 to 2 with an optional trailing space; ParseTagEncodingURI pads it to
        ''' two characters either way.
        ''' </summary>
        Private Const TAG_TYPE_REGEX As String = "[0-2] ?"
        Private Const DESCRIPTION_REGEX As String = "[\x20-\x7E]{1,28}"
        ''' <summary>
        ''' Matches a body such as 2.0.BOX 1, with literal dots between the fields; the description
        ''' may itself contain dots or colons.
        ''' </summary>
        Public Const UriRegexPatternTagBody As String = FILTER_VALUE_REGEX & "\." & TAG_TYPE_REGEX & "\." & DESCRIPTION_REGEX
        ''' <summary>
        ''' The inline (?i) and (?-i) make only the "urn:mellelio:tag:GE-240:" prefix
        ''' case-insensitive, so the filter, type and description fields must match case exactly.
        ''' </summary>
        Public Const UriRegexPatternTag As String = "^(?i)" & UriRegexPatternPrefix & "(?-i)" & UriRegexPatternTagBody & "$"
        ''' <summary>
        ''' The short form lacks the urn:mellelio:tag: prefix, and ParseTagEncodingURI prepends it
        ''' when this pattern matches.
        ''' </summary>
        Public Const UriRegexPatternTagShort As String = "^(?i)" & EncodingScheme & ":(?-i)" & UriRegexPatternTagBody & "$"
        Public Const MinFilterValue As Byte = 0
        ''' <summary>
        ''' Filter values 0 to 7 fit the three AFI bits that AFIToFilterValue masks with 7.
        ''' </summary>
        Public Const MaxFilterValue As Byte = 7
        Public Const MinTagType As UInt16 = 0
        Public Const MaxTagType As UInt16 = 65535
        Public Const MinDescriptionRefLength As Integer = 1
        Public Const MaxDescriptionRefLength As Integer = 28
        Public Const MinItemAlphaCodeValue As Byte = 0
        Public Const MaxItemAlphaCodeValue As Byte = 1
        ''' <summary>
        ''' The AFI family: FilterValueToAFI sets the top two bits, 192 (&amp;HC0), and the filter
        ''' value fills the low three.
        ''' </summary>
        Public Const NonEPCTagType As Byte = &HC0
        Public Const SupportsNonEPCPartialDecoding As Boolean = True
        Public Const UriTagTypePrefix As String = UriRegexPatternPrefix
        ''' <summary>
        ''' The filter value lives in the AFI, so the PC toggle bit is always set.
        ''' </summary>
        Public Const UseNSI As Boolean = True

        ''' <summary>
        ''' Copies by re-running the raw-data constructor on the source's PC and EPC words, so the
        ''' same AFI check applies.
        ''' </summary>
        Public Sub New(ByVal GETag As GE240)
            Me.New(GETag.Gen2PC, GETag.EPCData)
        End Sub

        ''' <summary>
        ''' The base is given the bit count and an AFI built from the filter value; the property
        ''' setters then write each field, so an invalid filter or description throws from here.
        ''' </summary>
        Public Sub New(ByVal FilterValue As FilterValues, ByVal TagType As TagTypes, ByVal Description As String)
            MyBase.New(NumBits, FilterValueToAFI(FilterValue))

            ' FilterValueToAFI above makes no range check; this setter is what rejects values
            ' above 7.
            Me.FilterValue = FilterValue
            Me.TagType = TagType
            Me.Description = Description
        End Sub

        ''' <summary>
        ''' Rebuilds a tag from a raw PC word and EPC words, and also serves the copy constructor.
        ''' </summary>
        Protected Friend Sub New(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16)
            Dim AFI As Byte = Gen2PCToAFI(Gen2PC)

            ' Masking with &HF8 keeps the family bits: &HC5 gives &HC0 and passes, while &HC8
            ' gives &HC8 and fails.
            If (AFI And &HF8) <> NonEPCTagType Then
                Dim message As String = String.Format("GE-240 requires an AFI from &HC0 to &HC7, Gen2PC value {0}, AFI {1}", Gen2PC, AFI)
                Throw New ArgumentException(message, "Gen2PC")
            End If

            ' InitMelleLioTag runs only after the AFI check, so a rejected PC never reaches the
            ' base state.
            InitMelleLioTag(NumBits, Gen2PC, EPCData)
        End Sub

        Public Property FilterValue() As FilterValues
            Get
                Dim tmp As FilterValues
                ' Only the low three AFI bits are read; for example, AFI &HC2 gives 2, which is
                ' Pallet.
                tmp = AFIToFilterValue(AFI)
                ValidateFilterValue(tmp)
                Return tmp
            End Get
            Set(ByVal value As FilterValues)
                ' FilterValues is a Byte enum and can hold any value up to 255. A value such as 9
                ' would otherwise OR into the family bits (&HC0 Or 9 = &HC9) and give an AFI that
                ' the raw constructor rejects.
                ValidateFilterValue(value)

                ' Replaces only the AFI bits; the EPC length, UMI, XI and toggle bits stay.
                Me.mProtocolControl = (Me.mProtocolControl And &HFF00US) Or FilterValueToAFI(value)
            End Set
        End Property

        Public Property TagType() As TagTypes
            Get
                ' The stored 16 bits are cast straight to TagTypes, so a value outside the enum
                ' comes back as an unnamed number rather than an error.
                Return CType(GetHexAsUInt16("76", 0, 4, 8, 12), TagTypes)
            End Get
            Protected Set(ByVal value As TagTypes)
                ' Outside this class and its subclasses, the type is set only through the
                ' constructor.
                SetHexFromUInt16("76", 0, 4, 8, 12, CUShort(value))
            End Set
        End Property

        ''' <summary>
        ''' Identifies the type of tag, what type of object it is attached to, 
        ''' what type of data it represents, and how to interpret the rest of the identification 
        ''' (or model) data in the tag
        ''' </summary>
        Public ReadOnly Property TagTypeIdentifier() As String
            Get
                ' Reads 16 bits and hands them to DecodeTagTypeIdentifier, which turns them into
                ' two ASCII characters.
                Return GetHexAsNumericString("93", 0, 16, AddressOf DecodeTagTypeIdentifier)
            End Get
        End Property

        ''' <summary>
        ''' Up to 28 ASCII characters; shorter values are padded with spaces.
        ''' </summary>
        Public Property Description() As String
            Get
                ' DecodeDescription rejects stored text that fails PrintableAscii28Pattern, so
                ' such bytes make this getter throw.
                Return GetHexAsMultiCharString("Description", 16, 28, 8, AddressOf DecodeDescription)
            End Get
            Set(ByVal value As String)
                ' EncodeDescription pads to 28 characters before writing, so a shorter value
                ' overwrites any leftover characters of a longer previous one.
                SetHexFromMultiCharString("Description", 16, 28, 8, AddressOf EncodeDescription, value)
            End Set
        End Property

        Public Overrides Function GetEncodingString() As String
            ' Formats the base class's binary and hex strings of the whole encoding.
            Return String.Format("Filter Value: Binary {0}, Hex {1}", _
                GetBinaryString(), GetHexString())
        End Function

        ''' <summary>
        ''' The long URI form, with the tag type and description padding trimmed.
        ''' </summary>
        Public Overrides Function ToUri() As String
            ' TrimEnd strips the padding, so a description of BOX1 plus 24 spaces is written as
            ' BOX1. Trailing spaces that belonged to the description itself are lost as well.
            Return UriRegexPatternPrefix & CByte(FilterValue) & "." & TagTypeIdentifier.TrimEnd(" "c) & "." & Description.TrimEnd(" "c)
        End Function

        ''' <summary>
        ''' The container id: the description without its padding.
        ''' </summary>
        Public Function GetID() As String
            Return Description.TrimEnd(" "c)
        End Function

        Public Function GetDisplayString() As String
            Dim display As String = "GE-240: Galaxy Track - Tag Type: {0}, Description: {1}"
            ' Trim, unlike the TrimEnd used elsewhere, also removes a leading space from the two
            ' tag type characters.
            Dim typeString As String = TagTypeIdentifier.Trim(" "c)

            Return String.Format(display, typeString, Description.TrimEnd(" "c))
        End Function

#Region "Comparison & Equality"
        ''' <summary>
        ''' Compares this instance to a specified object and returns an indication of their relative values. 
        ''' </summary>
        Public Overloads Function CompareTo(ByVal obj As [Object]) As Integer
            ' An object that is not a MelleLioTag is passed to Compare as Nothing.
            Return Compare(Me, TryCast(obj, MelleLioTag))
        End Function

        Public Overloads Function CompareTo(ByVal other As GE240) As Integer _
            Implements IComparable(Of GE240).CompareTo
            Return Compare(Me, other)
        End Function

        ''' <summary>
        ''' Equality uses the same comparison as ordering, so two tags are equal exactly when
        ''' Compare returns 0.
        ''' </summary>
        Public Overloads Function Equals(ByVal other As GE240) As Boolean _
            Implements IEquatable(Of GE240).Equals
            Return (Compare(Me, other) = 0)
        End Function

        ''' <summary>
        ''' Takes any MelleLioTag, so a GE240 can be ordered against other tag types; the ordering
        ''' itself comes from EPCEncoding.Compare.
        ''' </summary>
        Public Overloads Shared Function Compare(ByVal v1 As MelleLioTag, ByVal v2 As MelleLioTag) As Integer
            Return EPCEncoding.Compare(v1, v2)
        End Function
#End Region

        Public Overloads Shared Function TryConvertTagDataToGE240(ByVal Data() As UInt16) As GE240
            If Data Is Nothing Then
                Return Nothing
            End If

            ' Only the 17-word EPC bank (StoredCRC, PC, 15 EPC words) is accepted; any other length
            ' yields Nothing instead of an exception.
            If Data.Length <> 17 Then
                Return Nothing
            End If

            ' Data(0), the stored CRC, is skipped: word 1 is the PC and words 2 to 16 are the 15
            ' EPC words.
            Dim Gen2PC As UInt16 = Data(1)
            Dim EPCData() As UInt16 = ArrayEx.GetSubset(Data, 2, 15)

            Return TryConvertTagDataToGE240(Gen2PC, EPCData)
        End Function

        Public Overloads Shared Function TryConvertTagDataToGE240(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16) As GE240
            If EPCData Is Nothing Then
                Return Nothing
            End If

            ' 15 words of 16 bits give the 240 bits of NumBits.
            If EPCData.Length <> 15 Then
                Return Nothing
            End If

            ' The generic converter picks the encoding from the data, and TryCast returns Nothing
            ' when it recognises some other tag type.
            Return TryCast(TryConvertTagDataToEPCEncoding(Gen2PC, EPCData), GE240)
        End Function

        Public Overloads Shared Function TryConvertTagHexToGE240(ByVal HexString As String) As GE240
            If IsNothing(HexString) Then
                Return Nothing
            End If

            ' As with the data overload, a hex string that decodes to another tag type yields
            ' Nothing.
            Return TryCast(TryConvertTagHexToEPCEncoding(HexString), GE240)
        End Function

        Public Overloads Shared Function TryConvertRawURItoGE240(ByVal RawURI As String) As GE240
            If IsNothing(RawURI) Then
                Return Nothing
            End If

            Return TryCast(TryConvertRawURIToEPCEncoding(RawURI), GE240)
        End Function

        ''' <summary>
        ''' Wraps the two-argument overload, which fills encoding by reference; any exception,
        ''' including one from malformed hex, becomes Nothing.
        ''' </summary>
        Public Overloads Shared Function TryConvertTagHexToEPCEncoding(ByVal TagHex As String) As EPCEncoding
            Try
                Dim encoding As EPCEncoding = Nothing

                TryConvertTagHexToEPCEncoding(TagHex, encoding)

                Return encoding
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        Public Overloads Shared Function TryConvertTagDataToEPCEncoding(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16) As EPCEncoding
            Try
                ' Builds the text the hex parser reads: the PC as four hex digits, a space, then
                ' each EPC word as four hex digits with no separator. For example, PC &H3CC2 with
                ' words 1 and &HAB gives "3CC2 000100AB".
                Dim TagHex As String = Gen2PC.ToString("X4") & " " & ArrayEx.AsString(EPCData, "X4", "")
                Dim encoding As EPCEncoding = Nothing

                TryConvertTagHexToEPCEncoding(TagHex, encoding)

                Return encoding
            Catch
                Return Nothing
            End Try
        End Function

        Public Overloads Shared Function TryConvertRawURIToEPCEncoding(ByVal RawURI As String) As EPCEncoding
            Try
                Dim encoding As EPCEncoding = Nothing

                ' The two-argument overload fills encoding by reference; any exception it raises
                ' becomes Nothing.
                TryConvertRawURIToEPCEncoding(RawURI, encoding)

                Return encoding
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

#Region "Parse and Try Parse"
        Public Overloads Shared Function ParseTagEncodingURI(ByVal Uri As String) As GE240
            ' Matching is case-insensitive on GE-240, so ge-240:1.0.X also gets the prefix.
            If Regex.IsMatch(Uri, UriRegexPatternTagShort) Then
                Uri = "urn:mellelio:tag:" & Uri
            End If

            ' Any URI that doesn't fit the long form, such as one with a filter above 3 or a
            ' description over 28 characters, throws ArgumentException.
            If Not Regex.Match(Uri, UriRegexPatternTag).Success Then
                Throw New ArgumentException(EncodingScheme, Uri)
            End If

            ' After splitting "urn:mellelio:tag:GE-240:body" on colons, index 4 is the body.
            Dim TagParts() As String = Uri.Split(New Char() {":"c}, 5)
            ' Both splits are capped, at 5 and 3 pieces, so colons and dots inside the description
            ' stay in TagParts(4) and Parts(2).
            Dim Parts() As String = TagParts(4).Split(New Char() {"."c}, 3)
            ' Converts the digit text to its numeric enum value; for example, "2" becomes Pallet.
            Dim Filter As FilterValues = CType(Parts(0), FilterValues)
            ' Pads the type to two characters, takes their ASCII codes as hex and reads them as
            ' one 16-bit number: "0" becomes "0 ", bytes 30 and 20, so &H3020, which is Container.
            Dim TagTypeValue As UInt16 = Convert.ToUInt16(ArrayEx.AsString(System.Text.Encoding.ASCII.GetBytes(Parts(1).PadRight(2, " "c)), "X2", ""), 16)
            Dim TagType As TagTypes = CType(TagTypeValue, TagTypes)
            Dim Description As String = Parts(2)

            Try
                ' The constructor validates the filter and description and pads the description.
                Return New GE240(Filter, TagType, Description)
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        Public Overloads Shared Function TryParseTagEncodingURI(ByVal Str As String, ByRef Tag As GE240) As Boolean
            Try
                ' Any exception from parsing, including Regex receiving a Nothing string, yields
                ' False with Tag set to Nothing.
                Tag = ParseTagEncodingURI(Str)

                Return True
            Catch
                Tag = Nothing

                Return False
            End Try
        End Function
#End Region

#Region "Helper Methods (Shared)"
        Public Shared Function FilterValueToAFI(ByVal FilterValue As FilterValues) As Byte
            ' ORs the filter into the family bits, so Pallet (2) gives &HC2. Nothing here checks
            ' the range.
            Return CByte(NonEPCTagType Or CByte(FilterValue))
        End Function

        Public Shared Function AFIToFilterValue(ByVal AFI As Byte) As FilterValues
            ' Keeps the low three bits, which reverses FilterValueToAFI for values 0 to 7.
            Return CType(AFI And 7, FilterValues)
        End Function

        Public Shared Function FilterValueToGen2PC(ByVal FilterValue As FilterValues) As UInt16
            Dim AFI As Integer = FilterValueToAFI(FilterValue)

            ' Passes True and DEFAULT_GEN2_DSFID to AFIToGen2PC alongside the AFI;
            ' Gen2PCToFilterValue recovers only the filter from such a PC.
            Return AFIToGen2PC(AFI, True, DEFAULT_GEN2_DSFID)
        End Function

        Public Shared Function Gen2PCToFilterValue(ByVal Gen2PC As UInt16) As FilterValues
            Return AFIToFilterValue(Gen2PCToAFI(Gen2PC))
        End Function

        Public Shared Function IsValidGen2PC(ByVal Gen2PC As UInt16) As Boolean
            Dim AFI As Integer = GetAFI(Gen2PC)

            ' Any AFI from &HC0 to &HC7 passes, as in the constructor: the filter value is its low bits.
            If (AFI And &HF8) <> NonEPCTagType Then
                Return False
            End If

            ' Unlike the raw constructor, this check also requires the PC to carry a DSFID.
            If Not Gen2PCHasDSFID(Gen2PC) Then
                Return False
            End If

            Dim DSFID As Byte = GetDSFID(Gen2PC)

            Try
                AFIToFilterValue(AFI)

            Catch ex As Exception
                Return False
            End Try

            Return True
        End Function

        Public Shared Function IsValidDescription(ByVal Description As String) As Boolean
            Try
                ' Reuses the encoder, so the rules match the Description setter exactly; a Nothing
                ' string throws on .Length and also returns False.
                EncodeDescription(Description)
            Catch ex As Exception
                Return False
            End Try

            Return True
        End Function
#End Region

#Region "Functional set from Sub Class"
        ''' <summary>
        ''' Supplies the scheme name to MelleLioTag; this override and _UriTagType both return the
        ''' GE-240 text.
        ''' </summary>
        Protected Overrides ReadOnly Property _EncodingScheme() As String
            Get
                Return EncodingScheme
            End Get
        End Property

        Protected Overrides ReadOnly Property _UriTagType() As String
            Get
                Return UriTagType
            End Get
        End Property

        Protected Overloads Shared Sub ValidateFilterValue(ByVal FilterValue As FilterValues)
            ' Compares the enum as a number, rejecting the values above 7 that a cast from Byte
            ' can produce.
            If FilterValue < MinFilterValue Or MaxFilterValue < FilterValue Then
                Throw New TDSEncodingException(EncodingScheme, "FilterValue", FilterValue, _
                    MinFilterValue, MaxFilterValue)
            End If
        End Sub

        Protected Shared Function EncodeDescription(ByVal Description As String) As Byte()
            ' Length is checked before padding, so the empty string is rejected and 1 to 28
            ' characters pass on.
            If Description.Length < MinDescriptionRefLength Then
                Throw New TDSEncodingException(EncodingScheme, "Description", Description, _
                    "EPC-64 tags must have at least one Description character")
            End If

            If Description.Length > MaxDescriptionRefLength Then
                Throw New TDSEncodingException(EncodingScheme, "Description", Description, _
                    "Too many Description characters")
            End If

            ' Pads to the full field width; for example, "AB" becomes "AB" plus 26 spaces, so
            ' exactly 28 bytes are written.
            Description = Description.PadRight(MaxDescriptionRefLength, " "c)

            If Not Regex.IsMatch(Description, PrintableAscii28Pattern) Then
                Throw New TDSEncodingException(EncodingScheme, "Description", Description, _
                    "Includes symbol(s) that are not alphanumeric")
            End If

            ' ASCII encoding gives one byte per character, 28 bytes in all.
            Return System.Text.Encoding.ASCII.GetBytes(Description)
        End Function

        Protected Shared Function DecodeDescription(ByVal EncodedDescription() As Byte) As String
            ' The decoded text keeps its padding spaces; callers such as ToUri and GetID trim
            ' them.
            Dim Description As String = System.Text.Encoding.ASCII.GetString(EncodedDescription, 0, EncodedDescription.Length)

            If Not Regex.IsMatch(Description, PrintableAscii28Pattern) Then
                Throw New TDSEncodingException(EncodingScheme, "Description", Description, _
                    "Includes symbol(s) that are not alphanumeric")
            End If

            Return Description
        End Function

        Private Shared Function DecodeTagTypeIdentifier(ByVal Data As UInt64) As String
            Dim bw As ByteWriter = New ByteWriter(False)

            ' Only the low 16 bits of Data are kept, and ByteWriter turns them into the two bytes
            ' that become the two characters.
            bw.Write(CUShort(Data And UInt16.MaxValue))

            Return System.Text.Encoding.ASCII.GetString(bw.Data)
        End Function
#End Region

#Region "Nested Structures / Classes / Enumerations"
        ''' <remarks>
        ''' This is a 16-bit field that contains two (2) eight-bit ASCII characters. 
        ''' </remarks>
        Public Enum TagTypes As UInt16
            ''' <summary>
            ''' Each value is two ASCII codes: a digit (&amp;H30 is "0") followed by a space
            ''' (&amp;H20), matching the two-character tag type in a URI.
            ''' </summary>
            Container = &H3020
            Location_Level_1 = &H3120
            Location_Level_2 = &H3220
            _Reserved_3 = &H3320
            _Reserved_4 = &H3420
            _Reserved_5 = &H3520
        End Enum

        ''' <remarks>A 3-bit filter value carried in the low bits of the Application Family Identifier (AFI).
        ''' </remarks>
        Public Enum FilterValues As Byte
            SingleItem = &H0
            Grouping = &H1
            Pallet = &H2
            ''' <summary>
            ''' Filter values 3 to 7 are named as reserved, yet ValidateFilterValue still accepts
            ''' them.
            ''' </summary>
            [_Reserved_3] = &H3
            [_Reserved_4] = &H4
            [_Reserved_5] = &H5
            [_Reserved_6] = &H6
            [_Reserved_7] = &H7
        End Enum
#End Region
    End Class
End Namespace
