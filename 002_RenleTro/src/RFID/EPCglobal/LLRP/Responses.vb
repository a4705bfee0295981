Namespace RFID.EPCglobal.LLRP
' Parameters decoded from the reader's responses and reports. Sub-parameters without a class of
' their own stay in SubParameters as raw Parameters.

Public Class LLRPStatus
    Inherits Parameter
    Public StatusCode As StatusCode
    Public ErrorDescription As String

    Public Sub New()
        MyBase.New(287)
    End Sub
    Friend Overrides Sub DecodeFields(ByVal r As Utility.ByteReader)
        StatusCode = CType(r.ReadUInt16(), StatusCode)
        ErrorDescription = ReadUtf8(r)
    End Sub
    Public Overrides Function ToString() As String
        Return String.Concat(StatusCode.ToString, ": ", ErrorDescription)
    End Function
End Class

''' <summary>
''' The EPC (EPCData or EPC-96) and the TV fields LLRPControl reads are taken out into members; a TV
''' member is Nothing when the report did not carry it. The other TVs (timestamps, ROSpecID, ...),
''' C1G2ReadOpSpecResult, ImpinjSerializedTID and the rest stay in SubParameters.
''' </summary>
Public Class TagReportData
    Inherits Parameter
    ''' <summary>
    ''' EPC memory words after the PC, from EPCData (241) or EPC-96 (TV 13); a last odd byte is padded.
    ''' </summary>
    Public EPC() As UInt16 = New UInt16() {}
    Public AntennaID As UInt16?
    Public PeakRSSI As SByte?
    Public TagSeenCount As UInt16?
    Public C1G2_PC As UInt16?
    Public C1G2_CRC As UInt16?

    Public Sub New()
        MyBase.New(240)
    End Sub
    Friend Overrides Sub AddDecoded(ByVal p As Parameter)
        If p.GetType() IsNot GetType(Parameter) Then
            SubParameters.Add(p)
            Return
        End If
        Dim r As New Utility.ByteReader(p.RawData)
        Select Case p.TypeNum
            Case 13 : EPC = r.ReadUInt16Array(6)
            Case 241
                Dim Bytes() As Byte = ReadExact(r, (r.ReadUInt16() + 7) \ 8)
                ReDim Preserve Bytes(((Bytes.Length + 1) And Not 1) - 1)
                EPC = New Utility.ByteReader(Bytes).ReadUInt16Array(Bytes.Length \ 2)
            Case 1 : AntennaID = r.ReadUInt16()
            Case 6 : PeakRSSI = r.ReadSByte()
            Case 8 : TagSeenCount = r.ReadUInt16()
            Case 11 : C1G2_CRC = r.ReadUInt16()
            Case 12 : C1G2_PC = r.ReadUInt16()
            Case Else : SubParameters.Add(p)
        End Select
    End Sub
End Class

Public Class C1G2ReadOpSpecResult
    Inherits Parameter
    Public Result As Byte
    Public OpSpecID As UInt16
    Public ReadData As List(Of UInt16)

    Public Sub New()
        MyBase.New(349)
    End Sub
    Friend Overrides Sub DecodeFields(ByVal r As Utility.ByteReader)
        Result = r.ReadByte()
        OpSpecID = r.ReadUInt16()
        ReadData = r.ReadUInt16List(r.ReadUInt16())
    End Sub
End Class

''' <summary>
''' Type of TagActivity.WriteResult; nothing on the LLRP path builds one (no AccessSpec is sent).
''' </summary>
Public Class C1G2WriteOpSpecResult
    Inherits Parameter
    Public Result As Byte

    Public Sub New()
        MyBase.New(350)
    End Sub
End Class

''' <summary>
''' Its events (ConnectionAttemptEvent, and raw ConnectionCloseEvent 257, AntennaEvent 255, ...) are
''' in SubParameters.
''' </summary>
Public Class ReaderEventNotificationData
    Inherits Parameter
    Public Sub New()
        MyBase.New(246)
    End Sub
End Class

Public Class ConnectionAttemptEvent
    Inherits Parameter
    ''' <summary>
    ''' 0 Success; 1-4 the LLRP failure reasons.
    ''' </summary>
    Public Status As UInt16

    Public Sub New()
        MyBase.New(256)
    End Sub
    Friend Overrides Sub DecodeFields(ByVal r As Utility.ByteReader)
        Status = r.ReadUInt16()
    End Sub
End Class

Public Class GeneralDeviceCapabilities
    Inherits Parameter
    Public MaxNumberOfAntennaSupported As UInt16
    Public CanSetAntennaProperties As Boolean
    Public HasUTCClockCapability As Boolean
    Public DeviceManufacturerName As UInt32
    Public ModelName As UInt32
    Public ReaderFirmwareVersion As String

    Public Sub New()
        MyBase.New(137)
    End Sub
    Friend Overrides Sub DecodeFields(ByVal r As Utility.ByteReader)
        MaxNumberOfAntennaSupported = r.ReadUInt16()
        Dim Flags As UInt16 = r.ReadUInt16()
        CanSetAntennaProperties = (Flags And &H8000) <> 0
        HasUTCClockCapability = (Flags And &H4000) <> 0
        DeviceManufacturerName = r.ReadUInt32()
        ModelName = r.ReadUInt32()
        ReaderFirmwareVersion = ReadUtf8(r)
    End Sub
End Class

Public Class ReceiveSensitivityTableEntry
    Inherits Parameter
    Public Index As UInt16
    ''' <summary>
    ''' dB above the reader's most sensitive level.
    ''' </summary>
    Public ReceiveSensitivityValue As Int16

    Public Sub New()
        MyBase.New(139)
    End Sub
    Friend Overrides Sub DecodeFields(ByVal r As Utility.ByteReader)
        Index = r.ReadUInt16()
        ReceiveSensitivityValue = r.ReadInt16()
    End Sub
End Class

Public Class RegulatoryCapabilities
    Inherits Parameter
    Public CountryCode As UInt16
    Public CommunicationsStandard As UInt16

    Public Sub New()
        MyBase.New(143)
    End Sub
    Friend Overrides Sub DecodeFields(ByVal r As Utility.ByteReader)
        CountryCode = r.ReadUInt16()
        CommunicationsStandard = r.ReadUInt16()
    End Sub
End Class

''' <summary>
''' TransmitPowerLevelTableEntry items are in SubParameters, next to the raw FrequencyInformation and
''' C1G2UHFRFModeTable.
''' </summary>
Public Class UHFBandCapabilities
    Inherits Parameter
    Public Sub New()
        MyBase.New(144)
    End Sub
End Class

Public Class TransmitPowerLevelTableEntry
    Inherits Parameter
    Public Index As UInt16
    ''' <summary>
    ''' dBm × 100.
    ''' </summary>
    Public TransmitPowerValue As Int16

    Public Sub New()
        MyBase.New(145)
    End Sub
    Friend Overrides Sub DecodeFields(ByVal r As Utility.ByteReader)
        Index = r.ReadUInt16()
        TransmitPowerValue = r.ReadInt16()
    End Sub
End Class

''' <summary>
''' Its fields are kept as raw bytes; no caller reads them.
''' </summary>
Public Class C1G2LLRPCapabilities
    Inherits Parameter
    Public Sub New()
        MyBase.New(327)
    End Sub
    Friend Overrides Sub DecodeFields(ByVal r As Utility.ByteReader)
        RawData = r.ReadBytes(CInt(r.BytesRemaining))
    End Sub
End Class

Public Class Identification
    Inherits Parameter
    ''' <summary>
    ''' 0 MAC address, 1 EPC.
    ''' </summary>
    Public IDType As Byte
    Public ReaderID() As Byte

    Public Sub New()
        MyBase.New(218)
    End Sub
    Friend Overrides Sub DecodeFields(ByVal r As Utility.ByteReader)
        IDType = r.ReadByte()
        ReaderID = ReadExact(r, r.ReadUInt16())
    End Sub
End Class

Public Class AntennaProperties
    Inherits Parameter
    Public AntennaConnected As Boolean
    Public AntennaID As UInt16
    Public AntennaGain As Int16

    Public Sub New()
        MyBase.New(221)
    End Sub
    Friend Overrides Sub DecodeFields(ByVal r As Utility.ByteReader)
        AntennaConnected = (r.ReadByte() And &H80) <> 0
        AntennaID = r.ReadUInt16()
        AntennaGain = r.ReadInt16()
    End Sub
End Class
End Namespace
