' Builds an in-memory tree from an XML stream and reads typed settings from it. Each node holds an
' element's local name, its attributes and its child elements. ReadNode reads the stream once and
' keeps a stack of open elements, so each new element is attached to the innermost element that is
' still open. Callers then use FindByValue to select direct children by element name, and the
' GetAttribute overloads to convert attribute text, falling back to a supplied default. The child
' list and the attribute table are created only when first accessed through Children and
' Attributes.
Namespace Core
    Friend NotInheritable Class ConfigNode
        ''' <summary>
        ''' Holds the element's local name, which ToString also returns.
        ''' </summary>
        Friend Value As String
        Friend ChildList As ArrayList
        Friend AttributeTable As Hashtable

        Friend Sub New()
        End Sub

        Public Overrides Function ToString() As String
            Return Value
        End Function

#Region "Helper Functions"
        ''' <summary>
        ''' Checks the field directly, so asking about a leaf does not allocate a list.
        ''' </summary>
        Friend ReadOnly Property HasChildren() As Boolean
            Get
                If ChildList IsNot Nothing Then
                    Return (ChildList.Count > 0)
                Else
                    Return False
                End If
            End Get
        End Property

        ''' <summary>
        ''' Creates the list on first access, so reading this on a leaf leaves an empty list behind.
        ''' </summary>
        Friend ReadOnly Property Children() As ArrayList
            Get
                If ChildList Is Nothing Then ChildList = New ArrayList
                Return ChildList
            End Get
        End Property

        Friend ReadOnly Property FirstChild() As ConfigNode
            Get
                If ChildList Is Nothing OrElse _
                   ChildList.Count < 1 Then Return Nothing
                ' TryCast yields Nothing if the item is not a ConfigNode.
                Return TryCast(ChildList.Item(0), ConfigNode)
            End Get
        End Property

        Friend ReadOnly Property LastChild() As ConfigNode
            Get
                If ChildList Is Nothing OrElse _
                   ChildList.Count < 1 Then Return Nothing
                Return TryCast(ChildList.Item(ChildList.Count - 1), ConfigNode)
            End Get
        End Property

        Friend ReadOnly Property Attributes() As Hashtable
            Get
                If AttributeTable Is Nothing Then AttributeTable = New Hashtable
                Return AttributeTable
            End Get
        End Property
#End Region

#Region "ReadXml"
        ''' <summary>
        ''' Returns an unnamed root whose children are the top-level elements. For example, reading
        ''' &lt;a x="1"&gt;&lt;b/&gt;&lt;/a&gt; adds a to the root and pushes it. It then adds b
        ''' under a without pushing it, because b is self-closing. The end of a pops a, leaving only
        ''' the root on the stack.
        ''' </summary>
        Friend Shared Function ReadNode(ByVal reader As Xml.XmlReader) As ConfigNode
            Dim stack = New ArrayList
            Dim index As Integer = stack.Add(New ConfigNode)
            Dim node As ConfigNode, parent As ConfigNode
            While reader.Read
                Select Case reader.NodeType
                    Case Xml.XmlNodeType.Element
                        ' Read before moving to the attributes, because IsEmptyElement describes
                        ' the element node. Self-closing elements produce no EndElement, so
                        ' pushing them would unbalance the stack.
                        Dim isEmptyElement As Boolean = reader.IsEmptyElement

                        node = New ConfigNode
                        node.Value = reader.LocalName

                        If reader.HasAttributes Then
                            Dim moved As Boolean = reader.MoveToFirstAttribute
                            ' Keys are qualified names including any prefix, and namespace
                            ' declarations arrive here as attributes too.
                            node.Attributes.Add(reader.Name, reader.Value)
                            While reader.MoveToNextAttribute
                                node.Attributes.Add(reader.Name, reader.Value)
                            End While
                        End If

                        parent = TryCast(stack.Item(stack.Count - 1), ConfigNode)
                        Dim childIndex As Integer = parent.Children.Add(node)

                        If Not isEmptyElement Then
                            stack.Add(node)
                        End If

                    Case Xml.XmlNodeType.EndElement
                        ' For well-formed input each pop matches an earlier push, so the root at
                        ' index 0 is never removed.
                        stack.RemoveAt(stack.Count - 1)
                End Select
            End While

            Return TryCast(stack.Item(0), ConfigNode)
        End Function
#End Region

#Region "GetInstances"
        ''' <summary>
        ''' Searches only direct children, not deeper descendants, and returns a new list that is
        ''' empty when nothing matches.
        ''' </summary>
        Friend Function FindByValue(ByVal name As String) As ArrayList
            Dim result As New ArrayList
            If Not ChildList Is Nothing Then
                Dim child As ConfigNode
                For Each child In ChildList
                    If child.Value = name Then
                        Dim addedIndex As Integer = result.Add(child)
                    End If
                Next
            End If

            Return result
        End Function
#End Region

#Region "GetSettings"
        Friend Function GetAttribute(ByVal name As String, ByVal defaultValue As Integer) As Integer
            ' Assigns the default first, so a missing table, a missing key or a parse error that
            ' the empty Catch swallows all return it. For example, "12" gives 12, while "12.5"
            ' makes Integer.Parse throw and yields the default.
            GetAttribute = defaultValue
            Try
                If AttributeTable IsNot Nothing Then
                    Dim raw As Object = AttributeTable.Item(name)
                    If raw IsNot Nothing Then
                        Return Integer.Parse(DirectCast(raw, String), Globalization.CultureInfo.InvariantCulture)
                    End If
                End If
            Catch
            End Try
        End Function


        Friend Function GetAttribute(ByVal name As String, ByVal defaultValue As Long) As Long
            GetAttribute = defaultValue
            Try
                If AttributeTable IsNot Nothing Then
                    Dim raw As Object = AttributeTable.Item(name)
                    If raw IsNot Nothing Then
                        ' NumberStyles.Integer allows only surrounding whitespace and a leading
                        ' sign, so "1,000" falls back to the default.
                        Return Long.Parse(DirectCast(raw, String), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture)
                    End If
                End If
            Catch
            End Try
        End Function

        Friend Function GetAttribute(ByVal name As String, ByVal defaultValue As Single) As Single
            GetAttribute = defaultValue
            Try
                If AttributeTable IsNot Nothing Then
                    Dim raw As Object = AttributeTable.Item(name)
                    If raw IsNot Nothing Then
                        ' The invariant culture makes "." the decimal separator regardless of
                        ' machine settings.
                        Return Single.Parse(DirectCast(raw, String), Globalization.CultureInfo.InvariantCulture)
                    End If
                End If
            Catch
            End Try
        End Function

        Friend Function GetAttribute(ByVal name As String, ByVal defaultValue As Date) As Date
            GetAttribute = defaultValue
            Try
                If AttributeTable IsNot Nothing Then
                    Dim raw As Object = AttributeTable.Item(name)
                    If raw IsNot Nothing Then
                        ' The attribute holds a tick count: "0" gives Date.MinValue, and a
                        ' negative or too-large count makes the Date constructor throw, which
                        ' returns the default.
                        Dim ticks As Long = Long.Parse(DirectCast(raw, String), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture)
                        GetAttribute = New Date(ticks)
                    End If
                End If
            Catch
            End Try
        End Function

        Friend Function GetAttribute(ByVal name As String, ByVal defaultValue As Boolean) As Boolean
            GetAttribute = defaultValue
            Try
                If AttributeTable IsNot Nothing Then
                    Dim raw As Object = AttributeTable.Item(name)
                    If raw IsNot Nothing Then
                        ' Boolean.Parse accepts "True" or "False" in any case, but "1" or "yes"
                        ' throws and yields the default.
                        Return Boolean.Parse(DirectCast(raw, String))
                    End If
                End If
            Catch
            End Try
        End Function

        Friend Function GetAttribute(ByVal name As String, ByVal defaultValue As String) As String
            GetAttribute = defaultValue
            Try
                If AttributeTable IsNot Nothing Then
                    Dim raw As Object = AttributeTable.Item(name)
                    If raw IsNot Nothing Then
                        ' Returned as stored, with no trimming or conversion.
                        Return DirectCast(raw, String)
                    End If
                End If
            Catch
            End Try
        End Function
#End Region

    End Class
End Namespace
