Namespace RFID.EPCglobal.TDS

    ''' <summary>
    ''' The EPC memory bank as a reader reports it: the PC word and the EPC words after it.
    ''' </summary>
    Public Class EPCMemory

        Protected mProtocolControl As UInt16
        Protected mEPCData() As UInt16

        Public Sub New(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16)
            mProtocolControl = Gen2PC
            mEPCData = If(Utility.ArrayEx.Clone(EPCData), New UInt16() {})
        End Sub

        ''' <summary>
        ''' The decoded tag: what a registered non-EPC factory builds from the data, else the raw
        ''' data. Never Nothing, and never shares the word array with this memory.
        ''' </summary>
        Public Function GetCopy() As EPCEncoding
            Return EPCEncoding.FromTagData(mEPCData.Length * 16, mProtocolControl, mEPCData)
        End Function

    End Class

End Namespace
