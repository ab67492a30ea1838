' Attaches input rules to Windows Forms controls and keeps each control's valid or invalid state
' and its background colour current as the user types. Each Add method builds a rule object for
' one control and stores it in both the control's Tag and an internal list. It then sets the
' starting text, hooks the control's KeyPress, TextChanged, Leave and, for combo boxes,
' SelectedIndexChanged events, and validates once. The shared event handlers find the rule again
' only through Tag, so other code must not reuse a registered control's Tag. Every validation
' paints the control and raises ControlValidated, while the query methods read the cached IsValid
' flags in registration order instead of re-running the rules.
Imports System.ComponentModel
Imports System.Net

Namespace Windows.Forms

	''' <summary>
	''' Public signatures take UInt32 and UInt64 parameters, and unsigned integer types are not
	''' CLS-compliant.
	''' </summary>
	<CLSCompliant(False)>
	Public Class FormValidator

		''' <summary>
		''' Background painted on a control whose last validation failed; the valid colour is
		''' whatever the control had when it was registered.
		''' </summary>
		Public Shared ReadOnly InvalidBackColor As Color = Color.LightPink

#Region "Events"

		''' <summary>
		''' Raised with the target control just before SetFocusToFirstInvalidControl selects it, so
		''' subscribers run while focus is still on the previous control.
		''' </summary>
		Public Event MovingFocusToControl As MovingFocusToControlDelegate

		''' <summary>
		''' Raised after every validation of a registered control, including the first one inside
		''' Add, so a subscriber attached before an Add call also sees the starting state.
		''' </summary>
		Public Event ControlValidated As ControlValidatedDelegate

#End Region

#Region "Public Methods"

		''' <summary>
		''' Passes -1 as the maximum length, which leaves any TextBox MaxLength untouched.
		''' </summary>
		Public Sub AddNotBlank(ByVal Ctrl As Control, ByVal InitValue As String)
			Dim NotBlankVCI As New NotBlankValidationControlInfo(Me, Ctrl, -1)
			Add(NotBlankVCI, InitValue)
		End Sub

		''' <summary>
		''' InitValue is turned into text with ToString, and the bounds also fix a TextBox's
		''' MaxLength in the rule's constructor.
		''' </summary>
		Public Sub AddInteger(ByVal Ctrl As Control, ByVal InitValue As Integer, ByVal MinValue As Integer, ByVal MaxValue As Integer, Optional ByVal AlwaysAllowZero As Boolean = False, Optional ByVal AllowBlank As Boolean = False)
			Dim vci As New IntegerValidationControlInfo(Me, Ctrl, MinValue, MaxValue, AlwaysAllowZero, AllowBlank)
			Add(vci, InitValue.ToString)
		End Sub

		Public Sub AddInteger(ByVal Ctrl As Control, ByVal InitValue As String, ByVal MinValue As Integer, ByVal MaxValue As Integer, Optional ByVal AlwaysAllowZero As Boolean = False, Optional ByVal AllowBlank As Boolean = False)
			Dim vci As New IntegerValidationControlInfo(Me, Ctrl, MinValue, MaxValue, AlwaysAllowZero, AllowBlank)
			Add(vci, InitValue)
		End Sub

		''' <summary>
		''' Unsigned variant: a typed minus sign is swallowed and any text with a sign fails
		''' validation.
		''' </summary>
		Public Sub AddUInteger(ByVal Ctrl As Control, ByVal InitValue As UInt32, ByVal MinValue As UInt32, ByVal MaxValue As UInt32, Optional ByVal AlwaysAllowZero As Boolean = False, Optional ByVal AllowBlank As Boolean = False)
			Dim vci As New UIntegerValidationControlInfo(Me, Ctrl, MinValue, MaxValue, AlwaysAllowZero, AllowBlank)
			Add(vci, InitValue.ToString)
		End Sub

		Public Sub AddUInteger(ByVal Ctrl As Control, ByVal InitValue As String, ByVal MinValue As UInt32, ByVal MaxValue As UInt32, Optional ByVal AlwaysAllowZero As Boolean = False, Optional ByVal AllowBlank As Boolean = False)
			Dim vci As New UIntegerValidationControlInfo(Me, Ctrl, MinValue, MaxValue, AlwaysAllowZero, AllowBlank)
			Add(vci, InitValue)
		End Sub

		''' <summary>
		''' Same as AddInteger with 64-bit signed bounds.
		''' </summary>
		Public Sub AddLong(ByVal Ctrl As Control, ByVal InitValue As Long, ByVal MinValue As Long, ByVal MaxValue As Long, Optional ByVal AlwaysAllowZero As Boolean = False, Optional ByVal AllowBlank As Boolean = False)
			Dim vci As New LongValidationControlInfo(Me, Ctrl, MinValue, MaxValue, AlwaysAllowZero, AllowBlank)
			Add(vci, InitValue.ToString)
		End Sub

		Public Sub AddLong(ByVal Ctrl As Control, ByVal InitValue As String, ByVal MinValue As Long, ByVal MaxValue As Long, Optional ByVal AlwaysAllowZero As Boolean = False, Optional ByVal AllowBlank As Boolean = False)
			Dim vci As New LongValidationControlInfo(Me, Ctrl, MinValue, MaxValue, AlwaysAllowZero, AllowBlank)
			Add(vci, InitValue)
		End Sub

		Public Sub AddULong(ByVal Ctrl As Control, ByVal InitValue As UInt64, ByVal MinValue As UInt64, ByVal MaxValue As UInt64, Optional ByVal AlwaysAllowZero As Boolean = False, Optional ByVal AllowBlank As Boolean = False)
			Dim vci As New ULongValidationControlInfo(Me, Ctrl, MinValue, MaxValue, AlwaysAllowZero, AllowBlank)
			Add(vci, InitValue.ToString)
		End Sub

		Public Sub AddULong(ByVal Ctrl As Control, ByVal InitValue As String, ByVal MinValue As UInt64, ByVal MaxValue As UInt64, Optional ByVal AlwaysAllowZero As Boolean = False, Optional ByVal AllowBlank As Boolean = False)
			Dim vci As New ULongValidationControlInfo(Me, Ctrl, MinValue, MaxValue, AlwaysAllowZero, AllowBlank)
			Add(vci, InitValue)
		End Sub

		''' <summary>
		''' InitValue.ToString uses the current culture, matching the separator the rule accepts;
		''' 2.5 under a culture whose separator is a comma becomes "2,5", which passes.
		''' </summary>
		Public Sub AddDouble(ByVal Ctrl As Control, ByVal InitValue As Double, ByVal MinValue As Double, ByVal MaxValue As Double, Optional ByVal AlwaysAllowZero As Boolean = False, Optional ByVal AllowBlank As Boolean = False)
			Dim vci As New DoubleValidationControlInfo(Me, Ctrl, MinValue, MaxValue, AlwaysAllowZero, AllowBlank)
			Add(vci, InitValue.ToString)
		End Sub

		Public Sub AddDouble(ByVal Ctrl As Control, ByVal InitValue As String, ByVal MinValue As Double, ByVal MaxValue As Double, Optional ByVal AlwaysAllowZero As Boolean = False, Optional ByVal AllowBlank As Boolean = False)
			Dim vci As New DoubleValidationControlInfo(Me, Ctrl, MinValue, MaxValue, AlwaysAllowZero, AllowBlank)
			Add(vci, InitValue)
		End Sub

		''' <summary>
		''' IP addresses have no AllowBlank option; empty text is always invalid.
		''' </summary>
		Public Sub AddIPAddress(ByVal Ctrl As Control, ByVal InitIPAdrs As String)
			Dim IPVCI As New IPAddressValidationControlInfo(Me, Ctrl)
			Add(IPVCI, InitIPAdrs)
		End Sub

		''' <summary>
		''' Regex.IsMatch searches anywhere in the text, so unless the pattern carries ^ and $
		''' anchors a partial match is enough: "[0-9]" accepts "a1".
		''' </summary>
		Public Sub AddCustomRegEx(ByVal Ctrl As Control, ByVal InitText As String, ByVal Pattern As String, Optional ByVal AutoTrim As Boolean = False)
			Dim vci As New CustomRegExValidationControlInfo(Me, Ctrl, Pattern)
			vci.AutoTrim = AutoTrim
			Add(vci, InitText)
		End Sub

		''' <summary>
		''' A Nothing Validator makes the control always valid.
		''' </summary>
		Public Sub AddCustom(ByVal Ctrl As Control, ByVal InitText As String, ByVal Validator As CustomValidator, Optional ByVal AutoTrim As Boolean = False)
			Dim vci As New CustomValidationControlInfo(Me, Ctrl, Validator, Nothing)
			vci.AutoTrim = AutoTrim
			Add(vci, InitText)
		End Sub

		''' <summary>
		''' This overload leaves AutoTrim at its default of False.
		''' </summary>
		Public Sub AddCustom(ByVal Ctrl As Control, ByVal InitText As String, ByVal Validator As CustomValidator, ByVal Reformatter As CustomReformatter)
			Dim vci As New CustomValidationControlInfo(Me, Ctrl, Validator, Reformatter)
			Add(vci, InitText)
		End Sub

		''' <summary>
		''' Uses the IsValid flags left by each control's last validation rather than running the
		''' rules again.
		''' </summary>
		Public Function AllControlsAreValid() As Boolean
			Return GetFirstInvalidControl() Is Nothing
		End Function

		''' <summary>
		''' Does nothing when every registered control is valid.
		''' </summary>
		Public Sub SetFocusToFirstInvalidControl()
			Dim Ctrl As Control = GetFirstInvalidControl()
			If Not Ctrl Is Nothing Then
				RaiseEvent MovingFocusToControl(Ctrl)
				Ctrl.Select()
			End If
		End Sub

		''' <summary>
		''' Order is registration order, not tab order, so the earliest registered invalid control
		''' is returned.
		''' </summary>
		Public Function GetFirstInvalidControl() As Control
			For Each vci As ValidationControlInfo In mControls
				If vci.IsValid = False Then
					Return vci.Ctrl
				End If
			Next
			Return Nothing
		End Function

		''' <summary>
		''' Returns False for a control that was never registered; if a control appears more than
		''' once, the first entry found decides.
		''' </summary>
		Public Function IsControlValid(ByVal Ctrl As Control) As Boolean
			Dim result As Boolean = False
			For Each vci As ValidationControlInfo In mControls
				If Ctrl Is vci.Ctrl Then
					result = vci.IsValid
					Exit For
				End If
			Next
			Return result
		End Function

#End Region

#Region "Private Elements"

		Private Sub OnControlValidated(ByVal vci As ValidationControlInfo)
			RaiseEvent ControlValidated(vci.Ctrl, vci.IsValid)
		End Sub

		''' <summary>
		''' Order matters: Tag is set before any handler is attached because the handlers locate the
		''' rule only through Tag, and Text is assigned before the handlers exist, so the starting
		''' text raises no handled TextChanged. The explicit Validate at the end produces the first
		''' result and paints the control. Any Tag value the control already had is replaced.
		''' </summary>
		Private Sub Add(ByVal vci As ValidationControlInfo, ByVal InitText As String)
			vci.Ctrl.Tag = vci
			mControls.Add(vci)
			vci.Ctrl.Text = InitText
			AddHandler vci.Ctrl.KeyPress, AddressOf Me.OnKeyPress
			AddHandler vci.Ctrl.TextChanged, AddressOf Me.OnTextChanged
			' Picking a combo box item is validated through SelectedIndexChanged, which the
			' not-blank rule needs because it judges combo boxes by SelectedIndex rather than by
			' text.
			If TypeOf vci.Ctrl Is ComboBox Then
				AddHandler CType(vci.Ctrl, ComboBox).SelectedIndexChanged, AddressOf Me.OnSelectedIndexChanged
			End If
			AddHandler vci.Ctrl.Leave, AddressOf Me.OnLeave
			vci.Validate()
		End Sub

		''' <summary>
		''' Senders that are not controls, or controls whose Tag holds no rule, are ignored.
		''' </summary>
		Private Sub OnSelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)
			Dim ctrl As Control = TryCast(sender, Control)
			If Not ctrl Is Nothing Then
				Dim vci As ValidationControlInfo = TryCast(ctrl.Tag, ValidationControlInfo)
				If Not vci Is Nothing Then
					vci.Validate()
				End If
			End If
		End Sub

		''' <summary>
		''' Forwards to the rule, which may set e.Handled to swallow the keystroke before it reaches
		''' the control.
		''' </summary>
		Private Sub OnKeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
			Dim ctrl As Control = TryCast(sender, Control)
			If Not ctrl Is Nothing Then
				Dim vci As ValidationControlInfo = TryCast(ctrl.Tag, ValidationControlInfo)
				If Not vci Is Nothing Then
					vci.OnKeyPress(ctrl, e)
				End If
			End If
		End Sub

		''' <summary>
		''' Re-validates on every text change, so the background follows each keystroke or paste.
		''' </summary>
		Private Sub OnTextChanged(ByVal sender As Object, ByVal e As System.EventArgs)
			Dim ctrl As Control = TryCast(sender, Control)
			If Not ctrl Is Nothing Then
				Dim vci As ValidationControlInfo = TryCast(ctrl.Tag, ValidationControlInfo)
				If Not vci Is Nothing Then
					vci.Validate()
				End If
			End If
		End Sub

		''' <summary>
		''' Trimming first matters: assigning trimmed text that differs raises TextChanged and
		''' re-validates, so the IsValid check below sees the trimmed value. Reformatting runs only
		''' for text that passes.
		''' </summary>
		Private Sub OnLeave(ByVal sender As Object, ByVal e As System.EventArgs)
			Dim ctrl As Control = TryCast(sender, Control)
			If Not ctrl Is Nothing Then
				Dim vci As ValidationControlInfo = TryCast(ctrl.Tag, ValidationControlInfo)
				If vci.AutoTrim Then
					ctrl.Text = ctrl.Text.Trim
				End If
				If vci.IsValid Then
					vci.Reformat()
				End If
			End If
		End Sub

		''' <summary>
		''' Registration order defines which control GetFirstInvalidControl returns; entries are
		''' only ever added.
		''' </summary>
		Private mControls As New List(Of ValidationControlInfo)
#End Region

		''' <summary>
		''' Base class for controls being validated
		''' </summary>
		Private MustInherit Class ValidationControlInfo
			Public Owner As FormValidator
			Public Ctrl As Control
			''' <summary>
			''' Captured at registration and restored whenever the control validates, so a BackColor
			''' set later by other code is overwritten on the next validation.
			''' </summary>
			Public ValidBackColor As Color
			''' <summary>
			''' When True, OnLeave strips surrounding whitespace from the text.
			''' </summary>
			Public AutoTrim As Boolean = False
			''' <summary>
			''' Cached result of the last Validate; Add always runs Validate once, so it is set from
			''' registration on.
			''' </summary>
			Public IsValid As Boolean = False

			Public Sub New(ByVal Owner As FormValidator, ByVal Ctrl As Control)
				Me.Owner = Owner
				Me.Ctrl = Ctrl
				Me.ValidBackColor = Ctrl.BackColor
			End Sub

			''' <summary>
			''' Runs the subclass rule, paints the control and only then notifies the owner, so
			''' ControlValidated subscribers see the new IsValid and background together.
			''' </summary>
			Public Sub Validate()
				IsValid = DoValidation(Ctrl)
				' An Empty InvalidBackColor turns highlighting off by keeping the valid colour.
				If IsValid Or InvalidBackColor = Color.Empty Then
					Ctrl.BackColor = Me.ValidBackColor
				Else
					Ctrl.BackColor = InvalidBackColor
				End If
				Owner.OnControlValidated(Me)
			End Sub

			''' <summary>
			''' The Boolean from DoReformatting is discarded; among the rules shown, only the custom
			''' one overrides it.
			''' </summary>
			Public Sub Reformat()
				DoReformatting(Ctrl)
			End Sub

			Public Overridable Sub OnKeyPress(ByVal Ctrl As Control, ByVal e As System.Windows.Forms.KeyPressEventArgs)
				' By default, do nothing.  Child classes may override
			End Sub

			''' <summary>
			''' A subclass that does not override this is never valid.
			''' </summary>
			Public Overridable Function DoValidation(ByVal Ctrl As Control) As Boolean
				Return False
			End Function

			''' <summary>
			''' Default leaves the control unchanged.
			''' </summary>
			Public Overridable Function DoReformatting(ByVal Ctrl As Control) As Boolean
				Return False
			End Function

		End Class 'ValidationControlInfo

		Private Class NotBlankValidationControlInfo : Inherits ValidationControlInfo

			''' <summary>
			''' A negative MaxLength, as passed by AddNotBlank, leaves the TextBox limit alone;
			''' AutoTrim is always on for this rule.
			''' </summary>
			Public Sub New(ByVal Owner As FormValidator, ByVal Ctrl As Control, Optional ByVal MaxLength As Integer = -1)
				MyBase.New(Owner, Ctrl)
				If MaxLength >= 0 Then
					Dim tb As TextBox = TryCast(Ctrl, TextBox)
					If Not tb Is Nothing Then
						tb.MaxLength = MaxLength
					End If
				End If
				MyBase.AutoTrim = True
			End Sub

			''' <summary>
			''' Combo boxes count as filled only with a selected item, so text typed into an
			''' editable combo that selects nothing stays invalid. Other controls fail on empty or
			''' whitespace-only text even before any trim on Leave.
			''' </summary>
			Public Overrides Function DoValidation(ByVal Ctrl As Control) As Boolean
				Dim valid As Boolean = False
				If TypeOf Ctrl Is ComboBox Then
					valid = (CType(Ctrl, ComboBox).SelectedIndex > -1)
				Else
					valid = Not String.IsNullOrEmpty(Ctrl.Text.Trim)
				End If
				Return valid
			End Function

		End Class 'NotBlankValidationControlInfo

		Private Class IntegerValidationControlInfo : Inherits ValidationControlInfo
			Protected mMinValue As Integer
			Protected mMaxValue As Integer
			Protected mAlwaysAllowZero As Boolean
			Protected mAllowBlank As Boolean

			''' <summary>
			''' MaxLength becomes the longer of the two bounds written out: min -100 and max 50 give
			''' "-100" and "50", so 4 characters.
			''' </summary>
			Public Sub New(ByVal Owner As FormValidator, ByVal Ctrl As Control, ByVal MinValue As Integer, ByVal MaxValue As Integer, ByVal AlwaysAllowZero As Boolean, ByVal AllowBlank As Boolean)
				MyBase.New(Owner, Ctrl)
				Dim tb As TextBox = TryCast(Ctrl, TextBox)
				If Not tb Is Nothing Then
					Dim len As Integer = 0
					Dim tmp As Integer = MinValue.ToString.Length
					If tmp > len Then len = tmp
					tmp = MaxValue.ToString.Length
					If tmp > len Then len = tmp
					tb.MaxLength = len
				End If
				mMinValue = MinValue
				mMaxValue = MaxValue
				mAlwaysAllowZero = AlwaysAllowZero
				mAllowBlank = AllowBlank
			End Sub

			Public Overrides Sub OnKeyPress(ByVal Ctrl As System.Windows.Forms.Control, ByVal e As System.Windows.Forms.KeyPressEventArgs)
				' Control characters such as backspace are let through so editing still works, and
				' a minus sign when the minimum is negative. Every other non-digit keystroke is
				' swallowed.
				e.Handled = Not (Char.IsControl(e.KeyChar) OrElse Char.IsDigit(e.KeyChar) OrElse (e.KeyChar = "-"c AndAlso mMinValue < 0))
			End Sub

			Public Overrides Function DoValidation(Ctrl As Control) As Boolean
				Dim RawText As String
				' Empty text is accepted exactly when AllowBlank was requested, regardless of the
				' range.
				If String.IsNullOrEmpty(Ctrl.Text) Then
					Return mAllowBlank
				End If
				RawText = Ctrl.Text
				' Only the ASCII digits 0-9, after an optional minus sign, pass here. Char.IsDigit
				' in OnKeyPress also lets through other Unicode digits, and pasted text skips
				' OnKeyPress entirely, so this check is the final gate. Text that is only spaces
				' fails here rather than counting as blank.
				If Not Text.RegularExpressions.Regex.IsMatch(RawText, "^-?[0123456789]+$") Then
					Return False
				End If
				Dim tmp As Integer
				' Text such as "99999999999" passes the pattern but lies outside Integer's range,
				' so TryParse returns False and the control is invalid.
				If Not Integer.TryParse(RawText, tmp) Then Return False
				' With min 10, max 20 and AlwaysAllowZero: "15" is in range, "0" is outside it but
				' accepted below, and "5" fails.
				If mMinValue <= tmp AndAlso tmp <= mMaxValue Then
					Return True
				End If
				' Zero is tested after the range, so AlwaysAllowZero widens a range that excludes
				' zero; "-0" also parses to 0 and passes.
				If mAlwaysAllowZero AndAlso tmp = 0 Then
					Return True
				End If
				Return False
			End Function

		End Class 'IntegerValidationControlInfo

		Private Class UIntegerValidationControlInfo : Inherits ValidationControlInfo
			Protected mMinValue As UInt32
			Protected mMaxValue As UInt32
			Protected mAlwaysAllowZero As Boolean
			Protected mAllowBlank As Boolean

			Public Sub New(ByVal Owner As FormValidator, ByVal Ctrl As Control, ByVal MinValue As UInt32, ByVal MaxValue As UInt32, ByVal AlwaysAllowZero As Boolean, ByVal AllowBlank As Boolean)
				MyBase.New(Owner, Ctrl)
				Dim tb As TextBox = TryCast(Ctrl, TextBox)
				If Not tb Is Nothing Then
					Dim len As Integer = 0
					Dim tmp As Integer = MinValue.ToString.Length
					If tmp > len Then len = tmp
					tmp = MaxValue.ToString.Length
					If tmp > len Then len = tmp
					tb.MaxLength = len
				End If
				mMinValue = MinValue
				mMaxValue = MaxValue
				mAlwaysAllowZero = AlwaysAllowZero
				mAllowBlank = AllowBlank
			End Sub

			''' <summary>
			''' Only control characters and digits get through; there is no sign to allow.
			''' </summary>
			Public Overrides Sub OnKeyPress(ByVal Ctrl As System.Windows.Forms.Control, ByVal e As System.Windows.Forms.KeyPressEventArgs)
				e.Handled = Not (Char.IsControl(e.KeyChar) OrElse Char.IsDigit(e.KeyChar))
			End Sub

			''' <summary>
			''' Same flow as the Integer rule, but the pattern has no minus sign and parsing uses
			''' UInt32, so text above 4294967295 fails TryParse.
			''' </summary>
			Public Overrides Function DoValidation(Ctrl As Control) As Boolean
				Dim RawText As String
				If String.IsNullOrEmpty(Ctrl.Text) Then
					Return mAllowBlank
				End If
				RawText = Ctrl.Text
				If Not Text.RegularExpressions.Regex.IsMatch(RawText, "^[0123456789]+$") Then
					Return False
				End If
				Dim tmp As UInt32
				If Not UInt32.TryParse(RawText, tmp) Then Return False
				If mMinValue <= tmp AndAlso tmp <= mMaxValue Then
					Return True
				End If
				If mAlwaysAllowZero AndAlso tmp = 0 Then
					Return True
				End If
				Return False
			End Function

		End Class 'UIntegerValidationControlInfo

		Private Class LongValidationControlInfo : Inherits ValidationControlInfo
			Protected mMinValue As Long
			Protected mMaxValue As Long
			Protected mAlwaysAllowZero As Boolean
			Protected mAllowBlank As Boolean

			Public Sub New(ByVal Owner As FormValidator, ByVal Ctrl As Control, ByVal MinValue As Long, ByVal MaxValue As Long, ByVal AlwaysAllowZero As Boolean, ByVal AllowBlank As Boolean)
				MyBase.New(Owner, Ctrl)
				Dim tb As TextBox = TryCast(Ctrl, TextBox)
				If Not tb Is Nothing Then
					Dim len As Integer = 0
					Dim tmp As Integer = MinValue.ToString.Length
					If tmp > len Then len = tmp
					tmp = MaxValue.ToString.Length
					If tmp > len Then len = tmp
					tb.MaxLength = len
				End If
				mMinValue = MinValue
				mMaxValue = MaxValue
				mAlwaysAllowZero = AlwaysAllowZero
				mAllowBlank = AllowBlank
			End Sub

			''' <summary>
			''' Same keystroke filter as the Integer rule: a minus sign is allowed only when the
			''' minimum is negative.
			''' </summary>
			Public Overrides Sub OnKeyPress(ByVal Ctrl As System.Windows.Forms.Control, ByVal e As System.Windows.Forms.KeyPressEventArgs)
				e.Handled = Not (Char.IsControl(e.KeyChar) OrElse Char.IsDigit(e.KeyChar) OrElse (e.KeyChar = "-"c AndAlso mMinValue < 0))
			End Sub

			''' <summary>
			''' Same checks as the Integer rule with Long parsing, so overflow only occurs beyond
			''' Long's range.
			''' </summary>
			Public Overrides Function DoValidation(Ctrl As Control) As Boolean
				Dim RawText As String
				If String.IsNullOrEmpty(Ctrl.Text) Then
					Return mAllowBlank
				End If
				RawText = Ctrl.Text
				If Not Text.RegularExpressions.Regex.IsMatch(RawText, "^-?[0123456789]+$") Then
					Return False
				End If
				Dim tmp As Long
				If Not Long.TryParse(RawText, tmp) Then Return False
				If mMinValue <= tmp AndAlso tmp <= mMaxValue Then
					Return True
				End If
				If mAlwaysAllowZero AndAlso tmp = 0 Then
					Return True
				End If
				Return False
			End Function

		End Class 'LongValidationControlInfo

		Private Class ULongValidationControlInfo : Inherits ValidationControlInfo
			Protected mMinValue As UInt64
			Protected mMaxValue As UInt64
			Protected mAlwaysAllowZero As Boolean
			Protected mAllowBlank As Boolean

			Public Sub New(ByVal Owner As FormValidator, ByVal Ctrl As Control, ByVal MinValue As UInt64, ByVal MaxValue As UInt64, ByVal AlwaysAllowZero As Boolean, ByVal AllowBlank As Boolean)
				MyBase.New(Owner, Ctrl)
				Dim tb As TextBox = TryCast(Ctrl, TextBox)
				If Not tb Is Nothing Then
					Dim len As Integer = 0
					Dim tmp As Integer = MinValue.ToString.Length
					If tmp > len Then len = tmp
					tmp = MaxValue.ToString.Length
					If tmp > len Then len = tmp
					tb.MaxLength = len
				End If
				mMinValue = MinValue
				mMaxValue = MaxValue
				mAlwaysAllowZero = AlwaysAllowZero
				mAllowBlank = AllowBlank
			End Sub

			''' <summary>
			''' Digits and control characters only, as for the 32-bit unsigned rule.
			''' </summary>
			Public Overrides Sub OnKeyPress(ByVal Ctrl As System.Windows.Forms.Control, ByVal e As System.Windows.Forms.KeyPressEventArgs)
				e.Handled = Not (Char.IsControl(e.KeyChar) OrElse Char.IsDigit(e.KeyChar))
			End Sub

			''' <summary>
			''' Unsigned 64-bit version of the same flow; digit strings too large for UInt64 pass
			''' the pattern but fail TryParse.
			''' </summary>
			Public Overrides Function DoValidation(Ctrl As Control) As Boolean
				Dim RawText As String
				If String.IsNullOrEmpty(Ctrl.Text) Then
					Return mAllowBlank
				End If
				RawText = Ctrl.Text
				If Not Text.RegularExpressions.Regex.IsMatch(RawText, "^[0123456789]+$") Then
					Return False
				End If
				Dim tmp As UInt64
				If Not UInt64.TryParse(RawText, tmp) Then Return False
				If mMinValue <= tmp AndAlso tmp <= mMaxValue Then
					Return True
				End If
				If mAlwaysAllowZero AndAlso tmp = 0 Then
					Return True
				End If
				Return False
			End Function

		End Class 'ULongValidationControlInfo

		Private Class DoubleValidationControlInfo : Inherits ValidationControlInfo
			Protected mMinValue As Double
			Protected mMaxValue As Double
			Protected mAlwaysAllowZero As Boolean
			Protected mAllowBlank As Boolean
			''' <summary>
			''' Read once when the class is first used, so a later change of the current culture
			''' does not change the accepted separator.
			''' </summary>
			Private Shared ReadOnly DecimalSeparator As String = Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator

			''' <summary>
			''' MaxLength comes from the bounds' current-culture text: with "." as the separator,
			''' min 0 and max 99.5 give "0" and "99.5", so 4 characters.
			''' </summary>
			Public Sub New(ByVal Owner As FormValidator, ByVal Ctrl As Control, ByVal MinValue As Double, ByVal MaxValue As Double, ByVal AlwaysAllowZero As Boolean, ByVal AllowBlank As Boolean)
				MyBase.New(Owner, Ctrl)
				Dim tb As TextBox = TryCast(Ctrl, TextBox)
				If Not tb Is Nothing Then
					Dim len As Integer = 0
					Dim tmp As Integer = MinValue.ToString.Length
					If tmp > len Then len = tmp
					tmp = MaxValue.ToString.Length
					If tmp > len Then len = tmp
					tb.MaxLength = len
				End If
				mMinValue = MinValue
				mMaxValue = MaxValue
				mAlwaysAllowZero = AlwaysAllowZero
				mAllowBlank = AllowBlank
			End Sub

			Public Overrides Sub OnKeyPress(ByVal Ctrl As System.Windows.Forms.Control, ByVal e As System.Windows.Forms.KeyPressEventArgs)
				' The decimal separator is let through as well, so a fraction can be typed.
				e.Handled = Not (Char.IsControl(e.KeyChar) OrElse Char.IsDigit(e.KeyChar) OrElse DecimalSeparator.Contains(e.KeyChar))
			End Sub

			''' <summary>
			''' With "." as the separator, the pattern needs at least one digit before an optional
			''' separator and fraction and allows no sign: "0.5" passes, while ".5", "5." and "-1"
			''' fail, so negative values are never valid whatever the minimum.
			''' </summary>
			Public Overrides Function DoValidation(Ctrl As Control) As Boolean
				Dim RawText As String
				If String.IsNullOrEmpty(Ctrl.Text) Then
					Return mAllowBlank
				End If
				RawText = Ctrl.Text
				If Not Text.RegularExpressions.Regex.IsMatch(RawText, "^[0123456789]+(" & Text.RegularExpressions.Regex.Escape(DecimalSeparator) & "[0123456789]+)?$") Then
					Return False
				End If
				Dim tmp As Double
				' Double.TryParse also uses the current culture, so it reads the same separator
				' the pattern allowed.
				If Not Double.TryParse(RawText, tmp) Then Return False
				If mMinValue <= tmp AndAlso tmp <= mMaxValue Then
					Return True
				End If
				If mAlwaysAllowZero AndAlso tmp = 0 Then
					Return True
				End If
				Return False
			End Function

		End Class 'DoubleValidationControlInfo

		Private Class IPAddressValidationControlInfo : Inherits ValidationControlInfo

			Public Sub New(ByVal Owner As FormValidator, ByVal Ctrl As Control)
				MyBase.New(Owner, Ctrl)
				Dim tb As TextBox = TryCast(Ctrl, TextBox)
				If Not tb Is Nothing Then
					tb.MaxLength = 15
				End If
				MyBase.AutoTrim = True
			End Sub

			Public Overrides Function DoValidation(Ctrl As Control) As Boolean
				Dim RawIPAddress, CookedIPAddress As String
				Dim match As Text.RegularExpressions.Match
				' Empty text is always invalid for this rule.
				If String.IsNullOrEmpty(Ctrl.Text) Then
					Return False
				End If
				RawIPAddress = Ctrl.Text
				CookedIPAddress = Text.RegularExpressions.Regex.Replace(RawIPAddress, "((?<![1-9])0+(?=[0-9])|0+(?=[1-9][0-9]))", "")
				match = Text.RegularExpressions.Regex.Match(CookedIPAddress, "(25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)\.(25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)\.(25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)\.(25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)")
				If Not match.Success Then
					Return False
				End If
				If match.Value <> CookedIPAddress Then
					Return False
				End If
				' IPAddress.Parse throws on text it cannot read; the empty string left by the
				' catch cannot match the dotted-quad pattern, so the rule fails.
				Try
					CookedIPAddress = IPAddress.Parse(CookedIPAddress).ToString
				Catch ex As Exception
					CookedIPAddress = ""
				End Try
				' The parsed address is turned back into text and checked again, so only input
				' that IPAddress writes back as a plain dotted quad is accepted.
				match = Text.RegularExpressions.Regex.Match(CookedIPAddress, "(25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)\.(25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)\.(25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)\.(25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)")
				If Not match.Success Then
					Return False
				End If
				If match.Value <> CookedIPAddress Then
					Return False
				End If
				Return True
			End Function

		End Class 'IPAddressValidationControlInfo

		Private Class CustomRegExValidationControlInfo : Inherits ValidationControlInfo
			Protected mPattern As String

			Public Sub New(ByVal Owner As FormValidator, ByVal Ctrl As Control, ByVal Pattern As String)
				MyBase.New(Owner, Ctrl)
				mPattern = Pattern
			End Sub

			''' <summary>
			''' Empty text gets no special case; whether it passes depends only on the pattern.
			''' </summary>
			Public Overrides Function DoValidation(ByVal Ctrl As Control) As Boolean
				Return Text.RegularExpressions.Regex.IsMatch(Ctrl.Text, mPattern)
			End Function

		End Class 'CustomRegExValidationControlInfo

		Private Class CustomValidationControlInfo : Inherits ValidationControlInfo
			Protected mValidator As CustomValidator
			Protected mReformatter As CustomReformatter

			Public Sub New(ByVal Owner As FormValidator, ByVal Ctrl As Control, ByVal Validator As CustomValidator, ByVal Reformatter As CustomReformatter)
				MyBase.New(Owner, Ctrl)
				mValidator = Validator
				mReformatter = Reformatter
			End Sub

			Public Overrides Function DoValidation(ByVal Ctrl As Control) As Boolean
				' A Nothing validator counts as valid; otherwise the delegate's answer becomes
				' IsValid directly.
				Return mValidator Is Nothing OrElse mValidator.Invoke(Ctrl)
			End Function

			Public Overrides Function DoReformatting(ByVal Ctrl As Control) As Boolean
				' A Nothing reformatter returns True without touching the control.
				Return mReformatter Is Nothing OrElse mReformatter.Invoke(Ctrl)
			End Function

		End Class 'CustomValidationControlInfo

		''' <summary>
		''' Signature of ControlValidated: the control and the result just computed for it.
		''' </summary>
		Public Delegate Sub ControlValidatedDelegate(ByVal Ctrl As Control, ByVal IsValid As Boolean)

		''' <summary>
		''' Decides validity for AddCustom; it receives the control itself, so it can inspect more
		''' than Text.
		''' </summary>
		Public Delegate Function CustomValidator(ByVal Ctrl As Control) As Boolean

		''' <summary>
		''' Called on Leave, only while the control is valid, to rewrite its contents; the returned
		''' Boolean is ignored.
		''' </summary>
		Public Delegate Function CustomReformatter(ByVal Ctrl As Control) As Boolean

		''' <summary>
		''' Signature of MovingFocusToControl: the control about to be selected.
		''' </summary>
		Public Delegate Sub MovingFocusToControlDelegate(ByVal Ctrl As Control)

	End Class 'FormValidator

End Namespace
