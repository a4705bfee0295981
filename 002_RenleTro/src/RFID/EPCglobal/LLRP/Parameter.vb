Namespace RFID.EPCglobal.LLRP
''' <summary>
''' An LLRP 1.0.1 parameter: TLV (types 128-1023, u16 type, u16 length) or TV (types 1-127, one byte
''' 1|type and a value of fixed length). Big-endian throughout. A type the decoder has no class for is
''' kept as a plain Parameter holding its value bytes, so decoding goes on and it encodes back unchanged.
''' </summary>
Public Class Parameter
    Public ReadOnly TypeNum As UInt16
    Public SubParameters As List(Of Parameter) = New List(Of Parameter)
    Friend RawData() As Byte

    ' TV value lengths by type number (LLRP 1.0.1 plus the C1G2 XPC words).
    Private Shared ReadOnly TVLength() As Integer = {0, 2, 8, 8, 8, 8, 1, 2, 2, 4, 2, 2, 2, 12, 2, 2, 4, 2, 4, 2, 2}

    Public Sub New(ByVal TypeNum As UInt16)
        Me.TypeNum = TypeNum
    End Sub

    ''' <summary>
    ''' The parameter as LLRP bytes, header included.
    ''' </summary>
    Public Function Encode() As Byte()
        Dim w As New Utility.ByteWriter(False)
        EncodeFields(w)
        For Each p As Parameter In EncodeOrder()
            w.Write(p.Encode())
        Next
        Dim Body() As Byte = w.Data
        Dim o As New Utility.ByteWriter(False)
        If TypeNum < 128 Then
            o.Write(CByte(&H80 Or TypeNum))
        Else
            o.Write(TypeNum)
            o.Write(CUShort(Body.Length + 4))
        End If
        o.Write(Body)
        Return o.Data
    End Function

    Friend Overridable Sub EncodeFields(ByVal w As Utility.ByteWriter)
        If RawData IsNot Nothing Then w.Write(RawData)
    End Sub
    ''' <summary>
    ''' Sub-parameters in wire order; classes that keep some of them in named lists put those first.
    ''' </summary>
    Friend Overridable Function EncodeOrder() As IEnumerable(Of Parameter)
        Return SubParameters
    End Function
    Friend Overridable Sub DecodeFields(ByVal r As Utility.ByteReader)
    End Sub
    Friend Overridable Sub AddDecoded(ByVal p As Parameter)
        SubParameters.Add(p)
    End Sub

    Friend Shared Function Decode(ByVal r As Utility.ByteReader) As Parameter
        Dim First As Byte = r.ReadByte()
        If (First And &H80) <> 0 Then
            Dim TV As Integer = First And &H7F
            If TV >= TVLength.Length OrElse TVLength(TV) = 0 Then Throw New IO.InvalidDataException("Unknown TV parameter " & TV)
            Return New Parameter(CUShort(TV)) With {.RawData = ReadExact(r, TVLength(TV))}
        End If
        Dim TypeNum As UInt16 = CUShort(((CInt(First) And 3) << 8) Or r.ReadByte())
        Dim Body As New Utility.ByteReader(ReadExact(r, r.ReadUInt16() - 4))
        Dim p As Parameter = Create(TypeNum, Body)
        If p.GetType() Is GetType(Parameter) Then
            p.RawData = Body.ReadBytes(CInt(Body.Length))
            Return p
        End If
        p.DecodeFields(Body)
        Do Until Body.EndOfData
            p.AddDecoded(Decode(Body))
        Loop
        Return p
    End Function

    Friend Shared Function ReadExact(ByVal r As Utility.ByteReader, ByVal Count As Integer) As Byte()
        Dim Data() As Byte = r.ReadBytes(Count)
        If Data.Length <> Count Then Throw New IO.EndOfStreamException
        Return Data
    End Function
    Friend Shared Function ReadUtf8(ByVal r As Utility.ByteReader) As String
        Return System.Text.Encoding.UTF8.GetString(ReadExact(r, r.ReadUInt16()))
    End Function

    ''' <summary>
    ''' The class for each type a response carries and a caller reads; everything else stays raw.
    ''' </summary>
    Private Shared Function Create(ByVal TypeNum As UInt16, ByVal Body As Utility.ByteReader) As Parameter
        Select Case TypeNum
            Case 137 : Return New GeneralDeviceCapabilities
            Case 139 : Return New ReceiveSensitivityTableEntry
            Case 143 : Return New RegulatoryCapabilities
            Case 144 : Return New UHFBandCapabilities
            Case 145 : Return New TransmitPowerLevelTableEntry
            Case 218 : Return New Identification
            Case 221 : Return New AntennaProperties
            Case 222 : Return New AntennaConfiguration(0)
            Case 223 : Return New RFReceiver(0)
            Case 224 : Return New RFTransmitter(0, 0, 0)
            Case 240 : Return New TagReportData
            Case 246 : Return New ReaderEventNotificationData
            Case 256 : Return New ConnectionAttemptEvent
            Case 287 : Return New LLRPStatus
            Case 327 : Return New C1G2LLRPCapabilities
            Case 330 : Return New C1G2InventoryCommand(False)
            Case 349 : Return New C1G2ReadOpSpecResult
            Case 1023 : Return Global.RenleTro.RFID.Impinj.LLRP.ImpinjParameter.Create(Body)
        End Select
        Return New Parameter(TypeNum)
    End Function
End Class

''' <summary>
''' An LLRP message: header Rsvd(3)|Ver(3)=1|Type(10), u32 length, u32 MessageID, then fields and
''' parameters. A response's LLRPStatus is taken out of SubParameters into LLRPStatus.
''' </summary>
Public MustInherit Class Message
    Public ReadOnly MessageType As UInt16
    Public MessageID As UInt32
    Public LLRPStatus As LLRPStatus
    Public SubParameters As List(Of Parameter) = New List(Of Parameter)

    Protected Sub New(ByVal MessageType As UInt16)
        Me.MessageType = MessageType
    End Sub

    Friend Function Encode() As Byte()
        Dim w As New Utility.ByteWriter(False)
        EncodeFields(w)
        For Each p As Parameter In SubParameters
            w.Write(p.Encode())
        Next
        Dim Body() As Byte = w.Data
        Dim o As New Utility.ByteWriter(False)
        o.Write(CUShort(&H400 Or MessageType))
        o.Write(CUInt(Body.Length + 10))
        o.Write(MessageID)
        o.Write(Body)
        Return o.Data
    End Function

    Friend Overridable Sub EncodeFields(ByVal w As Utility.ByteWriter)
    End Sub
    Friend Overridable Sub DecodeFields(ByVal r As Utility.ByteReader)
    End Sub
    Friend Overridable Sub AddDecoded(ByVal p As Parameter)
        If TypeOf p Is LLRPStatus Then
            LLRPStatus = CType(p, LLRPStatus)
        Else
            SubParameters.Add(p)
        End If
    End Sub

    ''' <summary>
    ''' Decodes one whole message (header included). Message types without a class of their own come
    ''' back as a plain message whose parameters are decoded; an unknown custom message keeps its bytes.
    ''' </summary>
    Public Shared Function Decode(ByVal Data() As Byte) As Message
        Dim r As New Utility.ByteReader(Data)
        Dim MessageType As UInt16 = r.ReadUInt16() And &H3FFUS
        If r.ReadUInt32() <> Data.Length Then Throw New IO.InvalidDataException("LLRP message length")
        Dim MessageID As UInt32 = r.ReadUInt32()
        Dim m As Message
        Select Case MessageType
            Case 13 : m = New SET_READER_CONFIG_RESPONSE
            Case 61 : m = New RO_ACCESS_REPORT
            Case 100 : m = New ERROR_MESSAGE
            Case 1023
                Dim Vendor As UInt32 = r.ReadUInt32()
                Dim Subtype As Byte = r.ReadByte()
                If Vendor = Global.RenleTro.RFID.Impinj.LLRP.ImpinjParameter.VendorIdentifier AndAlso Subtype = 22 Then
                    m = New Global.RenleTro.RFID.Impinj.LLRP.IMPINJ_ENABLE_EXTENSIONS_RESPONSE
                Else
                    m = New LLRPMessage(MessageType, Parameter.ReadExact(r, CInt(r.BytesRemaining)))
                End If
            Case Else : m = New LLRPMessage(MessageType)
        End Select
        m.MessageID = MessageID
        m.DecodeFields(r)
        Do Until r.EndOfData
            m.AddDecoded(Parameter.Decode(r))
        Loop
        Return m
    End Function
End Class

''' <summary>
''' Any message without a class of its own: the requests LLRPComm sends (fields given as bytes) and
''' the responses and notifications no caller looks into beyond LLRPStatus and SubParameters.
''' </summary>
Friend Class LLRPMessage
    Inherits Message
    Protected mFields() As Byte

    Public Sub New(ByVal MessageType As UInt16, Optional ByVal Fields() As Byte = Nothing)
        MyBase.New(MessageType)
        mFields = Fields
    End Sub
    Friend Overrides Sub EncodeFields(ByVal w As Utility.ByteWriter)
        If mFields IsNot Nothing Then w.Write(mFields)
    End Sub
End Class

Public Class SET_READER_CONFIG
    Inherits Message
    Protected mResetToFactoryDefault As Boolean

    ''' <summary>
    ''' The first argument is the MessageID (LLRP 1.0.1 has only version 1); LLRPComm replaces it
    ''' with its own counter so that the response can be matched.
    ''' </summary>
    Public Sub New(ByVal MessageID As UInt32, ByVal ResetToFactoryDefault As Boolean)
        MyBase.New(3)
        Me.MessageID = MessageID
        mResetToFactoryDefault = ResetToFactoryDefault
    End Sub
    Friend Overrides Sub EncodeFields(ByVal w As Utility.ByteWriter)
        w.Write(CByte(If(mResetToFactoryDefault, &H80, 0)))
    End Sub
End Class

Public Class SET_READER_CONFIG_RESPONSE
    Inherits Message
    Public Sub New()
        MyBase.New(13)
    End Sub
End Class

Public Class ERROR_MESSAGE
    Inherits Message
    Public Sub New()
        MyBase.New(100)
    End Sub
End Class

Public Class RO_ACCESS_REPORT
    Inherits Message
    Public TagReportData As List(Of TagReportData) = New List(Of TagReportData)

    Public Sub New()
        MyBase.New(61)
    End Sub
    Friend Overrides Sub AddDecoded(ByVal p As Parameter)
        If TypeOf p Is TagReportData Then
            TagReportData.Add(CType(p, TagReportData))
        Else
            MyBase.AddDecoded(p)
        End If
    End Sub
End Class
End Namespace
