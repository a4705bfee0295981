Namespace RFID.EPCglobal.TDS

    ''' <summary>
    ''' Tag data that no scheme here decodes, kept as it is and written as an EPC raw URI.
    ''' </summary>
    Friend NotInheritable Class EPCRawEncoding
        Inherits EPCEncoding

        Friend Sub New(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16)
            _GenerateEncodings(NumBits, Gen2PC, If(EPCData, New UInt16() {}))
        End Sub

        Public Overrides Function GetEncodingString() As String
            Return String.Format("Raw: Binary {0}, Hex {1}", GetBinaryString(), GetHexString())
        End Function

        Protected Overrides ReadOnly Property _EncodingScheme() As String
            Get
                Return "raw"
            End Get
        End Property

    End Class

End Namespace
