Namespace Security
    Public NotInheritable Class Crypto
        ''' <summary>
        ''' The CRC-32 of the salt and both keys, as eight hex digits; empty when a key is missing.
        ''' </summary>
        Public Shared Function GetCrcCheckString(ByVal Salt As String, ByVal Key1 As String, ByVal Key2 As String) As String
            If String.IsNullOrEmpty(Key1) OrElse String.IsNullOrEmpty(Key2) Then Return String.Empty
            Dim Crc As UInteger = &HFFFFFFFFUI
            For Each b As Byte In System.Text.Encoding.UTF8.GetBytes(Salt & Key1 & Key2)
                Crc = Crc Xor b
                For i As Integer = 1 To 8
                    Crc = If((Crc And 1UI) <> 0UI, (Crc >> 1) Xor &HEDB88320UI, Crc >> 1)
                Next
            Next
            Return (Not Crc).ToString("X8")
        End Function
    End Class
End Namespace
