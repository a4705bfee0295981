' Turns objects into XML text and back with XmlSerializer, and derives short type names. The
' string overloads delegate to the TextWriter and TextReader overloads through
' StringWriterWithEncoding and StringReader. Serialized output carries no namespace declarations.
' The writer subclass reports UTF-8 rather than StringWriter's UTF-16, which sets the encoding the
' XML declaration names. This code compiles only when SILVERLIGHT is undefined.
Imports System.IO

Namespace Utility

    Public Module XmlHelper

#Region "Xml"

#If Not SILVERLIGHT Then

        ''' <summary>
        ''' Obj.GetType throws on Nothing.
        ''' </summary>
        Public Function GetClassName(ByVal Obj As Object) As String
            Dim FullTypeName = Obj.GetType().ToString()
            ' Keeps the part after the last dot, e.g. "RenleTro.Utility.XmlHelper" gives
            ' "XmlHelper".
            Return FullTypeName.Split(CType(".", Char()))(FullTypeName.Split(CType(".", Char())).Length - 1)
        End Function

        ''' <summary>
        ''' Works on Type.ToString, so a generic such as List(Of String) gives "String]" because
        ''' dots inside the argument list split too, and a nested type keeps its "Outer+Inner" form.
        ''' </summary>
        Public Function GetClassName(ByVal T As Type) As String
            Dim FullTypeName = T.ToString()
            Return FullTypeName.Split(CType(".", Char()))(FullTypeName.Split(CType(".", Char())).Length - 1)
        End Function

        ''' <summary>
        ''' Serializes an arbitrary object to XML.
        ''' </summary>
        Public Sub XmlSerialize(Of TObj)(ByVal TextWriter As TextWriter, ByVal Obj As TObj)
            ' Uses the runtime type rather than TObj, so a derived object passed as its base type
            ' still writes its own members.
            Dim serializer = New System.Xml.Serialization.XmlSerializer(Obj.GetType())
            Dim ns = New System.Xml.Serialization.XmlSerializerNamespaces()
            ' Mapping the empty prefix to the empty namespace stops the serializer from adding its
            ' default xsi and xsd declarations to the root element.
            ns.Add("", "")
            serializer.Serialize(TextWriter, Obj, ns)
        End Sub

        ''' <summary>
        ''' Serializes an arbitrary object to an XML string.
        ''' </summary>
        Public Function XmlSerialize(Of TObj)(ByVal Obj As TObj) As String
            Dim stringWriter = New StringWriterWithEncoding()
            XmlSerialize(stringWriter, Obj)
            Return stringWriter.ToString()
        End Function

        Public Function XmlDeserialize(ByVal TextReader As TextReader, ByVal Type As Type) As Object
            ' A new serializer is built on every call, and the caller must cast the Object result.
            Dim serializer = New System.Xml.Serialization.XmlSerializer(Type)
            Return serializer.Deserialize(TextReader)
        End Function

        Public Function XmlDeserialize(ByVal XmlString As String, ByVal Type As Type) As Object
            Return XmlDeserialize(New StringReader(XmlString), Type)
        End Function

        ''' <summary>
        ''' Deserializes an arbitrary object from XML.
        ''' </summary>
        Public Function XmlDeserialize(Of TObj As New)(ByVal TextReader As TextReader) As TObj

            ' Deserializes as the static TObj, so the XML root element must match that type or
            ' Deserialize throws InvalidOperationException.
            Dim serializer = New System.Xml.Serialization.XmlSerializer(GetType(TObj))
            Return DirectCast(serializer.Deserialize(TextReader), TObj)
        End Function

        ''' <summary>
        ''' Deserializes an arbitrary object from an XML string.
        ''' </summary>
        Public Function XmlDeserialize(Of TObj As New)(ByVal XmlString As String) As TObj
            Return XmlDeserialize(Of TObj)(New StringReader(XmlString))
        End Function

        Public Class StringWriterWithEncoding
            Inherits StringWriter

            ''' <summary>
            ''' Holds the same builder as the base writer, so StringBuilder and Text expose its live
            ''' buffer.
            ''' </summary>
            Protected mStringBuilder As System.Text.StringBuilder
            Protected mEncoding As System.Text.Encoding

            Public Sub New()
                Me.New(New System.Text.StringBuilder(), System.Text.Encoding.UTF8)
            End Sub

            Public Sub New(ByVal sb As System.Text.StringBuilder)
                Me.New(sb, System.Text.Encoding.UTF8)
            End Sub

            Public Sub New(ByVal Encoding As System.Text.Encoding)
                Me.New(New System.Text.StringBuilder(), Encoding)
            End Sub

            Public Sub New(ByVal StringBuilder As System.Text.StringBuilder, ByVal Encoding As System.Text.Encoding)
                MyBase.New(StringBuilder)
                Me.mStringBuilder = StringBuilder
                Me.mEncoding = Encoding
            End Sub

            Public ReadOnly Property StringBuilder() As System.Text.StringBuilder
                Get
                    Return mStringBuilder
                End Get
            End Property

            Public Overloads ReadOnly Property Text() As String
                Get
                    Return mStringBuilder.ToString()
                End Get
            End Property

            ''' <summary>
            ''' XmlSerializer reads this when it writes the encoding into the XML declaration, while
            ''' the characters still go to the builder as .NET strings.
            ''' </summary>
            Public Overrides ReadOnly Property Encoding() As System.Text.Encoding
                Get
                    Return mEncoding
                End Get
            End Property
        End Class

#End If

#End Region

    End Module

End Namespace
