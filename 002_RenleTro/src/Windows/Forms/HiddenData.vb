Namespace Windows.Forms
    ''' <summary>
    ''' The library's hidden constants. Their data is not part of this project, so every value
    ''' reads as 0 and the rules that use one do what they can without it.
    ''' </summary>
    Friend NotInheritable Class ResourceData
        Public Shared Function ReadInt32(ByVal Id As Integer) As Integer
            Return 0
        End Function
    End Class

    ''' <summary>
    ''' The library's hidden strings. Their data is not part of this project, so every string
    ''' reads as empty.
    ''' </summary>
    Friend NotInheritable Class StringTable
        Public Shared Function ReadString(ByVal Id As Integer) As String
            Return String.Empty
        End Function
    End Class
End Namespace
