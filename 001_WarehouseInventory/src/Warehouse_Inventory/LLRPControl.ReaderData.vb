Imports RenleTro.Logger
Imports RenleTro.RFID.EPCglobal.TDS
Imports RenleTro.RFID.EPCglobal.LLRP
Imports RenleTro.RFID.Impinj.LLRP

Namespace Warehouse_Inventory
Partial Public Class LLRPControl

    ''' <summary>
    ''' The ROSpec bound of the timed reads is the longest ReadTag (a UInt16 of ms), so it never
    ''' cuts a read short; the AISpec value goes out with a Null trigger, which the reader ignores.
    ''' </summary>
    Protected Const DesiredRfidDurationTime_ms As UInt32 = 65535
    Protected Const DesiredAiDurationTime_ms As UInt32 = 0
    ''' <summary>
    ''' Mode 0's third singulation value, which LLRP carries as TagTransitTime; a low Gen2 initial Q.
    ''' </summary>
    Protected Const ReaderInitialQ_Low As UInt32 = 4

    ''' <summary>
    ''' What each tag report carries. Antenna, peak RSSI and seen count are read from it; the
    ''' rest is left out.
    ''' </summary>
    Protected NotInheritable Class TagRptReturnData
        Public Const EnableROSpecID As Boolean = False
        Public Const EnableSpecIndex As Boolean = False
        Public Const EnableInvParamSpecID As Boolean = False
        Public Const EnableAntennaID As Boolean = True
        Public Const EnableChannelIndex As Boolean = False
        Public Const EnablePeakRSSI As Boolean = True
        Public Const EnableFirstSeenTimestamp As Boolean = False
        Public Const EnableLastSeenTimestamp As Boolean = False
        Public Const EnableTagSeenCount As Boolean = True
        Public Const EnableAccessSpecID As Boolean = False
    End Class

    ''' <summary>
    ''' Asks the control thread to read the reader's configuration again (the hubs come only with the
    ''' whole configuration, so RequestedData is not used); ConnectionStatusChanged is raised again when
    ''' a hub's state has changed.
    ''' </summary>
    Public Sub GetCapabilities(ByVal RequestedData As Integer)
        mEventQueue.TryEnqueue(New CtrlEvent(CtrlEventId.GetReaderStatus, RequestedData))
    End Sub

    Private Sub HandleGetReaderStatus()
        Dim Before As String = HubStates()
        If (GetReaderConfiguration() = SUCCESS) AndAlso (HubStates() <> Before) Then
            RaiseEvent ConnectionStatusChanged(Me, True)
        End If
    End Sub

    Private Function HubStates() As String
        Return String.Join(",", mRdrConfig.HubConfigurations.Values.Select(Function(Hub) String.Concat(Hub.HubID, ":", Hub.Connected, "/", Hub.Fault)))
    End Function

    ''' <summary>
    ''' Turns the reports into TagActivity items: each goes on the tag queue (waiting for room, unless
    ''' the control is stopping), and the list is raised as RFIDTagsRead through the event queue. A
    ''' report that cannot be read is logged and skipped.
    ''' </summary>
    Protected Sub HandleTagReportDataList(ByVal TagReportDataList As List(Of TagReportData))
        If (TagReportDataList Is Nothing) Then Return
        Dim TagList As New List(Of TagActivity)
        For Each trd As TagReportData In TagReportDataList
            Try
                Dim EPCMem As New EPCMemory(If(trd.C1G2_PC, CUShort(trd.EPC.Length << 11)), trd.EPC)
                Dim TID As List(Of UInt16) = Nothing
                Dim SerialTID As ImpinjSerializedTID = trd.SubParameters.OfType(Of ImpinjSerializedTID)().FirstOrDefault()
                If (SerialTID IsNot Nothing) Then
                    TID = SerialTID.TID
                Else
                    Dim ReadResult As C1G2ReadOpSpecResult = trd.SubParameters.OfType(Of C1G2ReadOpSpecResult)().FirstOrDefault(Function(r) r.OpSpecID = 1)
                    If (ReadResult IsNot Nothing) Then TID = ReadResult.ReadData
                End If
                Dim Tag As New TagActivity(EPCMem, trd.AntennaID.GetValueOrDefault, trd.PeakRSSI.GetValueOrDefault, Me.SerialNumber, TID, CInt(If(trd.TagSeenCount, 1US)))
                Do Until mTagQueue.TryEnqueue(Tag, ThreadSleep) OrElse Me.ShutdownEvent.WaitOne(0, False)
                Loop
                TagList.Add(Tag)
            Catch ex As Exception
                LOG.Add(LogLevel.Warning, "LLRPControl.HandleTagReportDataList: Exception: `0`", ex.Message)
            End Try
        Next
        If (TagList.Count > 0) Then
            mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.TagsRead, TagList))
        End If
    End Sub

    ''' <summary>
    ''' Reads the capabilities into mRdrCap (the transmit power table into FrequencyTable, the receive
    ''' sensitivity table into PowerTable, raw LLRP values as keys), then the configuration.
    ''' </summary>
    Protected Function GetReaderCapabilities() As Boolean
        Dim Caps As List(Of Parameter) = Nothing
        If (mLLRPComm.GetReaderConfig(GetReaderConfigRequestedData.ReaderCapabilities, Caps, 0, 0, 0) = FAILED) Then
            LOG.Add(LogLevel.Warning, "LLRPControl.GetReaderCapabilities: Failed")
            Return FAILED
        End If
        mRdrCap.FrequencyTable.ClearFrequencyEntries()
        mRdrCap.PowerTable.ClearEntries()
        For Each Parm As Parameter In Caps
            If (TypeOf Parm Is GeneralDeviceCapabilities) Then
                Dim GenDevCap As GeneralDeviceCapabilities = CType(Parm, GeneralDeviceCapabilities)
                mRdrCap.MaxSupportedAntennas = GenDevCap.MaxNumberOfAntennaSupported
                mRdrCap.DeviceManufacturer = GenDevCap.DeviceManufacturerName
                mRdrCap.ModelName = GenDevCap.ModelName
                mRdrCap.FirmwareVersion = GenDevCap.ReaderFirmwareVersion
                For Each Entry As ReceiveSensitivityTableEntry In GenDevCap.SubParameters.OfType(Of ReceiveSensitivityTableEntry)()
                    mRdrCap.PowerTable.SetEntry(Entry.Index, CUShort(Entry.ReceiveSensitivityValue))
                Next
            ElseIf (TypeOf Parm Is RegulatoryCapabilities) Then
                For Each UHFBandCap As UHFBandCapabilities In Parm.SubParameters.OfType(Of UHFBandCapabilities)()
                    For Each Entry As TransmitPowerLevelTableEntry In UHFBandCap.SubParameters.OfType(Of TransmitPowerLevelTableEntry)()
                        mRdrCap.FrequencyTable.SetFrequencyEntry(Entry.Index, CUShort(Entry.TransmitPowerValue))
                    Next
                Next
            ElseIf (TypeOf Parm Is ImpinjDetailedVersion) Then
                mRdrCap.ImpinjDetailVersion = CType(Parm, ImpinjDetailedVersion)
            End If
        Next
        Return GetReaderConfiguration()
    End Function

    ''' <summary>
    ''' GET_READER_CONFIG(All) into a new mRdrConfig: reader id (hex of the Identification bytes),
    ''' antenna properties and configurations, hub configurations and temperature.
    ''' </summary>
    Protected Function GetReaderConfiguration() As Boolean
        Dim Config As List(Of Parameter) = Nothing
        If (mLLRPComm.GetReaderConfig(GetReaderConfigRequestedData.All, Config, 0, 0, 0) = FAILED) Then
            LOG.Add(LogLevel.Warning, "LLRPControl.GetReaderConfiguration: Failed")
            Return FAILED
        End If
        Dim RdrConfig As New ReaderConfiguration_LLRP
        For Each Parm As Parameter In Config
            If (TypeOf Parm Is Identification) Then
                RdrConfig.ReaderId = BitConverter.ToString(CType(Parm, Identification).ReaderID).Replace("-", "")
            ElseIf (TypeOf Parm Is AntennaProperties) Then
                RdrConfig.AntProperties(CType(Parm, AntennaProperties).AntennaID) = CType(Parm, AntennaProperties)
            ElseIf (TypeOf Parm Is AntennaConfiguration) Then
                RdrConfig.AntConfigurations(CType(Parm, AntennaConfiguration).AntennaID) = CType(Parm, AntennaConfiguration)
            ElseIf (TypeOf Parm Is ImpinjHubConfiguration) Then
                RdrConfig.HubConfigurations(CType(Parm, ImpinjHubConfiguration).HubID) = CType(Parm, ImpinjHubConfiguration)
            ElseIf (TypeOf Parm Is ImpinjReaderTemperature) Then
                RdrConfig.ReaderTemp = CType(Parm, ImpinjReaderTemperature).Temperature
            End If
        Next
        mRdrConfig = RdrConfig
        Return SUCCESS
    End Function

    ''' <summary>
    ''' One control per antenna the reader reports (at most MAX_ANTENNAS), at its configured power
    ''' snapped to the reader's table.
    ''' </summary>
    Protected Function BuildAntennaControlList() As Boolean
        mAntennaControlList.Clear()
        For AntennaId As Integer = 1 To Math.Min(mRdrCap.MaxSupportedAntennas, MAX_ANTENNAS)
            Dim TxPower_dBm As Double = mRdrCap.FrequencyTable.GetClosestPower(GetAntennaTxPower(AntennaId))
            mAntennaControlList.Add(AntennaId, New AntennaControl(AntennaId, mRdrCap.FrequencyTable.GetClosestPowerIndex(TxPower_dBm), TxPower_dBm))
        Next
        Return (mAntennaControlList.Count > 0)
    End Function

End Class
End Namespace
