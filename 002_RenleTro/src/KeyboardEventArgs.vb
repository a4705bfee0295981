Public Class KeyboardEventArgs
    Inherits EventArgs

    Private ReadOnly _keyboardKeyPressed As String

    Public Sub New(KeyboardKeyPressed As String)
        ' The key text is stored unchecked, so Nothing or empty passes through.
        _keyboardKeyPressed = KeyboardKeyPressed
    End Sub

    Public ReadOnly Property KeyboardKeyPressed As String
        Get
            Return _keyboardKeyPressed
        End Get
    End Property

    ''' <summary>
    ''' The same key text, in the SendKeys form that OnScreenKeyboard passes on.
    ''' </summary>
    Public ReadOnly Property Character As String
        Get
            Return _keyboardKeyPressed
        End Get
    End Property
End Class
