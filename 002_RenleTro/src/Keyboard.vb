''' <summary>
''' The on-screen keyboard's keys: a grid of buttons for the chosen KeyboardKind. A click raises Pressed with
''' the key in SendKeys form; Shift only makes the next letter a capital.
''' </summary>
Public Class Keyboard
    Inherits UserControl

    Public Event Pressed As EventHandler(Of KeyboardEventArgs)

    ''' <summary>
    ''' One string per row, keys separated by spaces; Back, Enter, Shift and Space are the named keys. No key is
    ''' one of the characters SendKeys reads as codes (+ ^ % ~ ( ) { } [ ]).
    ''' </summary>
    Private Shared ReadOnly StandardRows As String() = {
        "1 2 3 4 5 6 7 8 9 0 - = Back",
        "q w e r t y u i o p",
        "a s d f g h j k l ; ' Enter",
        "Shift z x c v b n m , . /",
        "Space"}
    Private Shared ReadOnly AlphabeticalRows As String() = {
        "1 2 3 4 5 6 7 8 9 0 Back",
        "a b c d e f g h i",
        "j k l m n o p q r",
        "s t u v w x y z Enter",
        "Shift - . Space"}
    Private Shared ReadOnly KidsRows As String() = {
        "a b c d e f g",
        "h i j k l m n",
        "o p q r s t u",
        "v w x y z Back",
        "Space"}

    Private _keyboardType As KeyboardKind = KeyboardKind.Standard
    Private _shift As Boolean

    Public Sub New()
        BuildKeys()
    End Sub

    Public Property KeyboardType As KeyboardKind
        Get
            Return _keyboardType
        End Get
        Set(value As KeyboardKind)
            _keyboardType = value
            BuildKeys()
        End Set
    End Property

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        BuildKeys()
    End Sub

    ''' <summary>
    ''' Lays the rows out over the whole control; the keys of a row share its width evenly.
    ''' </summary>
    Private Sub BuildKeys()
        Dim rows As String() = If(_keyboardType = KeyboardKind.Alphabetical, AlphabeticalRows,
                                  If(_keyboardType = KeyboardKind.Kids, KidsRows, StandardRows))
        SuspendLayout()
        While Controls.Count > 0
            Controls(0).Dispose()
        End While
        Dim rowHeight As Integer = ClientSize.Height \ rows.Length
        For r As Integer = 0 To rows.Length - 1
            Dim keys As String() = rows(r).Split(" "c)
            Dim keyWidth As Integer = ClientSize.Width \ keys.Length
            For k As Integer = 0 To keys.Length - 1
                Dim key As New Button With {.Text = keys(k), .TabStop = False,
                    .Bounds = New Rectangle(k * keyWidth, r * rowHeight, keyWidth, rowHeight)}
                AddHandler key.Click, AddressOf Key_Click
                Controls.Add(key)
            Next
        Next
        ResumeLayout()
    End Sub

    Private Sub Key_Click(sender As Object, e As EventArgs)
        Dim key As String = DirectCast(sender, Button).Text
        Select Case key
            Case "Shift"
                _shift = Not _shift
                Return
            Case "Back" : key = "{BACKSPACE}"
            Case "Enter" : key = "{ENTER}"
            Case "Space" : key = " "
            Case Else
                If _shift Then key = key.ToUpper()
        End Select
        _shift = False
        RaiseEvent Pressed(Me, New KeyboardEventArgs(key))
    End Sub

End Class
