' Clone makes a deep copy by writing the object to an in-memory stream with XmlSerializer and
' reading it back, so only state that XmlSerializer handles is copied.
Imports System.Xml.Serialization
Imports System.IO

Namespace Warehouse_Inventory
Public Class SmartShelfTagData
    Public Function Clone() As SmartShelfTagData
        Dim copy As SmartShelfTagData
        Using ms As New MemoryStream()
            Dim ser As New XmlSerializer(GetType(SmartShelfTagData))
            ser.Serialize(ms, Me)
            ms.Seek(0, 0)
            copy = ser.Deserialize(ms)
        End Using
        Return copy
    End Function
End Class
End Namespace
