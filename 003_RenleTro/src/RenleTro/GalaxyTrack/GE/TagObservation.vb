' Holds one read of a tag by a reader antenna: when it happened, which reader and antenna, where,
' the signal strength and the kind of observation. The full constructor splits the raw tag string
' into a tag id and a container tag, and decodes the container part from hex to ASCII when it can.
' TagId and EPCData are two views of one value, and their setters keep both backing fields equal.
' XmlTagId and Clone work on the fields directly, and XML round trips go through XmlHelper.
' ObsType can be carried as a single letter through ObservationTypeToChar and SetObsType.
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Runtime.Serialization
Imports System.Text
Imports RenleTro.Utility
Imports RenleTro.RFID.EPCglobal.TDS

Namespace RenleTro.GalaxyTrack.GE

<Serializable()> _
<System.Diagnostics.DebuggerDisplay("{ToString(),nq}")> _
<DataContract()> _
Public Class TagObservation

#Region " Constants "

#End Region ' Constants

#Region " Variables "

    ''' <summary>
    ''' Kept out of XML, and without DataMember it is also left out of DataContract serialization,
    ''' so it survives neither round trip.
    ''' </summary>
    <XmlIgnore()> _
    Public RecordId As Int64

    ''' <summary>
    ''' The DataMember Order values run from 0 to 6 across these fields and EPCData, with EPCData at
    ''' 1 between Timestamp and ReaderId.
    ''' </summary>
    <DataMember(IsRequired:=True, Order:=0)> _
    Public Timestamp As DateTime
    <DataMember(IsRequired:=True, Order:=2)> _
    Public ReaderId As String
    <DataMember(IsRequired:=True, Order:=3)> _
    Public Antenna As Int32
    <DataMember(IsRequired:=True, Order:=4)> _
    Public LocationName As String
    <DataMember(IsRequired:=True, Order:=5)> _
    Public RSSI As SByte
    <DataMember(IsRequired:=True, Order:=6)> _
    Public ObsType As ObservationType

    Protected mEPCData As String = Nothing
    Protected mTagId As String = Nothing
    Protected mContainerTag As String = Nothing


#End Region ' Variables

#Region " Constructors "

Public Sub New()

End Sub

''' ----------------------------------------------------------------------------
''' <summary>
''' Initializes a new instance of the TagObservation class.
''' </summary>
''' ----------------------------------------------------------------------------
Public Sub New(ByVal Timestamp As DateTime, ByVal EPCTag As String, ByVal ReaderId As String, ByVal Antenna As Int32, ByVal RSSI As SByte, ByVal LocationName As String, ByVal ObsType As ObservationType)
    ' Twelve bytes, filled from the 24 hex digits at the start of the container part.
    Dim ContainerBytes(11) As Byte
    Me.Timestamp = Timestamp
    TagId = EPCTag
    Me.ReaderId = ReaderId
    Me.Antenna = Antenna
    Me.RSSI = RSSI
    Me.LocationName = LocationName
    Me.ObsType = ObsType
    If EPCTag.StartsWith("") Then
        ' Drops the first two characters; going through the TagId setter also sets mEPCData to the
        ' same string.
        TagId = Mid(EPCTag, 3)
        ' The container part is everything from character 27 onward, so it overlaps the tag id
        ' taken just above.
        mContainerTag = Mid(EPCTag, 27)
        If Len(ContainerTag) >= 24 Then
            ' If any pair is not valid hex, the exception is swallowed and mContainerTag keeps the
            ' raw text from character 27.
            Try
                Dim HexByte As String
                For i As Integer = 0 To 11
                    HexByte = Mid(ContainerTag, i * 2 + 1, 2)
                    ' Each pair of characters is one base-16 byte, for example "41" gives 65, the
                    ' ASCII code of 'A'; characters after the first 24 are dropped once decoding
                    ' succeeds.
                    ContainerBytes(i) = Convert.ToByte(HexByte, 16)
                Next
                mContainerTag = New String(Encoding.ASCII.GetChars(ContainerBytes))
            Catch ex As Exception
            End Try
        End If
    End If
End Sub
#End Region ' Constructors

#Region " Properties "

''' ----------------------------------------------------------------------------
''' <summary>
''' Gets or sets the tag EPC data.
''' </summary>
''' -------------------------------
<DataMember(IsRequired:=True, Order:=1)> _
Public Property EPCData() As String
    Get
        Return mEPCData
    End Get
    Set(ByVal value As String)
        ' A non-null value reaches both fields through the TagId setter, while Nothing clears
        ' both.
        If (value IsNot Nothing) Then
            mEPCData = value
            TagId = value
        Else
            mEPCData = Nothing
            mTagId = Nothing
        End If
    End Set
End Property

''' ----------------------------------------------------------------------------
''' <summary>
''' Gets or sets the tag id.
''' </summary>
''' -------------------------------
<XmlIgnore()> _
Public Property TagId() As String
    Get
        Return mTagId
    End Get
    Set(ByVal value As String)
        If (value IsNot Nothing) Then
            mTagId = value
            mEPCData = value
        Else
            mTagId = Nothing
            mEPCData = Nothing
        End If
    End Set
End Property


<XmlIgnore()> _
Public ReadOnly Property ContainerTag() As String
    Get
        Return mContainerTag
    End Get
End Property

''' <summary>
''' Writes only mTagId, so unlike the TagId setter it can leave mEPCData holding a different value.
''' </summary>
<XmlElement("TagId")> _
Protected Property XmlTagId() As String
    Get
        Return mTagId
    End Get
    Set(ByVal value As String)
        mTagId = value
    End Set
End Property

Public ReadOnly Property TagAsString() As String
    Get
        ' Falls back to mEPCData, which can differ only when a field was set without the paired
        ' setter, as XmlTagId and Clone do.
        Return If(mTagId IsNot Nothing, mTagId, mEPCData)
    End Get
End Property

Public Enum ObservationType As Integer
    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Unknown
    '''  0 (0x00)
    ''' </summary>
    ''' ----------------------------------------------------------------------------
    Unknown = 0
    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' [I]nitialize
    '''  1 (0x01)
    ''' </summary>
    ''' ----------------------------------------------------------------------------
    Initialize
    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' [F]ailed Tag
    '''  2 (0x02)
    ''' </summary>
    ''' ----------------------------------------------------------------------------
    FailedTag

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' [V]isibility
    '''  3 (0x03)
    ''' </summary>
    ''' ----------------------------------------------------------------------------
    Visibility
    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' [M]odified
    '''  4 (0x04)
    ''' </summary>
    ''' ----------------------------------------------------------------------------
    Modified
End Enum


Public Shared Function ObservationTypeToChar(ByVal ObsType As ObservationType) As Char
    Select Case ObsType
        Case ObservationType.Initialize
            Return "I"c
        Case ObservationType.FailedTag
            Return "F"c
        Case ObservationType.Visibility
            Return "V"c
        Case ObservationType.Modified
            Return "M"c
    End Select
    ' Unknown and any value outside the defined members both fall through to "U".
    Return "U"c ' ObservationType.Unknown
End Function

Public ReadOnly Property ObsTypeAsChar() As Char
    Get
        Return ObservationTypeToChar(ObsType)
    End Get
End Property

Public Sub SetObsType(ByVal value As Char)
    Select Case value
        Case "I"c
            ObsType = ObservationType.Initialize
        Case "F"c
            ObsType = ObservationType.FailedTag
        Case "V"c
            ObsType = ObservationType.Visibility
        Case "M"c
            ObsType = ObservationType.Modified
        ' Any other character, including "U" and lowercase letters, maps to Unknown, so
        ' ObservationTypeToChar followed by SetObsType gives back every defined member.
        Case Else
            ObsType = ObservationType.Unknown
    End Select
End Sub
#End Region ' Properties

#Region " Methods "

Public Function Clone() As TagObservation
    Dim tob As New TagObservation()
    tob.Timestamp = Me.Timestamp

    ' Copies the backing fields directly rather than through the setters, so a TagId that differs
    ' from EPCData is kept as it is.
    tob.mEPCData = Me.mEPCData
    tob.mTagId = Me.mTagId
    tob.mContainerTag = Me.mContainerTag

    tob.ReaderId = Me.ReaderId
    tob.Antenna = Me.Antenna
    tob.LocationName = Me.LocationName
    tob.RSSI = Me.RSSI
    tob.ObsType = Me.ObsType
    Return tob

End Function

Public Function XmlSerialize() As String
    Return XmlHelper.XmlSerialize(Me)
End Function

Public Shared Function Deserialize(ByVal XmlText As String) As TagObservation
    Return XmlHelper.XmlDeserialize(Of TagObservation)(XmlText)
End Function

Public Overrides Function ToString() As String
    ' Shows TagAsString rather than EPCData, and leaves out RecordId and ContainerTag.
    Return String.Format("Timestamp={0}, TagID={1}, ReaderId={2}, Antenna={3}, ObsType={4}, LocationName={5}, RSSI={6}", Timestamp, TagAsString, ReaderId, Antenna, ObsType, LocationName, RSSI)

End Function
#End Region ' Methods

End Class

End Namespace
