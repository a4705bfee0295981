' Maps a row of the Readers table through LINQ to SQL attributes, keyed by serial number, with its
' antenna configurations linked through their ReaderId. A shared factory builds the LLRPControl
' for a reader's address and license, and Clone returns a deep copy made by a binary serialization
' round trip.
Imports System.IO

Namespace Warehouse_Inventory
''' <summary>
''' Clone's BinaryFormatter round trip needs this attribute, and every field, including the
''' AntennaConfigs set, must be serializable too.
''' </summary>
<Serializable>
<Global.System.Data.Linq.Mapping.Table(Name:="Readers")>
Public Class ReaderInfo : Implements ICloneable
    <Global.System.Data.Linq.Mapping.Column(IsPrimaryKey:=True)>
    Public Property SerialNumber As String
    <Global.System.Data.Linq.Mapping.Column>
    Public Property Enabled As Boolean
    <Global.System.Data.Linq.Mapping.Column>
    Public Property IPAddress As String
    <Global.System.Data.Linq.Mapping.Column>
    Public Property ReaderName As String
    <Global.System.Data.Linq.Mapping.Column>
    Public Property MACAddress As String
    <Global.System.Data.Linq.Mapping.Column>
    Public Property License As String
    <Global.System.Data.Linq.Mapping.Association(ThisKey:="SerialNumber", OtherKey:="ReaderId")>
    Public Property AntennaConfigs As New Global.System.Data.Linq.EntitySet(Of AntennaConfig)

    Public Shared Function CreateControl(IPAddress As String, License As String, TagQueue As RenleTro.Utility.BlockingQueue(Of TagActivity)) As LLRPControl
        Return New LLRPControl(IPAddress, License, TagQueue)
    End Function

    Public Overrides Function ToString() As String
        Return Me.SerialNumber
    End Function

    Public Function Clone() As Object Implements ICloneable.Clone
        Using ms As New MemoryStream(1024)
            Call New Runtime.Serialization.Formatters.Binary.BinaryFormatter().Serialize(ms, Me)
            ' The stream is rewound so Deserialize reads from the start of what was just written.
            ms.Position = 0
            Return New Runtime.Serialization.Formatters.Binary.BinaryFormatter().Deserialize(ms)
        End Using
    End Function

End Class
End Namespace
