Namespace RFID.EPCglobal.TDS

    ''' <summary>
    ''' The Gen2 protocol control (PC) word, word 1 of the EPC memory bank (word 0 is the StoredCRC,
    ''' the EPC starts at word 2). Bits 15-11 give the EPC length in words, bit 10 is UMI, bit 9 is XI
    ''' (an XPC word follows), bit 8 is the toggle that with bits 7-0 forms the Numbering System
    ''' Identifier: toggle 0 means an EPC with attribute bits, toggle 1 a non-EPC tag with an AFI.
    ''' </summary>
    Public NotInheritable Class Gen2PCWord1

        Friend Const LengthShift As Integer = 11
        Friend Const MaxEPCWords As Integer = 31
        Friend Const UMIBit As UInt16 = &H400US
        Friend Const XIBit As UInt16 = &H200US
        Friend Const ToggleBit As UInt16 = &H100US
        Friend Const NSIByteMask As UInt16 = &HFFUS

        Private Sub New()
        End Sub

        ''' <summary>
        ''' For example 15 words with the toggle set and AFI &amp;HC0 give &amp;H79C0.
        ''' </summary>
        Public Shared Function Create(ByVal NumEPCWords As Integer, ByVal UseNSI As Boolean, ByVal AFI As Byte) As UInt16
            If NumEPCWords < 0 OrElse NumEPCWords > MaxEPCWords Then
                Throw New ArgumentOutOfRangeException("NumEPCWords", NumEPCWords, "A Gen2 PC word holds an EPC length of 0 to 31 words")
            End If
            Return CUShort((NumEPCWords << LengthShift) Or If(UseNSI, ToggleBit, 0US) Or AFI)
        End Function

        Friend Shared Function GetNumEPCWords(ByVal Gen2PC As UInt16) As Integer
            Return Gen2PC >> LengthShift
        End Function

    End Class

End Namespace
