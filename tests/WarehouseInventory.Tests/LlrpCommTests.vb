Imports RenleTro.RFID.EPCglobal.LLRP
Imports RenleTro.RFID.Impinj.LLRP

Public Class LlrpCommTests

    ''' <summary>
    ''' Turns a hex string into bytes and ignores spaces, so "0A 1F" becomes "0A1F", which is 4 \ 2
    ''' = 2 pairs giving {10, 31}. The integer division drops an odd trailing digit, and a pair that
    ''' is not hex makes Convert.ToByte throw.
    ''' </summary>
    Private Shared Function Hex(ByVal Text As String) As Byte()
        Text = Text.Replace(" ", "")
        Return Enumerable.Range(0, Text.Length \ 2).Select(Function(i) Convert.ToByte(Text.Substring(i * 2, 2), 16)).ToArray()
    End Function

    ''' <summary>
    ''' The expected bytes list the three children in the order they were added to each
    ''' SubParameters list.
    ''' </summary>
    <Fact>
    Public Sub ROSpec_EncodesToLlrpLayout()
        ' A small ROSpec as LLRPControl builds it.
        Dim Bound As New ROBoundarySpec
        Bound.ROSpecStartTrigger = New ROSpecStartTrigger(ROSpecStartTriggerType.Immediate)
        Bound.ROSpecStopTrigger = New ROSpecStopTrigger(ROSpecStopTriggerType.Null, 0)
        Dim AI As New AISpec
        AI.AntennaIDs.Add(1)
        AI.AntennaIDs.Add(2)
        AI.SubParameters.Add(New AISpecStopTrigger(AISpecStopTriggerType.Duration, 1000))
        AI.SubParameters.Add(New InventoryParameterSpec(1, AirProtocols.EPCGlobalClass1Gen2))
        Dim Sel As New TagReportContentSelector
        Sel.EnableAntennaID = True
        Sel.EnablePeakRSSI = True
        Sel.EnableTagSeenCount = True
        Sel.SubParameters.Add(New C1G2EPCMemorySelector(True, True))
        Dim Report As New ROReportSpec(ROReportTriggerType.Upon_N_Tags_Or_End_Of_ROSpec, 1)
        Report.SubParameters.Add(Sel)
        Dim Spec As New ROSpec(14220, 0, ROSpecState.Disabled)
        Spec.SubParameters.Add(Bound)
        Spec.SubParameters.Add(AI)
        Spec.SubParameters.Add(Report)

        ' Each TLV header is a 16-bit type and a 16-bit length that counts the header and every
        ' nested parameter. So the ROSpec's 0x48 = 72 is its own 10 bytes plus 18 + 26 + 18 for
        ' its children, and 0x378C is 14220.
        Dim Expected() As Byte = Hex(
            "00B1 0048 0000378C 00 00" &                        ' ROSpec 177: ID 14220, priority 0, Disabled
            "00B2 0012" &                                       ' ROBoundarySpec 178
            "00B3 0005 01" &                                    '   ROSpecStartTrigger 179: Immediate
            "00B6 0009 00 00000000" &                           '   ROSpecStopTrigger 182: Null, 0
            "00B7 001A 0002 0001 0002" &                        ' AISpec 183: antennas 1, 2
            "00B8 0009 01 000003E8" &                           '   AISpecStopTrigger 184: Duration 1000
            "00BA 0007 0001 01" &                               '   InventoryParameterSpec 186: 1, C1G2
            "00ED 0012 02 0001" &                               ' ROReportSpec 237: N_Tags_Or_End_Of_ROSpec, N=1
            "00EE 000B 1480" &                                  '   TagReportContentSelector 238: antenna, RSSI, count
            "015C 0005 C0")                                     '     C1G2EPCMemorySelector 348: CRC, PC
        Assert.Equal(Expected, Spec.Encode())
    End Sub

    <Fact>
    Public Sub RO_ACCESS_REPORT_DecodesBothEpcForms()
        ' 0x043D holds version 1 and type 61 in its low ten bits. The length 0x56 = 86 is the
        ' 10-byte header plus TagReportData of 25 and 51 bytes. The first carries its EPC as a TV
        ' parameter and the second as a TLV EPCData with a bit count, so both decoding paths run.
        Dim Data() As Byte = Hex(
            "043D 00000056 00000007" &                              ' RO_ACCESS_REPORT 61, 86 bytes, ID 7
            "00F0 0019" &                                           ' TagReportData 240
            "8D 300833B2DDD9014000000001" &                         '   EPC-96 (TV 13)
            "81 0001 86 C4 88 0003" &                               '   AntennaID 1, PeakRSSI -60, TagSeenCount 3
            "00F0 0033" &                                           ' TagReportData 240
            "00F1 0012 0060 E2003412B802011A22000A55" &             '   EPCData 241: 96 bits
            "8C 3000 81 0002 86 B5 88 0001" &                       '   C1G2_PC, AntennaID 2, PeakRSSI -75, count 1
            "03FF 0012 0000651A 00000037 0002 E280 110B")           '   ImpinjSerializedTID (25882/55)
        ' IsType fails unless exactly RO_ACCESS_REPORT came back, and it returns the cast value.
        Dim Report As RO_ACCESS_REPORT = Assert.IsType(Of RO_ACCESS_REPORT)(Message.Decode(Data))
        Assert.Equal(7UI, Report.MessageID)
        Assert.Equal(2, Report.TagReportData.Count)

        Dim First As TagReportData = Report.TagReportData(0)
        ' The 12 EPC bytes become six big-endian words, so 30 08 reads as &H3008.
        Assert.Equal(New UInt16() {&H3008, &H33B2, &HDDD9, &H140, 0, 1}, First.EPC)
        Assert.Equal(CType(1US, UInt16?), First.AntennaID)
        ' PeakRSSI is a signed byte, so 0xC4 = 196 reads as 196 - 256 = -60.
        Assert.Equal(CType(-60, SByte?), First.PeakRSSI)
        Assert.Equal(CType(3US, UInt16?), First.TagSeenCount)
        ' The first report has no PC parameter, so the nullable stays Nothing rather than zero.
        Assert.Null(First.C1G2_PC)

        Dim Second As TagReportData = Report.TagReportData(1)
        Assert.Equal(New UInt16() {&HE200, &H3412, &HB802, &H11A, &H2200, &HA55}, Second.EPC)
        Assert.Equal(CType(&H3000US, UInt16?), Second.C1G2_PC)
        Assert.Equal(CType(2US, UInt16?), Second.AntennaID)
        Assert.Equal(CType(-75, SByte?), Second.PeakRSSI)
        Assert.Equal(CType(1US, UInt16?), Second.TagSeenCount)
        ' Single fails unless exactly one sub-parameter is left. So PC, antenna, RSSI and count
        ' must land in their typed properties, and only the vendor TID parameter stays in
        ' SubParameters.
        Dim Tid As ImpinjSerializedTID = Assert.IsType(Of ImpinjSerializedTID)(Assert.Single(Second.SubParameters))
        Assert.Equal(New UInt16() {&HE280, &H110B}, Tid.TID)
    End Sub

    ''' <summary>
    ''' The message length 0x14 = 20 matches the bytes given, so the failure must come from the
    ''' nested TagReportData overrunning it. ThrowsAny also accepts exceptions derived from
    ''' IOException.
    ''' </summary>
    <Fact>
    Public Sub TruncatedMessage_IsRejected()
        ' The TagReportData claims 25 bytes but the message ends after 10 of them.
        Assert.ThrowsAny(Of IO.IOException)(Function() Message.Decode(Hex("043D 00000014 00000001 00F0 0019 8D 300833B2DD")))
    End Sub

    ''' <summary>
    ''' A never-connected LLRPComm must answer every command with False or Nothing outputs instead
    ''' of throwing, and Disconnect on it must also return quietly.
    ''' </summary>
    <Fact>
    Public Sub NotConnected_CommandsFailWithoutThrowing()
        Dim Comm As New LLRPComm
        Dim Caps As List(Of Parameter) = Nothing
        Dim Response As Message = Nothing
        Dim Err As ERROR_MESSAGE = Nothing
        Assert.False(Comm.IsConnected)
        Assert.False(Comm.Reset())
        Assert.False(Comm.AddROSpec(New ROSpec(1, 0, ROSpecState.Disabled)))
        Assert.False(Comm.GetReaderConfig(GetReaderConfigRequestedData.ReaderCapabilities, Caps, 0, 0, 0))
        Assert.Null(Caps)
        Assert.False(Comm.PollReader())
        Comm.SendMessage(New IMPINJ_ENABLE_EXTENSIONS(IMPINJ_Parameters.Enable_Extensions), Response, Err)
        Assert.Null(Response)
        Assert.Null(Err)
        Comm.Disconnect()
    End Sub
End Class
