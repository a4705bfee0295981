Imports System.IO
Imports RenleTro.Utility
Imports RenleTro.RFID.EPCglobal.TDS

Namespace RenleTro.GalaxyTrack.GE.MelleLio

''' <summary>
''' Base class for MelleLio tag types. Each subclass supplies its tag type through _UriTagType, and
''' every constructor ends in InitMelleLioTag.
''' </summary>
<System.Diagnostics.DebuggerDisplay("{ToString(),nq}")> _
<CLSCompliant(False)> _
Public MustInherit Class MelleLioTag
Inherits NonEPCTag

#Region " Constants "

Public Const UrnMelleLioNamespaceId As String = "mellelio"
Public Const UriMelleLioTagTypePrefix As String = "urn:mellelio:tag:"
Public Const UriMelleLioTagTypeRegexPattern As String = "[a-z]+-[0-9]+"
Public Const UriMelleLioTagBodyRegexPattern As String = ".+"
''' <summary>
''' This is the prefix, then the type pattern and the body pattern joined by ":", anchored at both
''' ends. For example, "urn:mellelio:tag:abc-12:xyz" matches.
''' </summary>
Public Const UriMelleLioTagEncodingRegexPattern As String = "^urn:mellelio:tag:[a-z]+-[0-9]+:.+$"
''' <summary>
''' Same as the full pattern without the "urn:mellelio:tag:" prefix, so "abc-12:xyz" matches.
''' </summary>
Public Const UriMelleLioTagEncodingRegexPatternTagShort As String = "^[a-z]+-[0-9]+:.+$"

#End Region ' Constants

Protected MustOverride ReadOnly Property _UriTagType() As String

#Region " MelleLioTag Constructors "

Protected Sub New()
    MyBase.New()
End Sub

''' ----------------------------------------------------------------------------
''' <summary>
''' Initializes a MelleLioTag with the given number of bits and an EPCData
''' array of the matching number of words.
''' </summary>
''' <param name="NumBits">The total number of bits in the encoding of the
'''          tag to be encoded.</param>
''' <param name="AFI">The value for the Application Family Identifier (AFI) field
'''         of the Gen2 PC word.</param>
''' ----------------------------------------------------------------------------
Protected Sub New(ByVal NumBits As Integer, ByVal AFI As Byte)
    ' The PC word and the EPCData array both take their word count from the same NumBits, so the
    ' two lengths agree.
    Dim Gen2PC As UInt16 = Gen2PCWord1.Create(GetNumEPCDataWords(NumBits), GE240.UseNSI, AFI)
    Dim EPCData() As UInt16 = CreateEPCDataArray(GetNumEPCDataWords(NumBits))
    InitMelleLioTag(NumBits, Gen2PC, EPCData)
End Sub

Protected Sub New(ByVal NumBits As Integer, ByVal AFI As Byte, ByVal Header As Byte, ByVal SubHeader As Byte)
    Dim Gen2PC As UInt16 = Gen2PCWord1.Create(GetNumEPCDataWords(NumBits), GE240.UseNSI, AFI)
    Dim EPCData() As UInt16 = CreateEPCDataArray(GetNumEPCDataWords(NumBits), Header, SubHeader)
    InitMelleLioTag(NumBits, Gen2PC, EPCData)
End Sub

Protected Sub New(ByVal NumBits As Integer, ByVal AFI As Byte, ByVal EPCData() As UInt16)
    Dim Gen2PC As UInt16 = Gen2PCWord1.Create(GetNumEPCDataWords(NumBits), GE240.UseNSI, AFI)
    InitMelleLioTag(NumBits, Gen2PC, EPCData)
End Sub

Protected Sub New(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16)
    InitMelleLioTag(NumBits, Gen2PC, EPCData)
End Sub

#End Region ' MelleLio Constructors

#Region " Properties and Methods Specific to the MelleLioTag Class "

Protected Sub InitMelleLioTag(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16)
    InitNonEPCTag(NumBits, Gen2PC, EPCData)
End Sub

Protected Sub InitMelleLioTagIgnoreNSI(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16)
    InitNonEPCTagIgnoreNSI(NumBits, Gen2PC, EPCData)
End Sub

''' <summary>
''' The base initialisation runs before the checks, so a mismatch throws only after the fields are
''' set. Both checks read the EPCData argument that was passed in.
''' </summary>
Protected Sub InitMelleLioTag(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16, ByVal ExpectedHeaderByte As Byte, ByVal ExpectedSubHeaderByte As Byte)
    InitMelleLioTag(NumBits, Gen2PC, EPCData)
    ' Header is the part of the word at EPCDataIndexHeader above EPCDataIndexHeaderShift.
    Dim HeaderByte As Byte = CByte(EPCData(EPCDataIndexHeader) >> EPCDataIndexHeaderShift)
    Dim SubHeaderByte As Byte
    If HeaderByte <> ExpectedHeaderByte Then
        Dim HeaderMsg As String = String.Format("", HeaderByte, ExpectedHeaderByte)
        Throw New ArgumentException(HeaderMsg, "")
    End If
    ' SubHeader is the part of its word that ReservedByteMask keeps.
    SubHeaderByte = CByte(EPCData(EPCDataIndexSubHeader) And ReservedByteMask)
    If SubHeaderByte <> ExpectedSubHeaderByte Then
        Dim SubHeaderMsg As String = String.Format("", SubHeaderByte, ExpectedSubHeaderByte)
        Throw New ArgumentException(SubHeaderMsg, "")
    End If
End Sub

''' <summary>
''' NumWords must be at least 1 because the header word is written by index. Every other word stays
''' zero.
''' </summary>
Protected Shared Overloads Function CreateEPCDataArray(ByVal NumWords As Integer, ByVal Header As Byte, ByVal SubHeader As Byte) As UInt16()
    Dim EPCData(NumWords - 1) As UInt16
    ' SubHeader is ORed in without masking, so its bits must stay clear of the shifted Header
    ' bits.
    EPCData(EPCDataIndexHeader) = (CUShort(Header) << EPCDataIndexHeaderShift) Or SubHeader
    Return EPCData
End Function

#End Region ' Properties and Methods Specific to the MelleLioTag Class

#Region " Properties and Methods that Override Base Class NonEPCTag Methods "

Public ReadOnly Property Header() As Byte
  Get
    If (mEPCData.Length <= EPCDataIndexHeader) Then
       Throw New InvalidDataException(EPCDataTooShortMessage)
    End If
    Return CByte(mEPCData(EPCDataIndexHeader) >> EPCDataIndexHeaderShift)
  End Get
End Property

Public ReadOnly Property SubHeader() As Byte
  Get
    If (mEPCData.Length <= EPCDataIndexSubHeader) Then
       Throw New InvalidDataException(EPCDataTooShortMessage)
    End If
    Return CByte(mEPCData(EPCDataIndexSubHeader) And ReservedByteMask)
  End Get
End Property

Public Overrides ReadOnly Property UriTagPrefix() As String
  Get
    Dim TagType As String = _UriTagType
    ' When a subclass reports no tag type, the prefix is Nothing rather than a string.
    If TagType Is Nothing Then
       Return Nothing
    End If
    Return "" & TagType & ""
  End Get
End Property
#End Region ' Methods that Override Base Class NonEPCTag Properties and Methods

End Class

End Namespace
