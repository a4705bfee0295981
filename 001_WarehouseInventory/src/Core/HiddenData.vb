Namespace Core
    ''' <summary>
    ''' The program's hidden constants. Their data is not part of this project, so every value
    ''' reads as 0 and the code that uses one does what it can without it.
    ''' </summary>
    Public NotInheritable Class EmbeddedBlob
        Public Shared Function ReadInt32(ByVal Offset As Integer) As Integer
            Return 0
        End Function

        Public Shared Function ReadDouble(ByVal Offset As Integer) As Double
            Return 0
        End Function
    End Class

    ''' <summary>
    ''' The program's hidden strings. Their data is not part of this project, so every string
    ''' reads as empty.
    ''' </summary>
    Public NotInheritable Class ResourceLoader
        Public Shared Function GetString(ByVal Id As Integer) As String
            Return String.Empty
        End Function
    End Class
End Namespace
