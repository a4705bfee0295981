Imports RenleTro.GalaxyTrack.GE
Imports RenleTro.RFID.EPCglobal.TDS

Public Class TagDataTests

    ' Pallet (AFI &HC2), tag type "1 ", description "DOCK-07": the PC and EPC words a reader reports.
    Private Const DockUri As String = "urn:mellelio:tag:GE-240:2.1.DOCK-07"
    ''' <summary>
    ''' The PC word that goes with DockWords. The pair serves as a reader's raw report of the
    ''' DockUri tag.
    ''' </summary>
    Private Const DockPC As UInt16 = &H79C2US
    ''' <summary>
    ''' Fifteen EPC words, compared whole against a GE240's EPCData.
    ''' </summary>
    Private Shared ReadOnly DockWords As UInt16() = {&H3120US, &H444FUS, &H434BUS, &H2D30US, &H3720US,
        &H2020US, &H2020US, &H2020US, &H2020US, &H2020US, &H2020US, &H2020US, &H2020US, &H2020US, &H2020US}

    ''' <summary>
    ''' xUnit builds a new instance for every test, so the factory is registered before each one.
    ''' Decoding through EPCMemory and the base URI parser depends on that registration.
    ''' </summary>
    Public Sub New()
        GE240Factory.Register()
    End Sub

    <Fact>
    Public Sub BuildsFromFieldsAndReadsThemBack()
        ' Pallet and Location_Level_1 give the "2.1" part of DockUri. The description is held
        ' padded to 28 characters, but GetID returns it unpadded.
        Dim tag As New GE240(GE240.FilterValues.Pallet, GE240.TagTypes.Location_Level_1, "DOCK-07")
        Assert.Equal(GE240.FilterValues.Pallet, tag.FilterValue)
        Assert.Equal(GE240.TagTypes.Location_Level_1, tag.TagType)
        Assert.Equal("1 ", tag.TagTypeIdentifier)
        Assert.Equal("DOCK-07".PadRight(28), tag.Description)
        Assert.Equal("DOCK-07", tag.GetID())
        Assert.Equal(DockPC, tag.Gen2PC)
        Assert.Equal(DockWords, tag.EPCData)
        Assert.Equal(DockUri, tag.ToUri())
    End Sub

    <Fact>
    Public Sub ParsesLongAndShortUriAndWritesItBack()
        ' Long and short forms parse to equal tags, "1.0" gives Grouping and Container, and the
        ' description may contain spaces, dots and colons.
        Dim longForm As GE240 = GE240.ParseTagEncodingURI("urn:mellelio:tag:GE-240:1.0.BOX 12.A:B")
        Dim shortForm As GE240 = GE240.ParseTagEncodingURI("GE-240:1.0.BOX 12.A:B")
        Assert.Equal(GE240.FilterValues.Grouping, longForm.FilterValue)
        Assert.Equal(GE240.TagTypes.Container, longForm.TagType)
        Assert.Equal("BOX 12.A:B", longForm.GetID())
        Assert.Equal("urn:mellelio:tag:GE-240:1.0.BOX 12.A:B", longForm.ToUri())
        Assert.True(longForm.Equals(shortForm))
        Dim parsed As EPCEncoding = Nothing
        ' The base EPCEncoding parser must reach GE240 through the registered factory and print
        ' the URI back unchanged.
        Assert.True(EPCEncoding.TryParseFromUri(DockUri, parsed))
        Assert.Equal(DockUri, parsed.ToString())
    End Sub

    <Fact>
    Public Sub DecodesReaderWordsThroughTheRegisteredFactory()
        ' GetCopy turns the raw PC and words into a GE240 through the registered factory.
        Dim decoded As GE240 = TryCast(New EPCMemory(DockPC, DockWords).GetCopy(), GE240)
        Assert.NotNull(decoded)
        Assert.Equal(DockUri, decoded.ToUri())
        Assert.True(decoded.Equals(GE240.TryConvertTagDataToGE240(DockPC, DockWords)))
        Dim copy As GE240 = DirectCast(decoded.Clone(), GE240)
        ' Changing the clone's filter value changes its PC word and moves it before the original.
        ' The original's PC stays DockPC, so the clone does not share state.
        copy.FilterValue = GE240.FilterValues.SingleItem
        Assert.Equal(&H79C0US, copy.Gen2PC)
        Assert.True(GE240.Compare(copy, decoded) < 0)
        Assert.Equal(DockPC, decoded.Gen2PC)
        ' A toggle-0 EPC that no factory claims stays raw data.
        Dim raw As EPCEncoding = New EPCMemory(&H1800US, New UInt16() {&H3074US, &H257BUS, &HF719US}).GetCopy()
        Assert.Null(TryCast(raw, GE240))
        ' Three 16-bit words make the 48 in the raw URI, followed by their hex. Parsing it back
        ' compares equal.
        Assert.Equal("urn:epc:raw:48.x3074257BF719", raw.ToUri())
        Dim parsed As EPCEncoding = Nothing
        Assert.True(EPCEncoding.TryParseFromUri(raw.ToUri(), parsed))
        Assert.Equal(0, EPCEncoding.Compare(raw, parsed))
    End Sub

    <Fact>
    Public Sub RejectsBadDescriptionFilterValueAndAfi()
        ' An empty description, a 29-character one, a non-ASCII character and filter value 8 all
        ' fail in the constructor. A 28-character description, the padded length above, is the
        ' longest allowed.
        Assert.Throws(Of TDSEncodingException)(Function() New GE240(GE240.FilterValues.Pallet, GE240.TagTypes.Container, ""))
        Assert.Throws(Of TDSEncodingException)(Function() New GE240(GE240.FilterValues.Pallet, GE240.TagTypes.Container, New String("X"c, 29)))
        Assert.Throws(Of TDSEncodingException)(Function() New GE240(GE240.FilterValues.Pallet, GE240.TagTypes.Container, "CAFÉ"))
        Assert.Throws(Of TDSEncodingException)(Function() New GE240(CType(8, GE240.FilterValues), GE240.TagTypes.Container, "BOX"))
        ' A PC word other than DockPC is refused outright by the factory. Through EPCMemory it,
        ' and fifteen zero words, decode to something other than a GE240.
        Assert.Throws(Of ArgumentException)(Function() GE240Factory.Instance.Create(&H7901US, DockWords))
        Assert.Null(TryCast(New EPCMemory(&H7901US, DockWords).GetCopy(), GE240))
        Assert.Null(TryCast(New EPCMemory(&H79C0US, New UInt16(14) {}).GetCopy(), GE240))
    End Sub

    <Fact>
    Public Sub TagObservationSurvivesXmlAndClone()
        ' Each copy, from XML and from Clone, must keep the timestamp, tag id, EPC data and string
        ' form.
        Dim obs As New TagObservation(New DateTime(2024, 5, 6, 7, 8, 9), DockUri, "R1", 2, -41, "Dock", TagObservation.ObservationType.Visibility)
        For Each copy As TagObservation In {TagObservation.Deserialize(obs.XmlSerialize()), obs.Clone()}
            Assert.Equal(obs.Timestamp, copy.Timestamp)
            Assert.Equal(obs.TagId, copy.TagId)
            Assert.Equal(obs.EPCData, copy.EPCData)
            Assert.Equal(obs.ToString(), copy.ToString())
        Next
    End Sub

    <Fact>
    Public Sub CurrentTagLocationKeepsEPCDataAndTagIdInStep()
        ' Setting EPCData parses it into TagId, and setting TagId writes EPCData and the XmlTagId
        ' column. An unparsable string clears all three.
        Dim row As New LocationRow With {.EPCData = DockUri}
        Assert.Equal(DockUri, DirectCast(row.TagId, GE240).ToUri())
        row.TagId = New GE240(GE240.FilterValues.SingleItem, GE240.TagTypes.Container, "BOX 3")
        Assert.Equal("urn:mellelio:tag:GE-240:0.0.BOX 3", row.EPCData)
        Assert.Equal(row.EPCData, row.Column)
        row.Column = DockUri
        Assert.Equal(DockUri, row.EPCData)
        Assert.Equal("DOCK-07", row.ContainerTag.GetID())
        row.EPCData = "not a tag"
        Assert.Null(row.TagId)
        Assert.Null(row.EPCData)
        Assert.Null(row.Column)
    End Sub

    ''' <summary>
    ''' Exposes XmlTagId as Column, so the test can write the column the way the data layer does.
    ''' </summary>
    Private Class LocationRow
        Inherits CurrentTagLocation

        ' The TagId column as LINQ to SQL reads and writes it.
        Public Property Column As String
            Get
                Return XmlTagId
            End Get
            Set(value As String)
                XmlTagId = value
            End Set
        End Property
    End Class

End Class
