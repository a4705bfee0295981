Namespace RFID.EPCglobal.TDS

    ''' <summary>
    ''' Decodes one family of non-EPC tags. A factory given to NonEPCTag.RegisterTagSubFactory is
    ''' asked for every tag whose PC toggle bit is set and for every URI that is no EPC raw URI.
    ''' </summary>
    Public MustInherit Class NonEPCTagSubFactory

        Protected Sub New()
        End Sub

        Public MustOverride Function IsValidAFI(ByVal AFI As Byte) As Boolean

        Public MustOverride Function IsValidTagEncoding(ByVal Uri As String) As Boolean

        Public MustOverride Function Create(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16) As NonEPCTag

        ''' <summary>
        ''' Returns Nothing, or throws, when the data is not of this factory's family.
        ''' </summary>
        Public MustOverride Function Create(ByVal NumBits As Int32, ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16) As NonEPCTag

        Public MustOverride Function ParseTagEncodingUri(ByVal Uri As String) As NonEPCTag

    End Class

End Namespace
