' Maps a LINQ to SQL row that holds a container's latest tag reading and up to three location
' names. It keeps the raw EPC string and its parsed encoding in step, so setting either one
' rewrites the other. The TagId column and XML element go through a string property that parses
' back into the encoding.
Imports System.Data.Linq.Mapping
Imports RenleTro.RFID.EPCglobal.TDS


Namespace RenleTro.GalaxyTrack.GE
<Serializable(), DebuggerDisplay("{ToString(),nq}"), Table(Name:="CurrentTagLocation")> _
Public Class CurrentTagLocation


    <Column(DbType:="varchar(28) NOT NULL", CanBeNull:=False, Name:="ContainerId")> _
    Public ContainerId As String

    <Column(DbType:="datetime NOT NULL", CanBeNull:=False, Name:="UpdatedTimestamp")> _
    Public UpdatedTimestamp As DateTime

    <Column(DbType:="varchar(100) NOT NULL", CanBeNull:=False, Name:="Location1")> _
    Public Location1 As String

    <Column(DbType:="varchar(100) NULL", CanBeNull:=True, Name:="Location2")> _
    Public Location2 As String

    <Column(DbType:="varchar(100) NULL", CanBeNull:=True, Name:="Location3")> _
    Public Location3 As String

    Protected mEPCData As String
    Protected mTagId As EPCEncoding

    Public Sub New()
    End Sub

    ''' <summary>
    ''' EPCData is assigned through its property so the tag encoding is parsed as well; only the
    ''' first location is filled.
    ''' </summary>
    Public Sub New(ByVal UpdatedTimestamp As DateTime, ByVal EPCData As String, ByVal ContainerId As String, ByVal Location1Name As String)
        Me.UpdatedTimestamp = UpdatedTimestamp
        Me.EPCData = EPCData
        Me.ContainerId = ContainerId
        Me.Location1 = Location1Name
        Me.Location2 = Nothing
        Me.Location3 = Nothing
    End Sub

    Public Property EPCData() As String
        Get
            Return mEPCData
        End Get
        Set(ByVal value As String)
            If (value IsNot Nothing) Then
                mEPCData = value
                Me.TagId = Nothing
                ' Because the TagId property is passed ByRef, Visual Basic calls its setter with
                ' the parsed value after the call returns, and that setter rewrites mEPCData from
                ' the encoding's URI.
                EPCEncoding.TryParseFromUri(value, Me.TagId)
            Else
                mEPCData = Nothing
                mTagId = Nothing
            End If
        End Set
    End Property

    <Xml.Serialization.XmlIgnore()> _
    Public Property TagId() As EPCEncoding
        Get
            Return mTagId
        End Get
        Set(ByVal value As EPCEncoding)
            If (value IsNot Nothing) Then
                mTagId = value
                ' The string is rebuilt from the encoding so both fields describe the same tag.
                mEPCData = mTagId.ToUri
            Else
                mTagId = Nothing
                mEPCData = Nothing
            End If
        End Set
    End Property

    <Xml.Serialization.XmlIgnore()> _
    Public ReadOnly Property ContainerTag() As GE240
        Get
            ' Gives Nothing when there is no tag or the tag is not a GE240.
            Return TryCast(Me.TagId, GE240)
        End Get
    End Property

    <Column(DbType:="varchar(65) NOT NULL", Name:="TagId"), Xml.Serialization.XmlElement("TagId")> _
    Protected Property XmlTagId() As String
        Get
            ' Gives Nothing when no tag is held.
            Return mTagId?.ToUri
        End Get
        Set(ByVal value As String)
            mTagId = Nothing
            ' The parsed value lands in TagId through its setter, which also fills mEPCData.
            EPCEncoding.TryParseFromUri(value, Me.TagId)
        End Set
    End Property

End Class
End Namespace
