Public Class OnScreenKeyboard

  ''' <summary>
  ''' True while the keyboard is shown; it never takes activation (WndProc), so ActiveForm cannot tell.
  ''' </summary>
  Public ReadOnly Property IsActive As Boolean
    Get
      Return Visible
    End Get
  End Property

  Private Sub Form_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
    AddHandler VirtualKeyboard.Pressed, AddressOf VirtualKeyboard_Pressed
  End Sub

  Private Sub VirtualKeyboard_Pressed(ByVal sender As System.Object, ByVal e As KeyboardEventArgs)
    ' SendKeys treats +, ^, %, ~ and braces as codes.
    SendKeys.Send(e.Character)
  End Sub

#Region "***CONTROL APPS***"

  Protected Overrides ReadOnly Property CreateParams As System.Windows.Forms.CreateParams
    Get
      Dim oCP As CreateParams = MyBase.CreateParams
      ' An extended style: the window takes clicks but is not activated by them.
      oCP.ExStyle = oCP.ExStyle Or WS_EX_NOACTIVATE
      Return oCP
    End Get
  End Property

  Private Const WS_EX_NOACTIVATE As Integer = &H8000000
  Private Const WM_MOUSEACTIVATE As Integer = &H21
  Private Const MA_NOACTIVATE As Integer = &H3

  Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)

    ' Refusing activation on click keeps focus in the target application, where the keys go.
    If m.Msg = WM_MOUSEACTIVATE Then
      m.Result = New IntPtr(MA_NOACTIVATE)
    Else
      MyBase.WndProc(m)
    End If

  End Sub

#End Region

  Private Sub lblClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblClose.Click
    Me.Close()
  End Sub

End Class
