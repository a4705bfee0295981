Imports System.IO

Namespace Warehouse_Inventory
''' <summary>
''' BinaryFormatter in Clone needs this attribute, and AntennaConfig must be serializable too.
''' </summary>
<Serializable>
Public Class ReaderInfo : Implements ICloneable
    Public Property SerialNumber As String
    Public Property Enabled As Boolean
    Public Property IPAddress As String
    Public Property Name As String
    Public Property License As String
    Public Property Antennas As AntennaConfig()

    ''' <summary>
    ''' Each call builds a new control that feeds tag reads into the given queue.
    ''' </summary>
    Public Shared Function CreateControl(IPAddress As String, License As String, TagQueue As BlockingQueue(Of TagActivity)) As LLRPControl
        Return New LLRPControl(IPAddress, License, TagQueue)
    End Function

    Public Overrides Function ToString() As String
        Return Me.SerialNumber
    End Function

    ''' <summary>
    ''' A serialize round trip gives a deep copy, so the Antennas array is not shared.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Using ms As New MemoryStream(1024)
            Call New Runtime.Serialization.Formatters.Binary.BinaryFormatter().Serialize(ms, Me)
            ms.Position = 0
            Return New Runtime.Serialization.Formatters.Binary.BinaryFormatter().Deserialize(ms)
        End Using
    End Function

End Class
End Namespace
