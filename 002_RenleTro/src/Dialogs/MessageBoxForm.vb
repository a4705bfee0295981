' Shows a custom replacement for the standard message box, built from the same WinForms enums that
' MessageBox.Show takes. The constructor only stores its arguments, putting
' HostEnvironment.AppName in place of a Nothing caption. The Load handler turns each stored value
' into control settings through the shared helper functions. SetupButtons fills the three designer
' buttons from the right, so the last button in a set always lands on ThirdButton. A click copies
' that button's DialogResult to the form and closes it, so the caller reads the choice from the
' form's DialogResult.
Option Explicit On
Option Strict On
Option Infer On

Imports RenleTro
Namespace Global.Dialogs

    ''' <summary>
    ''' Форма, отображаемая в качестве диалогового окна.
    ''' </summary>
    Friend NotInheritable Class MessageBoxForm

#Region "Поля"

        ''' <summary>
        ''' Indexes assigned to IconLabel.ImageIndex; 0 to 3 must match the order of images in the
        ''' label's image list, and -1 means the label shows no image.
        ''' </summary>
        Private Const ICON_IDX_NONE As Integer = -1
        Private Const ICON_IDX_INFORMATION As Integer = 0
        Private Const ICON_IDX_QUESTION As Integer = 1
        Private Const ICON_IDX_WARNING As Integer = 2
        Private Const ICON_IDX_ERROR As Integer = 3

        ''' <summary>
        ''' Values captured by the constructor and applied only in frmDialog_Load, so they must be
        ''' set before the form is shown; the caption is never Nothing here because a missing one is
        ''' replaced by HostEnvironment.AppName.
        ''' </summary>
        Private _caption As String
        Private _text As String
        Private _buttons As System.Windows.Forms.MessageBoxButtons
        Private _icon As System.Windows.Forms.MessageBoxIcon
        Private _defaultButton As System.Windows.Forms.MessageBoxDefaultButton
        Private _options As System.Windows.Forms.MessageBoxOptions

#End Region

#Region "Конструктор"

        ''' <summary>
        ''' Инициализирует новый объект <see cref="MessageBoxForm"/>.
        ''' </summary>
        Public Sub New(
         ByVal text As String, ByVal caption As String,
         ByVal buttons As System.Windows.Forms.MessageBoxButtons,
         ByVal icon As System.Windows.Forms.MessageBoxIcon,
         ByVal defaultButton As System.Windows.Forms.MessageBoxDefaultButton,
         ByVal options As System.Windows.Forms.MessageBoxOptions)

            '
            Me.InitializeComponent()
            '
            If (caption Is Nothing) Then
                '
                caption = HostEnvironment.AppName
                '
            End If
            '
            _caption = caption
            ' Unlike the caption, these values are kept exactly as passed; undefined enum values
            ' are handled later by the Case Else branches of the conversion helpers.
            _text = text
            _buttons = buttons
            _icon = icon
            _defaultButton = defaultButton
            _options = options
            '
        End Sub

#End Region

#Region "Обработчики событий формы"

        ''' <summary>
        ''' Applies the stored state in one pass: caption, icon index, message text, alignment and
        ''' reading order from the option flags, then the visible buttons and default button.
        ''' </summary>
        Private Sub frmDialog_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            '
            Me.Text = _caption
            '
            Me.IconLabel.ImageIndex = ToSysImageID(_icon)
            '
            Me.MessageLabel.Text = _text
            '
            Me.MessageLabel.TextAlign = GetMessageBoxAlignment(_options)
            '
            Me.MessageLabel.RightToLeft = GetRightToLeft(_options)
            '
            SetupButtons(_buttons, _defaultButton)
            '
        End Sub

        ''' <summary>
        ''' Shared by all three buttons; the result reported to the caller is the DialogResult that
        ''' SetupButtons gave the clicked button, not a value fixed per control.
        ''' </summary>
        Private Sub btn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ThirdButton.Click, SecondButton.Click, FirstButton.Click
            '
            Me.DialogResult = DirectCast(sender, System.Windows.Forms.Button).DialogResult
            '
            Me.Close()
            '
        End Sub

#End Region

#Region "Методы"

        ''' <summary>
        ''' Настраивает отоброжение кнопок
        ''' </summary>
        ''' <param name="b"> Список кнопок отображаемых в диалоге </param>
        ''' <param name="d"> Кнопка по умолчанию </param>
        Private Sub SetupButtons(ByVal b As MessageBoxButtons, ByVal d As System.Windows.Forms.MessageBoxDefaultButton)
            '
            Dim buttonsList() As System.Windows.Forms.Button =
            {
                Me.FirstButton,
                Me.SecondButton,
                Me.ThirdButton
            }
            '
            For Each btn As System.Windows.Forms.Button In buttonsList
                '
                btn.Visible = False
                '
            Next
            '
            Me.AcceptButton = Nothing
            '
            Me.CancelButton = Nothing
            '
            Dim buttons As List(Of System.Windows.Forms.DialogResult) = GetButtonSet(b)
            '
            Dim defaultButton As Integer = DefaultButtonToIndex(d)
            '
            Dim offset As Integer = (buttonsList.Length - buttons.Count)
            '
            For dlgButtonIndex As Integer = 0 To (buttons.Count - 1)
                '
                Dim btn As System.Windows.Forms.Button = buttonsList(offset + dlgButtonIndex)
                '
                btn.Text = DialogResultToString(buttons(dlgButtonIndex))
                '
                btn.DialogResult = buttons(dlgButtonIndex)
                '
                btn.Visible = True
                '
                If (dlgButtonIndex = defaultButton) Then
                    '
                    Me.AcceptButton = btn
                    '
                    btn.Select()
                    '
                End If
                '
            Next
            '
        End Sub

        ''' <summary>
        ''' Преобразует одно из значений перечисления <see cref="MessageBoxIcon"/> в индекс значка.
        ''' </summary>
        Private Shared Function ToSysImageID(ByVal icon As System.Windows.Forms.MessageBoxIcon) As Integer
            '
            Select Case icon
                '
                Case MessageBoxIcon.Asterisk : Return ICON_IDX_INFORMATION
                    '
                Case MessageBoxIcon.Error : Return ICON_IDX_ERROR
                    '
                Case MessageBoxIcon.Exclamation : Return ICON_IDX_WARNING
                    '
                Case MessageBoxIcon.Hand : Return ICON_IDX_ERROR
                    '
                Case MessageBoxIcon.Information : Return ICON_IDX_INFORMATION
                    '
                Case MessageBoxIcon.None : Return ICON_IDX_NONE
                    '
                Case MessageBoxIcon.Question : Return ICON_IDX_QUESTION
                    '
                Case MessageBoxIcon.Stop : Return ICON_IDX_ERROR
                    '
                Case MessageBoxIcon.Warning : Return ICON_IDX_WARNING
                    '
                Case Else
                    '
                    Return ICON_IDX_NONE
                    '
            End Select

        End Function

        ''' <summary>
        ''' Returns the results in left-to-right display order, with one to three entries; any
        ''' unrecognised MessageBoxButtons value falls back to a single OK button.
        ''' </summary>
        Private Shared Function GetButtonSet(ByVal buttons As System.Windows.Forms.MessageBoxButtons) As List(Of System.Windows.Forms.DialogResult)
            '
            Dim buttonsList As List(Of System.Windows.Forms.DialogResult) = New List(Of System.Windows.Forms.DialogResult)
            '
            Select Case buttons
                '
                Case MessageBoxButtons.AbortRetryIgnore
                    '
                    buttonsList.Add(System.Windows.Forms.DialogResult.Abort)
                    '
                    buttonsList.Add(System.Windows.Forms.DialogResult.Retry)
                    '
                    buttonsList.Add(System.Windows.Forms.DialogResult.Ignore)
                    '
                Case MessageBoxButtons.OK
                    '
                    buttonsList.Add(System.Windows.Forms.DialogResult.OK)
                    '
                Case MessageBoxButtons.OKCancel
                    '
                    buttonsList.Add(System.Windows.Forms.DialogResult.OK)
                    '
                    buttonsList.Add(System.Windows.Forms.DialogResult.Cancel)
                    '
                Case MessageBoxButtons.RetryCancel
                    '
                    buttonsList.Add(System.Windows.Forms.DialogResult.Retry)
                    '
                    buttonsList.Add(System.Windows.Forms.DialogResult.Cancel)
                    '
                Case MessageBoxButtons.YesNo
                    '
                    buttonsList.Add(System.Windows.Forms.DialogResult.Yes)
                    '
                    buttonsList.Add(System.Windows.Forms.DialogResult.No)
                    '
                Case MessageBoxButtons.YesNoCancel
                    '
                    buttonsList.Add(System.Windows.Forms.DialogResult.Yes)
                    '
                    buttonsList.Add(System.Windows.Forms.DialogResult.No)
                    '
                    buttonsList.Add(System.Windows.Forms.DialogResult.Cancel)
                    '
                Case Else
                    '
                    buttonsList.Add(System.Windows.Forms.DialogResult.OK)
                    '
            End Select
            '
            Return buttonsList
            '
        End Function

        ''' <summary>
        ''' Gives the default button's position within the visible set, not within all three
        ''' controls. For YesNo, Button2 gives 1, and with offset 1 SetupButtons puts it on
        ''' ThirdButton ("No"). If the index is at least the number of visible buttons (Button3 with
        ''' OK), no button becomes AcceptButton and none is selected. Undefined values give 0.
        ''' </summary>
        Private Shared Function DefaultButtonToIndex(ByVal def As Integer) As Integer
            '
            Select Case def
                '
                Case MessageBoxDefaultButton.Button1 : Return 0
                    '
                Case MessageBoxDefaultButton.Button2 : Return 1
                    '
                Case MessageBoxDefaultButton.Button3 : Return 2
                    '
                Case Else : Return 0
                    '
            End Select
            '
        End Function

        ''' <summary>
        ''' The leading ampersand makes the next letter the button's keyboard mnemonic, so Alt+Y
        ''' picks "Yes"; labels are fixed English text, and an unknown result shows "&amp;None".
        ''' </summary>
        Private Shared Function DialogResultToString(ByVal dlgResult As System.Windows.Forms.DialogResult) As String
            '
            Select Case dlgResult
                '
                Case System.Windows.Forms.DialogResult.Abort : Return "&Abort"
                    '
                Case System.Windows.Forms.DialogResult.Cancel : Return "&Cancel"
                    '
                Case System.Windows.Forms.DialogResult.Ignore : Return "&Ignore"
                    '
                Case System.Windows.Forms.DialogResult.No : Return "&No"
                    '
                Case System.Windows.Forms.DialogResult.None : Return "&None"
                    '
                Case System.Windows.Forms.DialogResult.OK : Return "&OK"
                    '
                Case System.Windows.Forms.DialogResult.Retry : Return "&Retry"
                    '
                Case System.Windows.Forms.DialogResult.Yes : Return "&Yes"
                    '
                Case Else : Return "&None"
                    '
            End Select

        End Function

        ''' <summary>
        ''' Tests only the RightAlign flag, so other option flags don't matter here: with RightAlign
        ''' set the message is centred vertically against the right edge, otherwise against the
        ''' left.
        ''' </summary>
        Private Shared Function GetMessageBoxAlignment(ByVal options As System.Windows.Forms.MessageBoxOptions) As System.Drawing.ContentAlignment
            '
            Return If(((options And System.Windows.Forms.MessageBoxOptions.RightAlign) <> System.Windows.Forms.MessageBoxOptions.RightAlign), _
                      System.Drawing.ContentAlignment.MiddleLeft, _
                      System.Drawing.ContentAlignment.MiddleRight)
            '
        End Function

        ''' <summary>
        ''' Tests only the RtlReading flag and applies the result only to MessageLabel; the form
        ''' itself and the buttons keep their own RightToLeft setting.
        ''' </summary>
        Private Shared Function GetRightToLeft(ByVal options As System.Windows.Forms.MessageBoxOptions) As System.Windows.Forms.RightToLeft
            '
            Return If(((options And System.Windows.Forms.MessageBoxOptions.RtlReading) <> System.Windows.Forms.MessageBoxOptions.RtlReading), _
                      System.Windows.Forms.RightToLeft.No, _
                      System.Windows.Forms.RightToLeft.Yes)
            '
        End Function

#End Region

    End Class

End Namespace
