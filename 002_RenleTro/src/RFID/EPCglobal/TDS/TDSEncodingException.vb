Namespace RFID.EPCglobal.TDS

    ''' <summary>
    ''' A field value that an encoding scheme cannot hold.
    ''' </summary>
    Public Class TDSEncodingException
        Inherits Exception

        ''' <summary>
        ''' With ("SGTIN-96", "Filter", 9, 0, 7) the message reads "SGTIN-96: Filter value 9 is
        ''' outside the range 0 to 7"; the bounds are objects, so each prints through its own
        ''' ToString.
        ''' </summary>
        Public Sub New(ByVal EncodingScheme As String, ByVal FieldName As String, ByVal Value As Object, ByVal MinValue As Object, ByVal MaxValue As Object)
            MyBase.New(String.Format("{0}: {1} value {2} is outside the range {3} to {4}", EncodingScheme, FieldName, Value, MinValue, MaxValue))
        End Sub

        Public Sub New(ByVal EncodingScheme As String, ByVal FieldName As String, ByVal Value As Object, ByVal Message As String)
            ' The value is put in quotes, so leading or trailing spaces in a text field still show
            ' in the message.
            MyBase.New(String.Format("{0}: {1} value ""{2}"": {3}", EncodingScheme, FieldName, Value, Message))
        End Sub

    End Class

End Namespace
