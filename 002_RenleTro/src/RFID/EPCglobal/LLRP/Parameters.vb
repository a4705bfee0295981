Namespace RFID.EPCglobal.LLRP
' Parameters sent to the reader (ROSpec and reader configuration). Fields are written in LLRP 1.0.1
' order; bit fields are packed MSB first and filled to whole bytes with zero reserved bits.

Public Class ROSpec
    Inherits Parameter
    Public ROSpecID As UInt32
    Protected mPriority As Byte
    Protected mCurrentState As ROSpecState

    Public Sub New(ByVal ROSpecID As UInt32, ByVal Priority As Byte, ByVal CurrentState As ROSpecState)
        MyBase.New(177)
        Me.ROSpecID = ROSpecID
        mPriority = Priority
        mCurrentState = CurrentState
    End Sub
    ''' <summary>
    ''' The six field bytes are ROSpecID (u32), Priority and CurrentState. There is no EncodeOrder
    ''' override, so sub-parameters go out in the order they were added to SubParameters. The caller
    ''' must add ROBoundarySpec, then the AISpecs, then ROReportSpec, in that order. ROSpec has no
    ''' case in Parameter.Create, so a decoded one comes back as a plain Parameter with its raw
    ''' bytes.
    ''' </summary>
    Friend Overrides Sub EncodeFields(ByVal w As Utility.ByteWriter)
        w.Write(ROSpecID)
        w.Write(mPriority)
        ' The state is cast straight to one byte, so the enum value must lie in 0-255.
        w.Write(CByte(mCurrentState))
    End Sub
End Class

Public Class ROBoundarySpec
    Inherits Parameter
    Public ROSpecStartTrigger As ROSpecStartTrigger
    Public ROSpecStopTrigger As ROSpecStopTrigger

    Public Sub New()
        MyBase.New(178)
    End Sub
    ''' <summary>
    ''' Only the two triggers are written, start before stop. Both must be set, because
    ''' Parameter.Encode calls Encode on each entry. Anything placed in SubParameters is not sent.
    ''' </summary>
    Friend Overrides Function EncodeOrder() As IEnumerable(Of Parameter)
        Return New Parameter() {ROSpecStartTrigger, ROSpecStopTrigger}
    End Function
End Class

Public Class ROSpecStartTrigger
    Inherits Parameter
    Protected mType As ROSpecStartTriggerType

    Public Sub New(ByVal Type As ROSpecStartTriggerType)
        MyBase.New(179)
        mType = Type
    End Sub
    Friend Overrides Sub EncodeFields(ByVal w As Utility.ByteWriter)
        ' The body is one byte, so the encoded parameter is 5 bytes: type, length 5, trigger type.
        w.Write(CByte(mType))
    End Sub
End Class

Public Class ROSpecStopTrigger
    Inherits Parameter
    Protected mType As ROSpecStopTriggerType
    Protected mDurationTriggerValue As UInt32

    Public Sub New(ByVal Type As ROSpecStopTriggerType, ByVal DurationTriggerValue As UInt32)
        MyBase.New(182)
        mType = Type
        mDurationTriggerValue = DurationTriggerValue
    End Sub
    Friend Overrides Sub EncodeFields(ByVal w As Utility.ByteWriter)
        ' The duration is always written, even for a trigger type that does not use it. Body 5
        ' bytes, total 9.
        w.Write(CByte(mType))
        w.Write(mDurationTriggerValue)
    End Sub
End Class

Public Class AISpec
    Inherits Parameter
    ''' <summary>
    ''' An empty list goes out as such (LLRP: an AntennaID of 0 means all antennas).
    ''' </summary>
    Public AntennaIDs As List(Of UInt16) = New List(Of UInt16)

    Public Sub New()
        MyBase.New(183)
    End Sub
    Friend Overrides Sub EncodeFields(ByVal w As Utility.ByteWriter)
        ' The u16 count comes before the IDs. An empty list writes just 0x0000. The
        ' AISpecStopTrigger and InventoryParameterSpecs follow from SubParameters in the order
        ' added.
        w.Write(CUShort(AntennaIDs.Count))
        w.Write(AntennaIDs)
    End Sub
End Class

Public Class AISpecStopTrigger
    Inherits Parameter
    Protected mType As AISpecStopTriggerType
    Protected mDurationTrigger As UInt32

    Public Sub New(ByVal Type As AISpecStopTriggerType, ByVal DurationTrigger As UInt32)
        MyBase.New(184)
        mType = Type
        mDurationTrigger = DurationTrigger
    End Sub
    Friend Overrides Sub EncodeFields(ByVal w As Utility.ByteWriter)
        ' The layout matches ROSpecStopTrigger: a type byte, then a u32 duration that is written
        ' whatever the type.
        w.Write(CByte(mType))
        w.Write(mDurationTrigger)
    End Sub
End Class

Public Class InventoryParameterSpec
    Inherits Parameter
    Protected mInventoryParameterSpecID As UInt16
    Protected mProtocolID As AirProtocols

    Public Sub New(ByVal InventoryParameterSpecID As UInt16, ByVal ProtocolID As AirProtocols)
        MyBase.New(186)
        mInventoryParameterSpecID = InventoryParameterSpecID
        mProtocolID = ProtocolID
    End Sub
    Friend Overrides Sub EncodeFields(ByVal w As Utility.ByteWriter)
        ' The ID is u16 and the protocol one byte. Any AntennaConfiguration is added to
        ' SubParameters and encoded after these three bytes.
        w.Write(mInventoryParameterSpecID)
        w.Write(CByte(mProtocolID))
    End Sub
End Class

''' <summary>
''' Sent in SET_READER_CONFIG and InventoryParameterSpec, and decoded from GET_READER_CONFIG_RESPONSE.
''' </summary>
Public Class AntennaConfiguration
    Inherits Parameter
    Public AntennaID As UInt16
    Public RFReceiver As List(Of RFReceiver) = New List(Of RFReceiver)
    Public RFTransmitter As List(Of RFTransmitter) = New List(Of RFTransmitter)
    Public AirProtocolInventoryCommandSettings As List(Of C1G2InventoryCommand) = New List(Of C1G2InventoryCommand)

    Public Sub New(ByVal AntennaID As UInt16)
        MyBase.New(222)
        Me.AntennaID = AntennaID
    End Sub
    ''' <summary>
    ''' Only the AntennaID is a field. Receivers, transmitters and inventory commands are written by
    ''' EncodeOrder.
    ''' </summary>
    Friend Overrides Sub EncodeFields(ByVal w As Utility.ByteWriter)
        w.Write(AntennaID)
    End Sub
    Friend Overrides Function EncodeOrder() As IEnumerable(Of Parameter)
        ' Parameters are grouped by list, not by insertion. With one receiver, one transmitter and
        ' one command, the bytes are receiver, transmitter, command, then anything else in
        ' SubParameters.
        Return RFReceiver.Cast(Of Parameter).Concat(RFTransmitter).Concat(AirProtocolInventoryCommandSettings).Concat(SubParameters)
    End Function
    Friend Overrides Sub DecodeFields(ByVal r As Utility.ByteReader)
        ' Parameter.Create builds this object with AntennaID 0, and this read replaces it with the
        ' decoded ID.
        AntennaID = r.ReadUInt16()
    End Sub
    ''' <summary>
    ''' Decoded sub-parameters are sorted into the named lists, so re-encoding puts them in
    ''' EncodeOrder's grouping whatever their order on the wire. Types with no class of their own
    ''' arrive as plain Parameters and land in SubParameters.
    ''' </summary>
    Friend Overrides Sub AddDecoded(ByVal p As Parameter)
        If TypeOf p Is RFReceiver Then
            RFReceiver.Add(CType(p, RFReceiver))
        ElseIf TypeOf p Is RFTransmitter Then
            RFTransmitter.Add(CType(p, RFTransmitter))
        ElseIf TypeOf p Is C1G2InventoryCommand Then
            AirProtocolInventoryCommandSettings.Add(CType(p, C1G2InventoryCommand))
        Else
            SubParameters.Add(p)
        End If
    End Sub
End Class

Public Class RFReceiver
    Inherits Parameter
    ''' <summary>
    ''' An index into the reader's ReceiveSensitivityTable.
    ''' </summary>
    Public ReceiverSensitivity As UInt16

    Public Sub New(ByVal ReceiverSensitivity As UInt16)
        MyBase.New(223)
        Me.ReceiverSensitivity = ReceiverSensitivity
    End Sub
    Friend Overrides Sub EncodeFields(ByVal w As Utility.ByteWriter)
        w.Write(ReceiverSensitivity)
    End Sub
    Friend Overrides Sub DecodeFields(ByVal r As Utility.ByteReader)
        ' Create builds the object with 0, and this overwrites it with the two-byte value from the
        ' body.
        ReceiverSensitivity = r.ReadUInt16()
    End Sub
End Class

Public Class RFTransmitter
    Inherits Parameter
    Public HopTableID As UInt16
    Public ChannelIndex As UInt16
    ''' <summary>
    ''' An index into the reader's TransmitPowerLevelTable.
    ''' </summary>
    Public TransmitPower As UInt16

    Public Sub New(ByVal HopTableID As UInt16, ByVal ChannelIndex As UInt16, ByVal TransmitPower As UInt16)
        MyBase.New(224)
        Me.HopTableID = HopTableID
        Me.ChannelIndex = ChannelIndex
        Me.TransmitPower = TransmitPower
    End Sub
    Friend Overrides Sub EncodeFields(ByVal w As Utility.ByteWriter)
        w.Write(HopTableID)
        w.Write(ChannelIndex)
        w.Write(TransmitPower)
    End Sub
    Friend Overrides Sub DecodeFields(ByVal r As Utility.ByteReader)
        ' Create passes zeros to the constructor, and these three u16 reads fill the real values
        ' in wire order.
        HopTableID = r.ReadUInt16()
        ChannelIndex = r.ReadUInt16()
        TransmitPower = r.ReadUInt16()
    End Sub
End Class

''' <summary>
''' Encoding does not change the object, so one command may be shared by several AntennaConfigurations.
''' </summary>
Public Class C1G2InventoryCommand
    Inherits Parameter
    Protected mTagInventoryStateAware As Boolean

    Public Sub New(ByVal TagInventoryStateAware As Boolean)
        MyBase.New(330)
        mTagInventoryStateAware = TagInventoryStateAware
    End Sub
    Friend Overrides Sub EncodeFields(ByVal w As Utility.ByteWriter)
        ' Only the top bit carries the flag. The remaining seven bits are zero reserved bits.
        w.Write(CByte(If(mTagInventoryStateAware, &H80, 0)))
    End Sub
    Friend Overrides Sub DecodeFields(ByVal r As Utility.ByteReader)
        ' Only bit 7 is kept, so reserved bits are dropped. Sub-parameters such as C1G2Filter have
        ' no case in Create and stay raw in SubParameters.
        mTagInventoryStateAware = (r.ReadByte() And &H80) <> 0
    End Sub
End Class

Public Class C1G2Filter
    Inherits Parameter
    Protected mT As C1G2TruncateAction

    Public Sub New(ByVal T As C1G2TruncateAction)
        MyBase.New(331)
        mT = T
    End Sub
    Friend Overrides Sub EncodeFields(ByVal w As Utility.ByteWriter)
        ' The truncate action sits in the top two bits: a value of 1 gives &H40 and 2 gives &H80.
        ' Only 0-3 fit in the byte.
        w.Write(CByte(CInt(mT) << 6))
    End Sub
End Class

Public Class C1G2TagInventoryMask
    Inherits Parameter
    Protected mMB As C1G2MemoryBank
    Protected mPointer As UInt16
    Protected mMaskBitCount As UInt16
    Protected mTagMask() As Byte

    ''' <summary>
    ''' Pointer is a bit address; TagMask holds the MaskBitCount bits, MSB first.
    ''' </summary>
    Public Sub New(ByVal MB As C1G2MemoryBank, ByVal Pointer As UInt16, ByVal MaskBitCount As UInt16, ByVal TagMask() As Byte)
        MyBase.New(332)
        mMB = MB
        mPointer = Pointer
        mMaskBitCount = MaskBitCount
        mTagMask = TagMask
    End Sub
    Friend Overrides Sub EncodeFields(ByVal w As Utility.ByteWriter)
        ' The bank goes in the top two bits of its byte. MaskBitCount is the u16 prefix of the
        ' mask bit array, and TagMask must hold ceiling(MaskBitCount / 8) bytes. For example, 12
        ' bits needs 2 bytes, with the last 4 bits zero.
        w.Write(CByte(CInt(mMB) << 6))
        w.Write(mPointer)
        w.Write(mMaskBitCount)
        w.Write(mTagMask)
    End Sub
End Class

Public Class C1G2RFControl
    Inherits Parameter
    Protected mModeIndex As UInt16
    Protected mTari As UInt16

    Public Sub New(ByVal ModeIndex As UInt16, ByVal Tari As UInt16)
        MyBase.New(335)
        mModeIndex = ModeIndex
        mTari = Tari
    End Sub
    Friend Overrides Sub EncodeFields(ByVal w As Utility.ByteWriter)
        ' Two u16 fields give a 4-byte body and an 8-byte parameter.
        w.Write(mModeIndex)
        w.Write(mTari)
    End Sub
End Class

''' <summary>
''' Holds no member named Session or TagPopulation: those names are the nested enums.
''' </summary>
Public Class C1G2SingulationControl
    Inherits Parameter
    ''' <summary>
    ''' Gen2 has sessions S0-S3 in a 2-bit field, so there is no session 4. S4 is sent as S3, the
    ''' one session left over.
    ''' </summary>
    Public Enum Session
        S0 = 0
        S1 = 1
        S2 = 2
        S4 = 3
    End Enum
    ''' <summary>
    ''' LLRP's TagPopulation is a u16 tag count estimate. NAuto is 0, "no estimate".
    ''' </summary>
    Public Enum TagPopulation
        nAuto = 0
        n1 = 1
        n4 = 4
        n8 = 8
    End Enum
    Protected mSession As Session
    Protected mTagPopulation As TagPopulation
    Protected mTagTransitTime As UInt32

    Public Sub New(ByVal Session As Session, ByVal TagPopulation As TagPopulation, ByVal TagTransitTime As UInt32)
        MyBase.New(336)
        mSession = Session
        mTagPopulation = TagPopulation
        mTagTransitTime = TagTransitTime
    End Sub
    Friend Overrides Sub EncodeFields(ByVal w As Utility.ByteWriter)
        ' The session is written in the top two bits: S2 gives &H80 and S4 (3) gives &HC0.
        ' TagPopulation is then sent as a u16 (n8 is 0x0008), followed by the u32 transit time.
        w.Write(CByte(CInt(mSession) << 6))
        w.Write(CUShort(mTagPopulation))
        w.Write(mTagTransitTime)
    End Sub
End Class

Public Class C1G2Read
    Inherits Parameter
    Protected mOpSpecID As UInt16
    Protected mAccessPassword As UInt32
    Protected mMB As C1G2MemoryBank
    Protected mWordPointer As UInt16
    Protected mWordCount As UInt16

    Public Sub New(ByVal OpSpecID As UInt16, ByVal AccessPassword As UInt32, ByVal MB As C1G2MemoryBank, ByVal WordPointer As UInt16, ByVal WordCount As UInt16)
        MyBase.New(341)
        mOpSpecID = OpSpecID
        mAccessPassword = AccessPassword
        mMB = MB
        mWordPointer = WordPointer
        mWordCount = WordCount
    End Sub
    Friend Overrides Sub EncodeFields(ByVal w As Utility.ByteWriter)
        ' The body is 11 bytes: OpSpecID (2), password (4), the bank byte with its value in the
        ' top two bits, WordPointer (2) and WordCount (2). The whole parameter is 15 bytes.
        w.Write(mOpSpecID)
        w.Write(mAccessPassword)
        w.Write(CByte(CInt(mMB) << 6))
        w.Write(mWordPointer)
        w.Write(mWordCount)
    End Sub
End Class

Public Class C1G2EPCMemorySelector
    Inherits Parameter
    Protected mEnableCRC As Boolean
    Protected mEnablePCBits As Boolean

    Public Sub New(ByVal EnableCRC As Boolean, ByVal EnablePCBits As Boolean)
        MyBase.New(348)
        mEnableCRC = EnableCRC
        mEnablePCBits = EnablePCBits
    End Sub
    Friend Overrides Sub EncodeFields(ByVal w As Utility.ByteWriter)
        ' CRC is bit 7 and PC bits is bit 6, so both set gives &HC0.
        w.Write(CByte(If(mEnableCRC, &H80, 0) Or If(mEnablePCBits, &H40, 0)))
    End Sub
End Class

Public Class TagReportContentSelector
    Inherits Parameter
    Public EnableROSpecID As Boolean
    Public EnableSpecIndex As Boolean
    Public EnableInventoryParameterSpecID As Boolean
    Public EnableAntennaID As Boolean
    Public EnableChannelIndex As Boolean
    Public EnablePeakRSSI As Boolean
    Public EnableFirstSeenTimestamp As Boolean
    Public EnableLastSeenTimestamp As Boolean
    Public EnableTagSeenCount As Boolean
    Public EnableAccessSpecID As Boolean

    Public Sub New()
        MyBase.New(238)
    End Sub
    Friend Overrides Sub EncodeFields(ByVal w As Utility.ByteWriter)
        ' The array order fixes each flag's bit position, so reordering it would move the bits on
        ' the wire.
        Dim Flags() As Boolean = {EnableROSpecID, EnableSpecIndex, EnableInventoryParameterSpecID, EnableAntennaID, EnableChannelIndex,
                                  EnablePeakRSSI, EnableFirstSeenTimestamp, EnableLastSeenTimestamp, EnableTagSeenCount, EnableAccessSpecID}
        Dim Bits As Integer = 0
        For i As Integer = 0 To Flags.Length - 1
            ' Flag i sets bit 15 - i. EnableAntennaID (index 3) gives &H1000, and with
            ' EnablePeakRSSI (index 5) the result is &H1400. The ten flags fill bits 15-6, and the
            ' low six bits stay zero.
            If Flags(i) Then Bits = Bits Or (&H8000 >> i)
        Next
        w.Write(CUShort(Bits))
    End Sub
End Class

Public Class ROReportSpec
    Inherits Parameter
    Protected mROReportTrigger As ROReportTriggerType
    Protected mN As UInt16

    Public Sub New(ByVal ROReportTrigger As ROReportTriggerType, ByVal N As UInt16)
        MyBase.New(237)
        mROReportTrigger = ROReportTrigger
        mN = N
    End Sub
    Friend Overrides Sub EncodeFields(ByVal w As Utility.ByteWriter)
        ' The trigger is one byte, then N as a u16. Any TagReportContentSelector is added to
        ' SubParameters and follows these fields.
        w.Write(CByte(mROReportTrigger))
        w.Write(mN)
    End Sub
End Class

Public Class ReaderEventNotificationSpec
    Inherits Parameter
    Public EventNotificationState As List(Of NotificationState) = New List(Of NotificationState)

    Public Sub New()
        MyBase.New(244)
    End Sub
    Friend Overrides Function EncodeOrder() As IEnumerable(Of Parameter)
        ' Only the notification states are written. Anything in SubParameters is not sent. The
        ' list is passed as IEnumerable(Of Parameter) through interface covariance.
        Return EventNotificationState
    End Function
End Class

''' <summary>
''' LLRP's EventNotificationState parameter.
''' </summary>
Public Class NotificationState
    Inherits Parameter
    Protected mEventType As NotificationEventType
    Protected mNotificationState As Boolean

    Public Sub New(ByVal EventType As NotificationEventType, ByVal NotificationState As Boolean)
        MyBase.New(245)
        mEventType = EventType
        mNotificationState = NotificationState
    End Sub
    Friend Overrides Sub EncodeFields(ByVal w As Utility.ByteWriter)
        ' The event type is a u16 and the on/off flag is bit 7 of the next byte. An enabled event
        ' gives the value bytes type-high, type-low, &H80.
        w.Write(CUShort(mEventType))
        w.Write(CByte(If(mNotificationState, &H80, 0)))
    End Sub
End Class

''' <summary>
''' Type of LLRPControl's AccessSpec fields; nothing builds, sends or decodes one.
''' </summary>
Public Class AccessSpec
    Inherits Parameter
    ''' <summary>
    ''' With no fields of its own, encoding produces only the TLV header and whatever is in
    ''' SubParameters.
    ''' </summary>
    Public Sub New()
        MyBase.New(207)
    End Sub
End Class
End Namespace
