' Attaches validation rules to Windows Forms controls, tints invalid controls with a warning back
' color and lets the caller ask which registered controls are still invalid. Each Add method
' builds a ControlRule subclass and passes it to AddValidatorFor. That method stores the rule in
' both the Validators list and the control's Tag, sets the initial text, wires KeyPress,
' TextChanged, LostFocus and, for combo boxes, SelectedIndexChanged, then validates once. The
' shared event handlers find the rule again through Tag, so keys are filtered as they are typed,
' every text change re-runs the check and repaints, and leaving the control trims and reformats
' valid text. The query methods read the cached IsValid flags rather than checking again.
Imports System.Net
Imports System.Text.RegularExpressions
Imports Dialogs

Namespace Windows.Forms
   '+-----------------------------------------------------------------------------
   '| Class: FormValidator
   '|
   '| Implements a Windows Form's control validation.
   '|
   '| This code will set the BackgroundColor of the control to display LightPink when invalid.
   '| When the control loses focus the text box value will reformat for the caller's consumption.
   '| To assist the user entering data some of the validators below will prevent invalid
   '| characters from being entered into the text box.
   '+-----------------------------------------------------------------------------
   Public Class FormValidator

#Region "validator data types"
      ''' <summary>
      ''' Base for every rule. It holds the control, the back color the control had when registered
      ''' and the cached result of the last check. Subclasses override CheckValid and, where needed,
      ''' OnKeyPress and TryReformat; the defaults here accept everything and filter no keys.
      ''' </summary>
      Private MustInherit Class ControlRule
         Public Owner As FormValidator
         Public TargetControl As Control
         ''' <summary>
         ''' Captured at construction, before any tinting, so it can be restored when the text
         ''' becomes valid and when RemoveControl unregisters the control.
         ''' </summary>
         Public OriginalBackColor As Color
         Public AutoTrim As Boolean
         ''' <summary>
         ''' Starts False so a rule counts as invalid until Revalidate runs; AddValidatorFor calls
         ''' Revalidate right after registration.
         ''' </summary>
         Public IsValid As Boolean
         Public Sub New(owner As FormValidator, targetControl As Control)
            Me.Owner = owner
            Me.TargetControl = targetControl
            OriginalBackColor = targetControl.BackColor
            AutoTrim = False
            IsValid = False
         End Sub
         ''' <summary>
         ''' Re-runs CheckValid, caches the result in IsValid and repaints the control. If
         ''' InvalidBackColor were Color.Empty the control would keep its original color even while
         ''' invalid. The event is raised only after IsValid is updated, so its handlers and
         ''' IsControlValid see the new result.
         ''' </summary>
         Public Sub Revalidate()
            IsValid = CheckValid(TargetControl)
            If IsValid Or (InvalidBackColor = Color.Empty) Then
               TargetControl.BackColor = OriginalBackColor
            Else
               TargetControl.BackColor = InvalidBackColor
            End If
            ' Raise the ControlValidated event 
            Owner.OnControlValidated(Me)
         End Sub
         ''' <summary>
         ''' The Boolean result of TryReformat is dropped; UpdateTextFormat calls this only when the
         ''' cached IsValid is True.
         ''' </summary>
         Public Sub Reformat()
            TryReformat(TargetControl)
         End Sub
         ''' <summary>
         ''' Called from PreventEnterText before the character reaches the control; setting
         ''' e.Handled to True discards the key.
         ''' </summary>
         Public Overridable Sub OnKeyPress(ctrl As Control, ByVal e As KeyPressEventArgs)
         End Sub
         Public Overridable Function CheckValid(ctrl As Control) As Boolean
            Return True
         End Function
         Public Overridable Function TryReformat(ctrl As Control) As Boolean
            Return True
         End Function
      End Class
#Region "String Constraint coders"
      ''' <summary>
      ''' Requires non-blank text. For a ComboBox it instead requires a SelectedIndex above a
      ''' threshold read from ResourceData, so typed combo text alone does not count.
      ''' </summary>
      Private NotInheritable Class NotBlankRule
         Inherits ControlRule
         ''' <summary>
         ''' The TextBox length limit is applied only when maxTextBoxLen reaches a threshold read
         ''' from ResourceData; the default of -1 is compared against it like any other value.
         ''' Controls that are not TextBoxes keep their own limits.
         ''' </summary>
         Public Sub New(ByVal owner As FormValidator, ByVal ctrl As Control, Optional maxTextBoxLen As Integer = -1)
            MyBase.New(owner, ctrl)
            If maxTextBoxLen >= ResourceData.ReadInt32(5128) Then
               Dim txt As TextBox = TryCast(ctrl, TextBox)
               If txt IsNot Nothing Then txt.MaxLength = maxTextBoxLen
            End If
            ' Leaving the control trims its text, which matches the trimmed blank test in
            ' CheckValid.
            AutoTrim = True
         End Sub
         Public Overrides Function CheckValid(ctrl As Control) As Boolean
            Dim bValid As Boolean = False
            If TypeOf ctrl Is ComboBox Then
               bValid = (CType(ctrl, ComboBox).SelectedIndex > ResourceData.ReadInt32(5120))
            Else
               ' Text made only of spaces trims to empty and fails. For example, "   " is invalid
               ' while " a " is valid.
               bValid = (String.IsNullOrEmpty(Trim(ctrl.Text)) = False)
            End If
            Return bValid
         End Function
      End Class
      ''' <summary>
      ''' Valid when the text matches Pattern. Regex.IsMatch succeeds on a match anywhere in the
      ''' text, so the pattern \d+ accepts "a1b" unless it is anchored with ^ and $.
      ''' </summary>
      Private NotInheritable Class RegExRule
         Inherits ControlRule
         Protected Pattern As String
         Public Sub New(ByVal owner As FormValidator, ByVal ctrl As Control, patternParam As String)
            MyBase.New(owner, ctrl)
            Pattern = patternParam
         End Sub
         Public Overrides Function CheckValid(ctrl As Control) As Boolean
            Return Regex.IsMatch(ctrl.Text, Pattern)
         End Function
      End Class
      ''' <summary>
      ''' Hands both the check and the reformat to caller-supplied delegates. A missing validator
      ''' accepts any text, and a missing reformatter leaves the text as it is.
      ''' </summary>
      Private NotInheritable Class CustomRule
         Inherits ControlRule
         Protected Validator As CustomValidator
         Protected Reformatter As CustomReformatter
         Public Sub New(ByVal owner As FormValidator, ByVal ctrl As Control, cb As CustomValidator, rCb As CustomReformatter)
            MyBase.New(owner, ctrl)
            Validator = cb
            Reformatter = rCb
         End Sub
         Public Overrides Function CheckValid(ctrl As Control) As Boolean
            If Validator IsNot Nothing Then
               Return Validator(ctrl)
            End If
            Return True
         End Function
         Public Overrides Function TryReformat(ctrl As Control) As Boolean
            If Reformatter IsNot Nothing Then
               Return Reformatter(ctrl)
            End If
            Return True
         End Function
      End Class
#End Region
#Region "Number Constraint coders"
      ''' <summary>
      ''' Signed 32-bit range. OnKeyPress is left empty, so any key can be typed, including a sign,
      ''' and all checking happens in CheckValid.
      ''' </summary>
      Private NotInheritable Class IntegerRangeRule
         Inherits ControlRule
         Public ReadOnly MaxLength As Integer
         Protected MinValue As Integer
         Protected MaxValue As Integer
         Protected AlwaysAllowZero As Boolean
         Protected AllowBlank As Boolean
         Public Sub New(ByVal owner As FormValidator, ByVal ctrl As Control, minVal As Integer, maxVal As Integer, alwaysAllowZero As Boolean, allowBlank As Boolean)
            MyBase.New(owner, ctrl)
            Dim tbx As TextBox
            ' The longest Int32 text decides the limit: "2147483647" has 10 characters and
            ' "-2147483648" has 11. The limit is therefore 11 whatever range is requested.
            MaxLength = Math.Max(Integer.MaxValue.ToString().Length, Integer.MinValue.ToString().Length)
            tbx = TryCast(ctrl, TextBox)
            If tbx IsNot Nothing Then tbx.MaxLength = MaxLength
            MinValue = minVal
            MaxValue = maxVal
            Me.AlwaysAllowZero = alwaysAllowZero
            Me.AllowBlank = allowBlank
         End Sub
         Public Overrides Sub OnKeyPress(ctrl As Control, ByVal e As KeyPressEventArgs)
            ' Do Nothing Here
         End Sub
         Public Overrides Function CheckValid(ctrl As Control) As Boolean
            ' Blank text is valid only when AllowBlank is set. Text that Integer.TryParse rejects,
            ' including values beyond Int32, is invalid.
            If String.IsNullOrEmpty(ctrl.Text) Then Return AllowBlank
            Dim value As Integer
            If Not Integer.TryParse(ctrl.Text, value) Then Return False
            If MinValue <= value AndAlso value <= MaxValue Then Return True
            ' The zero exception is tested after the range. For example, with range 5..10 and
            ' AlwaysAllowZero set, "0" is valid but "3" is not.
            If AlwaysAllowZero AndAlso value = 0 Then Return True
            Return False
         End Function
      End Class
      ''' <summary>
      ''' Unsigned 32-bit range. Keys are filtered to digits, and the text limit is derived from the
      ''' range bounds.
      ''' </summary>
      Private NotInheritable Class UIntegerRangeRule
         Inherits ControlRule
         Protected MinValue As UInt32
         Protected MaxValue As UInt32
         Protected AlwaysAllowZero As Boolean
         Protected AllowBlank As Boolean
         Public Sub New(ByVal owner As FormValidator, ByVal ctrl As Control, minVal As UInt32, maxVal As UInt32, alwaysAllowZero As Boolean, allowBlank As Boolean)
            MyBase.New(owner, ctrl)
            Dim tbx As TextBox = TryCast(ctrl, TextBox)
            If tbx IsNot Nothing Then
               ' Starts from a floor read from ResourceData and widens to the longer text of
               ' minVal and maxVal. For example, maxVal 4000000000 needs 10 characters.
               Dim maxLen As Int32 = ResourceData.ReadInt32(5192)
               Dim NewMaxLen As Int32 = minVal.ToString().Length
               If NewMaxLen > maxLen Then maxLen = NewMaxLen
               NewMaxLen = maxVal.ToString().Length
               If NewMaxLen > maxLen Then maxLen = NewMaxLen
               tbx.MaxLength = maxLen
            End If
            MinValue = minVal
            MaxValue = maxVal
            Me.AlwaysAllowZero = alwaysAllowZero
            Me.AllowBlank = allowBlank
         End Sub
         Public Overrides Sub OnKeyPress(ctrl As Control, ByVal e As KeyPressEventArgs)
            ' Digits and control characters pass. Control characters include Backspace and the
            ' Ctrl+V paste key, so pasted text is not filtered here and CheckValid still has to
            ' reject non-digits.
            e.Handled = If(Char.IsDigit(e.KeyChar) OrElse Char.IsControl(e.KeyChar), False, True)
         End Sub
         Public Overrides Function CheckValid(ctrl As Control) As Boolean
            If String.IsNullOrEmpty(ctrl.Text) Then Return AllowBlank
            Dim txt As String = ctrl.Text
            ' The pattern match gates the conversion below, and digits past the UInt32 range are
            ' invalid rather than an overflow.
            If Not Regex.IsMatch(txt, StringTable.ReadString(6863)) Then Return False
            Dim value As UInt32
            If Not UInt32.TryParse(txt, value) Then Return False
            If MinValue <= value AndAlso value <= MaxValue Then Return True
            ' With an unsigned type MinValue is at least 0, so this branch only changes the result
            ' when MinValue is above zero.
            If AlwaysAllowZero AndAlso value = 0 Then Return True
            Return False
         End Function
      End Class
      ''' <summary>
      ''' Signed 64-bit range, built like UIntegerRangeRule: same key filter, same range-derived
      ''' length limit from its own ResourceData floor, and the same pattern gate before parsing.
      ''' </summary>
      Private NotInheritable Class LongRangeRule
         Inherits ControlRule
         Protected MinValue As Int64
         Protected MaxValue As Int64
         Protected AlwaysAllowZero As Boolean
         Protected AllowBlank As Boolean
         Public Sub New(ByVal owner As FormValidator, ByVal ctrl As Control, minVal As Int64, maxVal As Int64, alwaysAllowZero As Boolean, allowBlank As Boolean)
            MyBase.New(owner, ctrl)
            Dim tbx As TextBox = TryCast(ctrl, TextBox)
            If tbx IsNot Nothing Then
               Dim maxLen As Int32 = ResourceData.ReadInt32(5224)
               ' A negative bound counts its minus sign. For example, -1000 needs 5 characters.
               Dim NewMaxLen As Int32 = minVal.ToString().Length
               If NewMaxLen > maxLen Then maxLen = NewMaxLen
               NewMaxLen = maxVal.ToString().Length
               If NewMaxLen > maxLen Then maxLen = NewMaxLen
               tbx.MaxLength = maxLen
            End If
            MinValue = minVal
            MaxValue = maxVal
            Me.AlwaysAllowZero = alwaysAllowZero
            Me.AllowBlank = allowBlank
         End Sub
         Public Overrides Sub OnKeyPress(ctrl As Control, ByVal e As KeyPressEventArgs)
            e.Handled = If(Char.IsDigit(e.KeyChar) OrElse Char.IsControl(e.KeyChar), False, True)
         End Sub
         Public Overrides Function CheckValid(ctrl As Control) As Boolean
            If String.IsNullOrEmpty(ctrl.Text) Then Return AllowBlank
            Dim txt As String = ctrl.Text
            ' The pattern match gates the conversion below, and digits past the Int64 range are
            ' invalid rather than an overflow.
            If Not Regex.IsMatch(txt, StringTable.ReadString(6863)) Then Return False
            Dim value As Int64
            If Not Int64.TryParse(txt, value) Then Return False
            If MinValue <= value AndAlso value <= MaxValue Then Return True
            ' Zero can be accepted outside the range. For example, range -10..-1 with
            ' AlwaysAllowZero set accepts "0".
            If AlwaysAllowZero AndAlso value = 0 Then Return True
            Return False
         End Function
      End Class
      ''' <summary>
      ''' Unsigned 64-bit range, built like the other whole-number rules with its own ResourceData
      ''' floor for the length limit.
      ''' </summary>
      Private NotInheritable Class ULongRangeRule
         Inherits ControlRule
         Protected MinValue As UInt64
         Protected MaxValue As UInt64
         Protected AlwaysAllowZero As Boolean
         Protected AllowBlank As Boolean
         Public Sub New(ByVal owner As FormValidator, ByVal ctrl As Control, minVal As UInt64, maxVal As UInt64, alwaysAllowZero As Boolean, allowBlank As Boolean)
            MyBase.New(owner, ctrl)
            Dim tbx As TextBox = TryCast(ctrl, TextBox)
            If tbx IsNot Nothing Then
               Dim maxLen As Int32 = ResourceData.ReadInt32(5256)
               Dim NewMaxLen As Int32 = minVal.ToString().Length
               If NewMaxLen > maxLen Then maxLen = NewMaxLen
               NewMaxLen = maxVal.ToString().Length
               If NewMaxLen > maxLen Then maxLen = NewMaxLen
               tbx.MaxLength = maxLen
            End If
            MinValue = minVal
            MaxValue = maxVal
            Me.AlwaysAllowZero = alwaysAllowZero
            Me.AllowBlank = allowBlank
         End Sub
         Public Overrides Sub OnKeyPress(ctrl As Control, ByVal e As KeyPressEventArgs)
            e.Handled = If(Char.IsDigit(e.KeyChar) OrElse Char.IsControl(e.KeyChar), False, True)
         End Sub
         Public Overrides Function CheckValid(ctrl As Control) As Boolean
            If String.IsNullOrEmpty(ctrl.Text) Then Return AllowBlank
            Dim txt As String = ctrl.Text
            ' The pattern match gates the conversion below, and digits past the UInt64 range are
            ' invalid rather than an overflow.
            If Not Regex.IsMatch(txt, StringTable.ReadString(6863)) Then Return False
            Dim value As UInt64
            If Not UInt64.TryParse(txt, value) Then Return False
            If MinValue <= value AndAlso value <= MaxValue Then Return True
            ' MinValue cannot be negative here, so this branch only matters when MinValue is above
            ' zero.
            If AlwaysAllowZero AndAlso value = 0 Then Return True
            Return False
         End Function
      End Class
      ''' <summary>
      ''' Floating-point range. No keys are filtered, and the caller chooses the text limit, which
      ''' AddDouble defaults to 21.
      ''' </summary>
      Private NotInheritable Class DoubleRangeRule
         Inherits ControlRule
         Protected MinValue As Double
         Protected MaxValue As Double
         Protected AlwaysAllowZero As Boolean
         Protected AllowBlank As Boolean
         Public Sub New(ByVal owner As FormValidator, ByVal ctrl As Control, minVal As Double, maxVal As Double, maxLength As Integer, alwaysAllowZero As Boolean, allowBlank As Boolean)
            MyBase.New(owner, ctrl)
            Dim tbx As TextBox = TryCast(ctrl, TextBox)
            If tbx IsNot Nothing Then tbx.MaxLength = maxLength
            MinValue = minVal
            MaxValue = maxVal
            Me.AlwaysAllowZero = alwaysAllowZero
            Me.AllowBlank = allowBlank
         End Sub
         Public Overrides Sub OnKeyPress(ctrl As Control, ByVal e As KeyPressEventArgs)
            ' Do Nothing here
         End Sub
         Public Overrides Function CheckValid(ctrl As Control) As Boolean
            If String.IsNullOrEmpty(ctrl.Text) Then Return AllowBlank
            Dim value As Double
            ' Double.TryParse uses the current culture, so the decimal separator follows the
            ' user's locale. The culture's NaN symbol parses, but NaN fails both range comparisons
            ' and the zero test, so it is invalid.
            If Not Double.TryParse(ctrl.Text, value) Then Return False
            If MinValue <= value AndAlso value <= MaxValue Then Return True
            If AlwaysAllowZero Then
               If value = 0 Then Return True
            End If
            Return False
         End Function
      End Class
      ''' <summary>
      ''' IP address text. Blank text is always valid, with no AllowBlank setting involved, and the
      ''' length limit is read from ResourceData.
      ''' </summary>
      Private NotInheritable Class IPAddressRule
         Inherits ControlRule
         Public Sub New(ByVal owner As FormValidator, ByVal ctrl As Control)
            MyBase.New(owner, ctrl)
            Dim tbx As TextBox = TryCast(ctrl, TextBox)
            If tbx IsNot Nothing Then tbx.MaxLength = ResourceData.ReadInt32(5324)
            AutoTrim = True
         End Sub
         Public Overrides Function CheckValid(ctrl As Control) As Boolean
            If String.IsNullOrEmpty(ctrl.Text) Then Return True
            Dim txtFromCtrl As String = ctrl.Text
            ' Occurrences of a string read from StringTable are removed before matching. Only this
            ' local copy changes; the control's text is not rewritten.
            txtFromCtrl = Replace(txtFromCtrl, StringTable.ReadString(6894), "")
            Dim IPMatch As Match = Regex.Match(txtFromCtrl, StringTable.ReadString(6975))
            If Not IPMatch.Success Then Return False
            ' The match must cover the whole text, so extra characters before or after a matching
            ' part make it invalid.
            If IPMatch.Value <> txtFromCtrl Then Return False
            ' IPAddress.Parse turns the text into the address's own string form. If parsing fails,
            ' an empty string is tested in its place.
            Try
               txtFromCtrl = IPAddress.Parse(txtFromCtrl).ToString()
            Catch ex As Exception
               txtFromCtrl = ""
            End Try
            ' The parsed form must also match the same pattern in full, so input that parses to a
            ' form the pattern does not cover is rejected.
            IPMatch = Regex.Match(txtFromCtrl, StringTable.ReadString(6975))
            If Not IPMatch.Success Then Return False
            If IPMatch.Value <> txtFromCtrl Then Return False
            Return True
         End Function
      End Class
#End Region
#Region "DateTime Constraint coders"
      ''' <summary>
      ''' Date range with inclusive bounds and no zero exception; keys are not filtered.
      ''' </summary>
      Private NotInheritable Class DateRangeRule
         Inherits ControlRule
         Public ReadOnly MaxLength As Integer
         Protected MinValue As DateTime
         Protected MaxValue As DateTime
         Protected AllowBlank As Boolean
         Public Sub New(ByVal owner As FormValidator, ByVal ctrl As Control, minVal As DateTime, maxVal As DateTime, allowBlank As Boolean)
            MyBase.New(owner, ctrl)
            Dim tbx As TextBox
            ' Uses the longer of DateTime.MaxValue and DateTime.MinValue in the current culture's
            ' default format, so the limit changes with the locale.
            MaxLength = Math.Max(DateTime.MaxValue.ToString().Length, DateTime.MinValue.ToString().Length)
            tbx = TryCast(ctrl, TextBox)
            If tbx IsNot Nothing Then tbx.MaxLength = MaxLength
            MinValue = minVal
            MaxValue = maxVal
            Me.AllowBlank = allowBlank
         End Sub
         Public Overrides Sub OnKeyPress(ctrl As Control, ByVal e As KeyPressEventArgs)
            ' Do Nothing Here
         End Sub
         Public Overrides Function CheckValid(ctrl As Control) As Boolean
            If String.IsNullOrEmpty(ctrl.Text) Then Return AllowBlank
            Dim value As DateTime
            ' DateTime.TryParse uses the current culture, the same culture AddDate's DateTime
            ' overload uses to turn InitValue into text. A date typed without a time parses as
            ' midnight of that day.
            If Not DateTime.TryParse(ctrl.Text, value) Then Return False
            If MinValue <= value AndAlso value <= MaxValue Then Return True
            Return False
         End Function
      End Class
#End Region
#End Region

#Region "LocalTypes"
      ''' <summary>
      ''' MovingFocusToControl is raised just before SetFocusToFirstInvalidControl focuses a
      ''' control. ControlValidated is raised after every Revalidate with the new result.
      ''' </summary>
      Public Delegate Sub MovingFocusToControlDelegate(Ctrl As Control)
      Public Delegate Sub ControlValidatedDelegate(Ctrl As Control, IsValid As Boolean)
      Public Event MovingFocusToControl As MovingFocusToControlDelegate
      Public Event ControlValidated As ControlValidatedDelegate
      ''' <summary>
      ''' CustomValidator returns True for valid content. CustomReformatter rewrites the control's
      ''' text, and its return value is ignored by Reformat.
      ''' </summary>
      Public Delegate Function CustomValidator(ByVal Ctrl As Control) As Boolean
      Public Delegate Function CustomReformatter(ByVal Ctrl As Control) As Boolean
#End Region
#Region "Class Members"
      ''' <summary>
      ''' Kept in registration order, which is the order GetFirstInvalidControl scans.
      ''' </summary>
      Private Validators As New List(Of ControlRule)
      ''' <summary>
      ''' Shared by every instance; Revalidate paints it on any control whose check fails.
      ''' </summary>
      Public Shared ReadOnly InvalidBackColor As Color = Color.LightPink
#End Region
#Region "Add Validator"
#Region "String Constraint validators"
      Public Sub AddNotBlank(ByVal Ctrl As Control, ByVal InitValue As String)
         ' The length limit passed in comes from ResourceData. Whether it is applied depends on
         ' NotBlankRule's own threshold.
         AddValidatorFor(New NotBlankRule(Me, Ctrl, ResourceData.ReadInt32(5092)), InitValue)
      End Sub
#End Region
#Region "Add Number Constraint validators"
      Public Sub AddInteger(ByVal Ctrl As Control, ByVal InitValue As Integer, ByVal MinValue As Integer, ByVal MaxValue As Integer, Optional AlwaysAllowZero As Boolean = False, Optional AllowBlank As Boolean = False)
         ' The typed overloads convert InitValue with ToString. The String overloads pass the text
         ' unchanged, so a blank or out-of-range start value is shown and flagged at once.
         AddValidatorFor(New IntegerRangeRule(Me, Ctrl, MinValue, MaxValue, AlwaysAllowZero, AllowBlank), InitValue.ToString())
      End Sub
      Public Sub AddInteger(ByVal Ctrl As Control, InitValue As String, ByVal MinValue As Integer, ByVal MaxValue As Integer, Optional AlwaysAllowZero As Boolean = False, Optional AllowBlank As Boolean = False)
         AddValidatorFor(New IntegerRangeRule(Me, Ctrl, MinValue, MaxValue, AlwaysAllowZero, AllowBlank), InitValue)
      End Sub
      Public Sub AddUInteger(ByVal Ctrl As Control, ByVal InitValue As UInt32, ByVal MinValue As UInt32, ByVal MaxValue As UInt32, Optional AlwaysAllowZero As Boolean = False, Optional AllowBlank As Boolean = False)
         AddValidatorFor(New UIntegerRangeRule(Me, Ctrl, MinValue, MaxValue, AlwaysAllowZero, AllowBlank), InitValue.ToString())
      End Sub
      Public Sub AddUInteger(ByVal Ctrl As Control, InitValue As String, ByVal MinValue As UInt32, ByVal MaxValue As UInt32, Optional AlwaysAllowZero As Boolean = False, Optional AllowBlank As Boolean = False)
         AddValidatorFor(New UIntegerRangeRule(Me, Ctrl, MinValue, MaxValue, AlwaysAllowZero, AllowBlank), InitValue)
      End Sub
      Public Sub AddLong(ByVal Ctrl As Control, ByVal InitValue As Long, ByVal MinValue As Long, ByVal MaxValue As Long, Optional AlwaysAllowZero As Boolean = False, Optional AllowBlank As Boolean = False)
         AddValidatorFor(New LongRangeRule(Me, Ctrl, MinValue, MaxValue, AlwaysAllowZero, AllowBlank), InitValue.ToString())
      End Sub
      Public Sub AddLong(ByVal Ctrl As Control, InitValue As String, ByVal MinValue As Long, ByVal MaxValue As Long, Optional AlwaysAllowZero As Boolean = False, Optional AllowBlank As Boolean = False)
         AddValidatorFor(New LongRangeRule(Me, Ctrl, MinValue, MaxValue, AlwaysAllowZero, AllowBlank), InitValue)
      End Sub
      Public Sub AddULong(ByVal Ctrl As Control, ByVal InitValue As UInt64, ByVal MinValue As UInt64, ByVal MaxValue As UInt64, Optional AlwaysAllowZero As Boolean = False, Optional AllowBlank As Boolean = False)
         AddValidatorFor(New ULongRangeRule(Me, Ctrl, MinValue, MaxValue, AlwaysAllowZero, AllowBlank), InitValue.ToString())
      End Sub
      Public Sub AddULong(ByVal Ctrl As Control, InitValue As String, ByVal MinValue As UInt64, ByVal MaxValue As UInt64, Optional AlwaysAllowZero As Boolean = False, Optional AllowBlank As Boolean = False)
         AddValidatorFor(New ULongRangeRule(Me, Ctrl, MinValue, MaxValue, AlwaysAllowZero, AllowBlank), InitValue)
      End Sub
      ''' <summary>
      ''' The Double start value is converted with the current culture, so it parses back under the
      ''' same rules CheckValid uses.
      ''' </summary>
      Public Sub AddDouble(ByVal Ctrl As Control, ByVal InitValue As Double, ByVal MinValue As Double, ByVal MaxValue As Double, Optional MaxLength As Integer = 21, Optional AlwaysAllowZero As Boolean = False, Optional AllowBlank As Boolean = False)
         AddValidatorFor(New DoubleRangeRule(Me, Ctrl, MinValue, MaxValue, MaxLength, AlwaysAllowZero, AllowBlank), InitValue.ToString())
      End Sub
      Public Sub AddDouble(ByVal Ctrl As Control, InitValue As String, ByVal MinValue As Double, ByVal MaxValue As Double, Optional MaxLength As Integer = 21, Optional AlwaysAllowZero As Boolean = False, Optional AllowBlank As Boolean = False)
         AddValidatorFor(New DoubleRangeRule(Me, Ctrl, MinValue, MaxValue, MaxLength, AlwaysAllowZero, AllowBlank), InitValue)
      End Sub
      Public Sub AddIPAddress(ByVal Ctrl As Control, InitIPAdrs As String)
         AddValidatorFor(New IPAddressRule(Me, Ctrl), InitIPAdrs)
      End Sub
#End Region
#Region "Add DateTime Constraint validators"
      Public Sub AddDate(ByVal Ctrl As Control, InitValue As System.DateTime, ByVal MinValue As System.DateTime, ByVal MaxValue As System.DateTime, Optional AllowBlank As Boolean = False)
         AddValidatorFor(New DateRangeRule(Me, Ctrl, MinValue, MaxValue, AllowBlank), InitValue.ToString())
      End Sub
      Public Sub AddDate(ByVal Ctrl As Control, InitValue As String, ByVal MinValue As System.DateTime, ByVal MaxValue As System.DateTime, Optional AllowBlank As Boolean = False)
         AddValidatorFor(New DateRangeRule(Me, Ctrl, MinValue, MaxValue, AllowBlank), InitValue)
      End Sub
#End Region
#Region "Add Custom Constraint validators"
      Public Sub AddCustomRegEx(ByVal Ctrl As Control, ByVal InitText As String, ByVal Pattern As String, Optional ByVal AutoTrim As Boolean = False)
         ' AutoTrim is set before registration so it already applies the first time the control
         ' loses focus.
         Dim p As New RegExRule(Me, Ctrl, Pattern)
         p.AutoTrim = AutoTrim
         AddValidatorFor(p, InitText)
      End Sub
      Public Sub AddCustom(ByVal Ctrl As Control, ByVal InitText As String, ByVal Validator As CustomValidator, Optional ByVal AutoTrim As Boolean = False)
         Dim p As New CustomRule(Me, Ctrl, Validator, Nothing)
         p.AutoTrim = AutoTrim
         AddValidatorFor(p, InitText)
      End Sub
      ''' <summary>
      ''' This overload leaves AutoTrim at False, so text is not trimmed before the reformatter
      ''' runs.
      ''' </summary>
      Public Sub AddCustom(ByVal Ctrl As Control, ByVal InitText As String, ByVal Validator As CustomValidator, Reformatter As CustomReformatter)
         AddValidatorFor(New CustomRule(Me, Ctrl, Validator, Reformatter), InitText)
      End Sub
#End Region
#End Region
#Region "Methods"
      '+-----------------------------------------------------------------------------
      '| Function: AllControlsAreValid
      '|
      '| Purpose: Verifys whether all controls in the form are valid.
      '|
      '| Parameters: None
      '|
      '| Returns
      '|    Boolean   True when all form controls are valid
      '+-----------------------------------------------------------------------------
      Public Function AllControlsAreValid() As Boolean
         ' Reads cached flags only and runs no checks. With no registered controls the result is
         ' True.
         Return GetFirstInvalidControl() Is Nothing
      End Function
      '+-----------------------------------------------------------------------------
      '| Function: SetFocusToFirstInvalidControl
      '|
      '| Purpose: Passes the focus to the first invalid control in the form. 
      '|
      '| Parameters: None
      '|
      '| Returns: Nothing
      '+-----------------------------------------------------------------------------
      Public Sub SetFocusToFirstInvalidControl()
         Dim FirstInvalidCtrl As Control = GetFirstInvalidControl()
         If FirstInvalidCtrl IsNot Nothing Then
            ' Event handlers run before focus actually moves to the control.
            RaiseEvent MovingFocusToControl(FirstInvalidCtrl)
            FirstInvalidCtrl.Focus()
         End If
      End Sub
      '+-----------------------------------------------------------------------------
      '| Function GetFirstInvalidControl() As Control
      '|
      '| Purpose: To get the first registered control that is invalid 
      '|
      '| Parameters: none
      '|
      '| Returns:
      '| Type      Description
      '| Control   Gets the first invalid control when one is available, Nothing when no controls are invalid
      '+-----------------------------------------------------------------------------
      Public Function GetFirstInvalidControl() As Control
         ' Returns the first invalid control in registration order.
         For Each CtrlNode As ControlRule In Me.Validators
            If Not CtrlNode.IsValid Then Return CtrlNode.TargetControl
         Next
         Return Nothing
      End Function
      Public Function IsControlValid(Ctrl As Control) As Boolean
         Dim bValid As Boolean = True
         For Each CtrlNode As ControlRule In Me.Validators
            ' A control that was never registered counts as valid. If a control has several rules,
            ' only the first one is read.
            If Ctrl Is CtrlNode.TargetControl Then
               bValid = CtrlNode.IsValid
               Exit For
            End If
         Next
         Return bValid
      End Function
      '+-----------------------------------------------------------------------------
      '| Function: RemoveControl(Ctrl As Control)
      '|
      '| Purpose: Unregister a control and remove its event handlers.
      '+-----------------------------------------------------------------------------
      Public Sub RemoveControl(Ctrl As Control)
         Dim FoundRule As ControlRule = Nothing
         Dim CtrlNode As ControlRule
         ' The loop does not stop at a match, so a control registered more than once has its last
         ' matching rule removed.
         For Each CtrlNode In Validators
            If Ctrl Is CtrlNode.TargetControl Then
               FoundRule = CtrlNode
            End If
         Next
         If FoundRule IsNot Nothing Then
            RemoveHandler FoundRule.TargetControl.KeyPress, AddressOf Me.PreventEnterText
            RemoveHandler FoundRule.TargetControl.TextChanged, AddressOf Me.UpdateControlColor
            If TypeOf FoundRule.TargetControl Is ComboBox Then
               RemoveHandler CType(FoundRule.TargetControl, ComboBox).SelectedIndexChanged, AddressOf Me.ComboSelectionChanged
            End If
            RemoveHandler FoundRule.TargetControl.LostFocus, AddressOf Me.UpdateTextFormat
            ' Removes the tint whatever the last result was.
            FoundRule.TargetControl.BackColor = FoundRule.OriginalBackColor
            Validators.Remove(FoundRule)
         End If
      End Sub

      Public Sub ReValidateControl(Ctrl As Control)
         ' iterate through our collection in the validator list for the control sent only
         ' Enforce correct colors for a textbox having invalid/valid pink/white colors.
         Dim CtrlNode As ControlRule
         ' Only the first matching rule is re-run. Passing a control that was never registered
         ' does nothing.
         For Each CtrlNode In Me.Validators
            If Ctrl Is CtrlNode.TargetControl Then
               CtrlNode.Revalidate()
               Return
            End If
         Next
      End Sub

      '+-----------------------------------------------------------------------------
      '| Raise the ControlValidated event
      '+-----------------------------------------------------------------------------
      Private Sub OnControlValidated(ByVal rule As ControlRule)
         ' IsValid has already been refreshed by Revalidate when this runs.
         RaiseEvent ControlValidated(rule.TargetControl, rule.IsValid)
      End Sub
      Private Sub AddValidatorFor(rule As ControlRule, ByVal InitValue As String)
         ' Tag is how the shared handlers find the rule, so any earlier Tag value on the control
         ' is replaced.
         rule.TargetControl.Tag = rule
         Validators.Add(rule)
         ' Set before the handlers are attached, so this assignment does not run
         ' UpdateControlColor. The explicit Revalidate below supplies the first check.
         rule.TargetControl.Text = InitValue
         AddHandler rule.TargetControl.KeyPress, AddressOf Me.PreventEnterText
         AddHandler rule.TargetControl.TextChanged, AddressOf Me.UpdateControlColor
         If TypeOf rule.TargetControl Is ComboBox Then
            ' A selection change drives NotBlankRule's index test for combo boxes, so it
            ' revalidates like a text change.
            AddHandler CType(rule.TargetControl, ComboBox).SelectedIndexChanged, AddressOf Me.ComboSelectionChanged
         End If
         AddHandler rule.TargetControl.LostFocus, AddressOf Me.UpdateTextFormat
         ' Raise the ControlValidated event 
         rule.Revalidate()
      End Sub
#End Region
#Region "Event Handlers"
      ''' <summary>
      ''' Handlers find the rule through Tag; a sender without a ControlRule in Tag is ignored.
      ''' </summary>
      Private Sub ComboSelectionChanged(sender As Object, e As System.EventArgs)
         Dim ctrl As Control = TryCast(sender, Control)
         If ctrl IsNot Nothing Then
            Dim rule As ControlRule = TryCast(ctrl.Tag, ControlRule)
            If rule IsNot Nothing Then rule.Revalidate()
         End If
      End Sub
      ''' <summary>
      ''' Lets the rule veto the key before the control inserts it.
      ''' </summary>
      Private Sub PreventEnterText(sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
         Dim ctrl As Control = TryCast(sender, Control)
         If ctrl IsNot Nothing Then
            Dim rule As ControlRule = TryCast(ctrl.Tag, ControlRule)
            If rule IsNot Nothing Then rule.OnKeyPress(ctrl, e)
         End If
      End Sub
      ''' <summary>
      ''' Runs on every text change, including changes made in code, which keeps the cached IsValid
      ''' current.
      ''' </summary>
      Private Sub UpdateControlColor(sender As Object, e As System.EventArgs)
         Dim ctrl As Control = TryCast(sender, Control)
         If ctrl IsNot Nothing Then
            Dim rule As ControlRule = TryCast(ctrl.Tag, ControlRule)
            If rule IsNot Nothing Then rule.Revalidate()
         End If
      End Sub
      Private Sub UpdateTextFormat(sender As Object, e As System.EventArgs)
         Dim ctrl As Control = TryCast(sender, Control)
         If ctrl IsNot Nothing Then
            Dim rule As ControlRule = TryCast(ctrl.Tag, ControlRule)
            ' Assigning changed text raises TextChanged, which revalidates, so IsValid reflects
            ' the trimmed text before the next step tests it.
            If rule.AutoTrim Then ctrl.Text = Trim(ctrl.Text)
            ' Only valid text is reformatted, so a reformatter never sees text its rule rejected.
            If rule.IsValid Then rule.Reformat()
         End If
      End Sub
#End Region

   End Class
End Namespace
