' Holds a reader's LLRP settings in public fields, keeping antenna properties, antenna
' configurations and hub configurations in lists sorted by UInt16 key.
Imports RenleTro.RFID.EPCglobal.LLRP
Imports RenleTro.RFID.Impinj.LLRP

Namespace Warehouse_Inventory
Public Class ReaderConfiguration_LLRP
    Public ReaderId As String
    Public AntProperties As SortedList(Of UInt16, AntennaProperties)
    Public AntConfigurations As SortedList(Of UInt16, AntennaConfiguration)
    Public ReaderTemp As Integer
    Public HubConfigurations As SortedList(Of UInt16, ImpinjHubConfiguration)

    ''' <summary>
    ''' Starts all three lists empty, so adds work at once; ReaderId stays Nothing and ReaderTemp
    ''' zero.
    ''' </summary>
    Public Sub New()
        AntProperties = New SortedList(Of UInt16, AntennaProperties)()
        AntConfigurations = New SortedList(Of System.UInt16, AntennaConfiguration)()
        HubConfigurations = New SortedList(Of System.UInt16, ImpinjHubConfiguration)()
    End Sub
End Class
End Namespace
