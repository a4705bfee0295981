Imports RenleTro.RFID.EPCglobal.LLRP

Namespace RFID.Impinj.LLRP
''' <summary>
''' Impinj's LLRP extensions (vendor 25882): a custom parameter is TLV 1023 with u32 VendorIdentifier
''' and u32 ParameterSubtype ahead of its fields. Callers match the subclasses with TypeOf.
''' </summary>
Public MustInherit Class ImpinjParameter
    Inherits Parameter
    Friend Const VendorIdentifier As UInt32 = 25882
    Protected ReadOnly Subtype As UInt32

    Protected Sub New(ByVal Subtype As UInt32)
        MyBase.New(1023)
        Me.Subtype = Subtype
    End Sub
    Friend Overrides Sub EncodeFields(ByVal w As Utility.ByteWriter)
        w.Write(VendorIdentifier)
        w.Write(Subtype)
    End Sub
    Friend Overrides Sub DecodeFields(ByVal r As Utility.ByteReader)
        r.ReadBytes(8)
    End Sub

    ''' <summary>
    ''' The class for a custom parameter's body (read position unchanged); a plain Parameter for
    ''' subtypes and vendors no caller reads.
    ''' </summary>
    Friend Shared Function Create(ByVal Body As Utility.ByteReader) As Parameter
        If Body.Length >= 8 AndAlso Body.PeekUInt32() = VendorIdentifier Then
            Body.BaseStream.Position = 4
            Dim Subtype As UInt32 = Body.ReadUInt32()
            Body.BaseStream.Position = 0
            Select Case Subtype
                Case 29 : Return New ImpinjDetailedVersion
                Case 37 : Return New ImpinjReaderTemperature
                Case 55 : Return New ImpinjSerializedTID
                Case 1538 : Return New ImpinjHubConfiguration
            End Select
        End If
        Return New Parameter(1023)
    End Function
End Class

Public Class ImpinjInventorySearchMode
    Inherits ImpinjParameter
    Protected mInventorySearchMode As ImpinjInventorySearchType

    Public Sub New(ByVal InventorySearchMode As ImpinjInventorySearchType)
        MyBase.New(23)
        mInventorySearchMode = InventorySearchMode
    End Sub
    Friend Overrides Sub EncodeFields(ByVal w As Utility.ByteWriter)
        MyBase.EncodeFields(w)
        w.Write(CUShort(mInventorySearchMode))
    End Sub
End Class

Public Class ImpinjTagReportContentSelector
    Inherits ImpinjParameter
    Public Sub New()
        MyBase.New(50)
    End Sub
End Class

Public Class ImpinjEnableSerializedTID
    Inherits ImpinjParameter
    Protected mSerializedTIDMode As ImpinjSerializedTIDMode

    Public Sub New(ByVal SerializedTIDMode As ImpinjSerializedTIDMode)
        MyBase.New(51)
        mSerializedTIDMode = SerializedTIDMode
    End Sub
    Friend Overrides Sub EncodeFields(ByVal w As Utility.ByteWriter)
        MyBase.EncodeFields(w)
        w.Write(CUShort(mSerializedTIDMode))
    End Sub
End Class

''' <summary>
''' Its C1G2Read sub-parameters are read with every inventory round; the results come back as
''' C1G2ReadOpSpecResult in TagReportData.
''' </summary>
Public Class ImpinjEnableOptimizedRead
    Inherits ImpinjParameter
    Protected mOptimizedReadMode As ImpinjOptimizedReadMode

    Public Sub New(ByVal OptimizedReadMode As ImpinjOptimizedReadMode)
        MyBase.New(65)
        mOptimizedReadMode = OptimizedReadMode
    End Sub
    Friend Overrides Sub EncodeFields(ByVal w As Utility.ByteWriter)
        MyBase.EncodeFields(w)
        w.Write(CUShort(mOptimizedReadMode))
    End Sub
End Class

''' <summary>
''' Sent inside GET_READER_CAPABILITIES (1000 All_Capabilities) and GET_READER_CONFIG (2000
''' All_Configuration).
''' </summary>
Friend Class ImpinjRequestedData
    Inherits ImpinjParameter
    Protected mRequestedData As UInt32

    Public Sub New(ByVal RequestedData As UInt32)
        MyBase.New(21)
        mRequestedData = RequestedData
    End Sub
    Friend Overrides Sub EncodeFields(ByVal w As Utility.ByteWriter)
        MyBase.EncodeFields(w)
        w.Write(mRequestedData)
    End Sub
End Class

Public Class ImpinjDetailedVersion
    Inherits ImpinjParameter
    Public ModelName As String
    Public SerialNumber As String
    Public SoftwareVersion As String
    Public FirmwareVersion As String
    Public FPGAVersion As String
    Public PCBAVersion As String

    Public Sub New()
        MyBase.New(29)
    End Sub
    Friend Overrides Sub DecodeFields(ByVal r As Utility.ByteReader)
        MyBase.DecodeFields(r)
        ModelName = ReadUtf8(r)
        SerialNumber = ReadUtf8(r)
        SoftwareVersion = ReadUtf8(r)
        FirmwareVersion = ReadUtf8(r)
        FPGAVersion = ReadUtf8(r)
        PCBAVersion = ReadUtf8(r)
    End Sub
End Class

''' <summary>
''' One per antenna hub, in GET_READER_CONFIG_RESPONSE.
''' </summary>
Public Class ImpinjHubConfiguration
    Inherits ImpinjParameter
    Public HubID As UInt16
    Public Connected As ImpinjHubConnectedType
    Public Fault As ImpinjHubFaultType

    Public Sub New()
        MyBase.New(1538)
    End Sub
    Friend Overrides Sub DecodeFields(ByVal r As Utility.ByteReader)
        MyBase.DecodeFields(r)
        HubID = r.ReadUInt16()
        Connected = CType(r.ReadUInt16(), ImpinjHubConnectedType)
        Fault = CType(r.ReadUInt16(), ImpinjHubFaultType)
    End Sub
End Class

''' <summary>
''' The tag's TID words, in TagReportData when ImpinjEnableSerializedTID was requested.
''' </summary>
Public Class ImpinjSerializedTID
    Inherits ImpinjParameter
    Public TID As List(Of UInt16)

    Public Sub New()
        MyBase.New(55)
    End Sub
    Friend Overrides Sub DecodeFields(ByVal r As Utility.ByteReader)
        MyBase.DecodeFields(r)
        TID = r.ReadUInt16List(r.ReadUInt16())
    End Sub
End Class

Public Class ImpinjReaderTemperature
    Inherits ImpinjParameter
    ''' <summary>
    ''' Degrees Celsius.
    ''' </summary>
    Public Temperature As Int16

    Public Sub New()
        MyBase.New(37)
    End Sub
    Friend Overrides Sub DecodeFields(ByVal r As Utility.ByteReader)
        MyBase.DecodeFields(r)
        Temperature = r.ReadInt16()
    End Sub
End Class

''' <summary>
''' Custom message 1023: u32 VendorIdentifier, u8 MessageSubtype, u32 Reserved = 0.
''' </summary>
Public Class IMPINJ_ENABLE_EXTENSIONS
    Inherits Message
    Protected mSubtype As IMPINJ_Parameters

    ''' <summary>
    ''' The argument is the Impinj message subtype (Enable_Extensions = 21).
    ''' </summary>
    Public Sub New(ByVal Subtype As IMPINJ_Parameters)
        MyBase.New(1023)
        mSubtype = Subtype
    End Sub
    Friend Overrides Sub EncodeFields(ByVal w As Utility.ByteWriter)
        w.Write(ImpinjParameter.VendorIdentifier)
        w.Write(CByte(mSubtype))
        w.Write(0UI)
    End Sub
End Class

''' <summary>
''' Custom message 1023, subtype 22; Message.Decode has already read vendor and subtype.
''' </summary>
Public Class IMPINJ_ENABLE_EXTENSIONS_RESPONSE
    Inherits Message
    Public Sub New()
        MyBase.New(1023)
    End Sub
End Class

''' <summary>
''' Impinj message subtypes.
''' </summary>
Public Enum IMPINJ_Parameters
    Enable_Extensions = 21
End Enum

''' <summary>
''' Mixed is no Impinj value (3 is Single_Target_With_Suppression there). It takes the next
''' number after Dual_Target, so BuildROSpec(ReaderMode) asks for serialized TIDs in modes 3 and up;
''' nothing puts Mixed itself on the wire.
''' </summary>
Public Enum ImpinjInventorySearchType
    [Single] = 1
    Dual_Target = 2
    Mixed = 3
End Enum

Public Enum ImpinjSerializedTIDMode
    Request_SerializedTID = 1
End Enum

Public Enum ImpinjOptimizedReadMode
    FastIdentificationOnPopulated = 1
End Enum

Public Enum ImpinjHubConnectedType
    Unknown = 0
    Disconnected = 1
    Connected = 2
End Enum

Public Enum ImpinjHubFaultType
    No_Fault = 0
    RF_Power = 1
    RF_Power_On_Hub_1 = 2
    RF_Power_On_Hub_2 = 3
    RF_Power_On_Hub_3 = 4
    RF_Power_On_Hub_4 = 5
    No_Init = 6
    Serial_Overflow = 7
    Disconnected = 8
End Enum
End Namespace
