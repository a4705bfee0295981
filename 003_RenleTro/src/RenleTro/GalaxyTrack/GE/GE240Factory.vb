' A singleton sub-factory that builds GE240 tags for the NonEPCTag machinery. Register hands the
' one shared instance to NonEPCTag.RegisterTagSubFactory, and after that the base class can ask it
' whether an AFI or a URI belongs to GE240 and call it to create or parse tags. Create first
' builds the GE240 from the raw PC word and EPC data, then checks the tag's own AFI with
' IsValidAFI.
Imports RenleTro.Utility
Imports RenleTro.RFID.EPCglobal.TDS
Imports RenleTro.GalaxyTrack.GE.MelleLio

Namespace RenleTro.GalaxyTrack.GE

Public Class GE240Factory
Inherits NonEPCTagSubFactory

#Region " Properties and Methods Specific to the GE240Factory Class "

Protected Shared mInstance As GE240Factory = New GE240Factory()

Protected Sub New()
    MyBase.New()
End Sub

Public Shared ReadOnly Property Instance() As GE240Factory
    Get
        Return mInstance
    End Get
End Property

Public Shared Sub Register()
    NonEPCTag.RegisterTagSubFactory(mInstance)
End Sub

#End Region ' Properties and Methods Specific to the GE240Factory Class

#Region " Methods that Override Base Class NonEPCTagSubFactory Methods "

Public Overrides Function IsValidAFI(ByVal AFI As Byte) As Boolean
    ' Every AFI, whether GE240's own or any other, gets GE240.SupportsNonEPCPartialDecoding as its
    ' answer.
    Select Case AFI
        Case GE240.NonEPCTagType
            Return GE240.SupportsNonEPCPartialDecoding
        Case Else
            Return GE240.SupportsNonEPCPartialDecoding
    End Select
End Function

Public Overrides Function IsValidTagEncoding(ByVal Uri As String) As Boolean
    Return Uri.StartsWith(GE240.UriTagTypePrefix)
End Function

Public Overrides Function Create(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16) As NonEPCTag
    Return Create(GE240.NonEPCTagType, Gen2PC, EPCData)
End Function

Public Overrides Function Create(ByVal NumBits As Int32, ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16) As NonEPCTag
    Dim tag As GE240 = New GE240(Gen2PC, EPCData)
    ' A tag whose AFI fails the check is returned as Nothing, so callers must test the result
    ' before using it.
    If Not IsValidAFI(tag.AFI) Then tag = Nothing
    Return tag

End Function
Public Overrides Function ParseTagEncodingUri(ByVal Uri As String) As NonEPCTag
    Return GE240.ParseTagEncodingURI(Uri)
End Function

#End Region ' Methods that Override Base Class NonEPCTagSubFactory Methods

End Class

End Namespace
