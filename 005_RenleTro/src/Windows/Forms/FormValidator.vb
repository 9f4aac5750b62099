Option Compare Text
Imports System.Net, System.Text.RegularExpressions
Namespace Windows.Forms
''' <summary>
''' Helps you validate the contents of textboxes automatically. It will give visual feedback when validation fails and if all controls are valid then your submit/OK button handler subroutine will continue executing.
''' </summary>
Public Class FormValidator
    ''' <summary>A whole UInt32 (0 to 4294967295, leading zeros allowed), so the conversions it gates never overflow.</summary>
    Private Const REGEX_UINT32 As String = "^0*(\d{1,9}|[1-3]\d{9}|4[01]\d{8}|42[0-8]\d{7}|429[0-3]\d{6}|4294[0-8]\d{5}|42949[0-5]\d{4}|429496[0-6]\d{3}|4294967[01]\d{2}|42949672[0-8]\d|429496729[0-5])$"
    ''' <summary>The leading zeros of each address group, keeping the group's last digit.</summary>
    Private Const REGEX_HEX_LEAD0S As String = "(?<=^|[.:])0+(?=[0-9A-Fa-f])"
    Private Const REGEX_IPV4 As String = "(?:(?:25[0-5]|2[0-4]\d|1\d\d|[1-9]?\d)\.){3}(?:25[0-5]|2[0-4]\d|1\d\d|[1-9]?\d)"
    Private Const REGEX_HEX4 As String = "[0-9A-Fa-f]{1,4}"
    ''' <summary>A whole IPv4 or IPv6 address (full, "::"-compressed or with an IPv4 tail).</summary>
    Private Const REGEX_IPADDRESS As String = "^(?:" & REGEX_IPV4 & _
        "|(?:" & REGEX_HEX4 & ":){7}" & REGEX_HEX4 & _
        "|(?:" & REGEX_HEX4 & ":){6}" & REGEX_IPV4 & _
        "|(?:(?:" & REGEX_HEX4 & ":){0,6}" & REGEX_HEX4 & ")?::(?:(?:" & REGEX_HEX4 & ":){0,6}" & REGEX_HEX4 & ")?" & _
        "|(?:(?:" & REGEX_HEX4 & ":){0,4}" & REGEX_HEX4 & ")?::(?:" & REGEX_HEX4 & ":){0,4}" & REGEX_IPV4 & ")$"
    ''' <summary>The color that textboxes and comboboxes with invalid contents will show</summary>
    Public Shared ReadOnly InvalidBackColor As Color = Color.LightPink
    ''' <summary>Tracks a list of objects instantiated from one of our descendents to track each control and handle updates.</summary>
    Private TrackedControls As New List(Of ValidationRule)
    Public Delegate Sub MovingFocusToControlDelegate(ByVal Ctrl As Control)
    ''' <summary>
    ''' The IsValid argument carries the rule's IsInvalid field, which holds the result of IsValid,
    ''' so it is True when the control passed its check.
    ''' </summary>
    Public Delegate Sub ControlValidatedDelegate(ByVal Ctrl As Control, ByVal IsValid As Boolean)
    Public Delegate Function CustomValidator(ByVal Ctrl As Control) As Boolean
    ''' <summary>
    ''' The Boolean a reformatter returns is not used by TryReformat. A reformatter acts only by
    ''' changing the control's Text, which raises TextChanged and re-evaluates the field.
    ''' </summary>
    Public Delegate Function CustomReformatter(ByVal Ctrl As Control) As Boolean
    ''' <summary>Indicates that the user has moved focus to an invalid control.</summary>
    ''' <remarks>This event is raised inside SetFocusToFirstInvalidControl() immediately BEFORE the actual focus is transferred.</remarks>
    Public Event MovingFocusToControl As MovingFocusToControlDelegate
    ''' <summary>Reflects the fact that the validation state of a specific control may have changed.</summary>
    Public Event ControlValidated As ControlValidatedDelegate
    ''' <summary>Standardizes adding a nonblank field</summary>
    ''' <param name="Ctrl"></param>
    ''' <param name="InitValue"></param>
    Public Sub AddNotBlank(ByVal Ctrl As Control, ByVal InitValue As String)
        ' No MaxLength is passed, so the textbox keeps its own MaxLength.
        InitiateControl(New NotBlankRule(Me, Ctrl), InitValue)
    End Sub
    ''' <summary>Standardizes adding a quoted integer field (32-bit)</summary>
    ''' <param name="Ctrl"></param>
    ''' <param name="InitValue"></param>
    ''' <param name="MinValue"></param>
    ''' <param name="MaxValue"></param>
    ''' <param name="AlwaysAllowZero"></param>
    ''' <param name="AllowBlank"></param>
    Public Sub AddInteger(ByVal Ctrl As Control, ByVal InitValue As Integer, ByVal MinValue As Integer, ByVal MaxValue As Integer, Optional ByVal AlwaysAllowZero As Boolean = False, Optional ByVal AllowBlank As Boolean = False)
        ' The number becomes text in the current culture, and IntegerRule parses it back with
        ' Integer.Parse in the same culture.
        InitiateControl(New IntegerRule(Me, Ctrl, MinValue, MaxValue, AlwaysAllowZero, AllowBlank), InitValue.ToString())
    End Sub
    ''' <summary>Standardizes adding a quoted integer field (32-bit)</summary>
    ''' <param name="Ctrl"></param>
    ''' <param name="InitValue"></param>
    ''' <param name="MinValue"></param>
    ''' <param name="MaxValue"></param>
    ''' <param name="AlwaysAllowZero"></param>
    ''' <param name="AllowBlank"></param>
    Public Sub AddInteger(ByVal Ctrl As Control, ByVal InitValue As String, ByVal MinValue As Integer, ByVal MaxValue As Integer, Optional ByVal AlwaysAllowZero As Boolean = False, Optional ByVal AllowBlank As Boolean = False)
        InitiateControl(New IntegerRule(Me, Ctrl, MinValue, MaxValue, AlwaysAllowZero, AllowBlank), InitValue)
    End Sub
    ''' <summary>Standardizes adding a quoted unsigned integer field (32-bit)</summary>
    ''' <param name="Ctrl"></param>
    ''' <param name="InitValue"></param>
    ''' <param name="MinValue"></param>
    ''' <param name="MaxValue"></param>
    ''' <param name="AlwaysAllowZero"></param>
    ''' <param name="AllowBlank"></param>
    Public Sub AddUInteger(ByVal Ctrl As Control, ByVal InitValue As UInteger, ByVal MinValue As UInteger, ByVal MaxValue As UInteger, Optional ByVal AlwaysAllowZero As Boolean = False, Optional ByVal AllowBlank As Boolean = False)
        InitiateControl(New UIntegerRule(Me, Ctrl, MinValue, MaxValue, AlwaysAllowZero, AllowBlank), InitValue.ToString())
    End Sub
    ''' <summary>Standardizes adding a quoted unsigned integer field (32-bit)</summary>
    ''' <param name="Ctrl"></param>
    ''' <param name="InitValue"></param>
    ''' <param name="MinValue"></param>
    ''' <param name="MaxValue"></param>
    ''' <param name="AlwaysAllowZero"></param>
    ''' <param name="AllowBlank"></param>
    Public Sub AddUInteger(ByVal Ctrl As Control, ByVal InitValue As String, ByVal MinValue As UInteger, ByVal MaxValue As UInteger, Optional ByVal AlwaysAllowZero As Boolean = False, Optional ByVal AllowBlank As Boolean = False)
        InitiateControl(New UIntegerRule(Me, Ctrl, MinValue, MaxValue, AlwaysAllowZero, AllowBlank), InitValue)
    End Sub
    ''' <summary>Standardizes adding a quoted integer field (64-bit)</summary>
    ''' <param name="Ctrl"></param>
    ''' <param name="InitValue"></param>
    ''' <param name="MinValue"></param>
    ''' <param name="MaxValue"></param>
    ''' <param name="AlwaysAllowZero"></param>
    ''' <param name="AllowBlank"></param>
    Public Sub AddLong(ByVal Ctrl As Control, ByVal InitValue As Long, ByVal MinValue As Long, ByVal MaxValue As Long, Optional ByVal AlwaysAllowZero As Boolean = False, Optional ByVal AllowBlank As Boolean = False)
        InitiateControl(New LongRule(Me, Ctrl, MinValue, MaxValue, AlwaysAllowZero, AllowBlank), InitValue.ToString())
    End Sub
    ''' <summary>Standardizes adding a quoted integer field (64-bit)</summary>
    ''' <param name="Ctrl"></param>
    ''' <param name="InitValue"></param>
    ''' <param name="MinValue"></param>
    ''' <param name="MaxValue"></param>
    ''' <param name="AlwaysAllowZero"></param>
    ''' <param name="AllowBlank"></param>
    Public Sub AddLong(ByVal Ctrl As Control, ByVal InitValue As String, ByVal MinValue As Long, ByVal MaxValue As Long, Optional ByVal AlwaysAllowZero As Boolean = False, Optional ByVal AllowBlank As Boolean = False)
        InitiateControl(New LongRule(Me, Ctrl, MinValue, MaxValue, AlwaysAllowZero, AllowBlank), InitValue)
    End Sub
    ''' <summary>Standardizes adding a quoted unsigned integer field (64-bit)</summary>
    ''' <param name="Ctrl"></param>
    ''' <param name="InitValue"></param>
    ''' <param name="MinValue"></param>
    ''' <param name="MaxValue"></param>
    ''' <param name="AlwaysAllowZero"></param>
    ''' <param name="AllowBlank"></param>
    Public Sub AddULong(ByVal Ctrl As Control, ByVal InitValue As ULong, ByVal MinValue As ULong, ByVal MaxValue As ULong, Optional ByVal AlwaysAllowZero As Boolean = False, Optional ByVal AllowBlank As Boolean = False)
        InitiateControl(New ULongRule(Me, Ctrl, MinValue, MaxValue, AlwaysAllowZero, AllowBlank), InitValue.ToString())
    End Sub
    ''' <summary>Standardizes adding a quoted unsigned integer field (64-bit)</summary>
    ''' <param name="Ctrl"></param>
    ''' <param name="InitValue"></param>
    ''' <param name="MinValue"></param>
    ''' <param name="MaxValue"></param>
    ''' <param name="AlwaysAllowZero"></param>
    ''' <param name="AllowBlank"></param>
    Public Sub AddULong(ByVal Ctrl As Control, ByVal InitValue As String, ByVal MinValue As ULong, ByVal MaxValue As ULong, Optional ByVal AlwaysAllowZero As Boolean = False, Optional ByVal AllowBlank As Boolean = False)
        InitiateControl(New ULongRule(Me, Ctrl, MinValue, MaxValue, AlwaysAllowZero, AllowBlank), InitValue)
    End Sub
    ''' <summary>Standardizes adding a quoted floating point field</summary>
    ''' <param name="Ctrl"></param>
    ''' <param name="InitValue"></param>
    ''' <param name="MinValue"></param>
    ''' <param name="MaxValue"></param>
    ''' <param name="MaxLength">Default is 21</param>
    ''' <param name="AlwaysAllowZero"></param>
    ''' <param name="AllowBlank"></param>
    Public Sub AddDouble(ByVal Ctrl As Control, ByVal InitValue As Double, ByVal MinValue As Double, ByVal MaxValue As Double, Optional MaxLength As Integer = 21, Optional ByVal AlwaysAllowZero As Boolean = False, Optional ByVal AllowBlank As Boolean = False)
        ' Double.ToString here gives at most 15 significant digits, so the value shown may be
        ' rounded. MaxLength limits only what the user types, not this initial text.
        InitiateControl(New DoubleRule(Me, Ctrl, MinValue, MaxValue, MaxLength, AlwaysAllowZero, AllowBlank), InitValue.ToString())
    End Sub
    ''' <summary>Standardizes adding a quoted floating point field</summary>
    ''' <param name="Ctrl"></param>
    ''' <param name="InitValue"></param>
    ''' <param name="MinValue"></param>
    ''' <param name="MaxValue"></param>
    ''' <param name="MaxLength">Default is 21</param>
    ''' <param name="AlwaysAllowZero"></param>
    ''' <param name="AllowBlank"></param>
    Public Sub AddDouble(ByVal Ctrl As Control, ByVal InitValue As String, ByVal MinValue As Double, ByVal MaxValue As Double, Optional MaxLength As Integer = 21, Optional ByVal AlwaysAllowZero As Boolean = False, Optional ByVal AllowBlank As Boolean = False)
        InitiateControl(New DoubleRule(Me, Ctrl, MinValue, MaxValue, MaxLength, AlwaysAllowZero, AllowBlank), InitValue)
    End Sub
    ''' <summary>Standardizes adding a quoted IP address field (valid IPv4 or IPv6 address)</summary>
    ''' <param name="Ctrl"></param>
    ''' <param name="InitIPAdrs"></param>
    Public Sub AddIPAddress(ByVal Ctrl As Control, ByVal InitIPAdrs As String)
        InitiateControl(New IPAddressRule(Me, Ctrl), InitIPAdrs)
    End Sub
    ''' <summary>Standardizes adding a date field</summary>
    ''' <param name="Ctrl"></param>
    ''' <param name="InitValue"></param>
    ''' <param name="MinValue"></param>
    ''' <param name="MaxValue"></param>
    ''' <param name="AllowBlank"></param>
    Public Sub AddDate(ByVal Ctrl As Control, ByVal InitValue As Date, ByVal MinValue As Date, ByVal MaxValue As Date, Optional ByVal AllowBlank As Boolean = False)
        ' The date becomes text in the current culture's general format, time included, and
        ' DateRule reads it back with DateTime.Parse in the same culture.
        InitiateControl(New DateRule(Me, Ctrl, MinValue, MaxValue, AllowBlank), InitValue.ToString())
    End Sub
    ''' <summary>Standardizes adding a date field</summary>
    ''' <param name="Ctrl"></param>
    ''' <param name="InitValue"></param>
    ''' <param name="MinValue"></param>
    ''' <param name="MaxValue"></param>
    ''' <param name="AllowBlank"></param>
    Public Sub AddDate(ByVal Ctrl As Control, ByVal InitValue As String, ByVal MinValue As Date, ByVal MaxValue As Date, Optional ByVal AllowBlank As Boolean = False)
        InitiateControl(New DateRule(Me, Ctrl, MinValue, MaxValue, AllowBlank), InitValue)
    End Sub
    ''' <summary>Standardizes adding a field validated against a regular expression</summary>
    ''' <param name="Ctrl"></param>
    ''' <param name="InitText"></param>
    ''' <param name="Pattern"></param>
    ''' <param name="AutoTrim"></param>
    Public Sub AddCustomRegEx(ByVal Ctrl As Control, ByVal InitText As String, ByVal Pattern As String, Optional AutoTrim As Boolean = False)
        ' AutoTrim defaults to False here, replacing the True every rule starts with, so
        ' whitespace is kept on leaving the field unless the caller passes True.
        Dim ReturnMe = New CustomRegExRule(Me, Ctrl, Pattern)
        ReturnMe.AutoTrim = AutoTrim
        InitiateControl(ReturnMe, InitText)
    End Sub
    ''' <summary>Standardizes creating a field validated by a custom function</summary>
    ''' <param name="Ctrl"></param>
    ''' <param name="InitText"></param>
    ''' <param name="Validator"></param>
    ''' <param name="AutoTrim"></param>
    Public Sub AddCustom(ByVal Ctrl As Control, ByVal InitText As String, ByVal Validator As CustomValidator, Optional AutoTrim As Boolean = False)
        ' As in AddCustomRegEx, there is no trim on focus loss unless AutoTrim is True.
        Dim ReturnMe As New CustomRule(Me, Ctrl, Validator, Nothing)
        ReturnMe.AutoTrim = AutoTrim
        Me.InitiateControl(ReturnMe, InitText)
    End Sub
    ''' <summary>Standardizes creating a field validated and reformatted by custom functions</summary>
    ''' <param name="Ctrl"></param>
    ''' <param name="InitText"></param>
    ''' <param name="Validator"></param>
    ''' <param name="Reformatter"></param>
    Public Sub AddCustom(ByVal Ctrl As Control, ByVal InitText As String, ByVal Validator As CustomValidator, ByVal Reformatter As CustomReformatter)
        ' This overload leaves AutoTrim at the rule's default of True.
        InitiateControl(New CustomRule(Me, Ctrl, Validator, Reformatter), InitText)
    End Sub
    ''' <summary>Returns True when every tracked control is valid.</summary>
    Public Function AllControlsAreValid() As Boolean
        Dim IFC As Control = GetFirstInvalidControl()
        Return IFC Is Nothing      'True if there is not a bad control
    End Function
    ''' <summary>
    ''' Moves focus to the earliest-added control whose last check failed; does nothing when every
    ''' control is valid.
    ''' </summary>
    Public Sub SetFocusToFirstInvalidControl()
        Dim c As Control = GetFirstInvalidControl()
        If c IsNot Nothing Then
            RaiseEvent MovingFocusToControl(c)
            c.Focus()
        End If
    End Sub
    ''' <summary>
    ''' Returns the first failing control in the order the controls were added, or Nothing. It reads
    ''' the result stored by the last Evaluate and does not re-run any check.
    ''' </summary>
    Public Function GetFirstInvalidControl() As Control
        For Each a In TrackedControls
            ' IsInvalid holds the IsValid result, so Not IsInvalid means the control's last check
            ' failed.
            If Not a.IsInvalid Then
                Return a._control
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns True for a control that is not tracked. For a tracked control it returns the stored
    ''' result of the last check, True when valid, without re-running it.
    ''' </summary>
    Public Function IsControlValid(ByVal Ctrl As Control) As Boolean
        Dim ReturnMe As Boolean = True
        For Each a In TrackedControls
            If Ctrl Is a._control Then
                ReturnMe = a.IsInvalid
                Exit For
            End If
        Next
        Return ReturnMe
    End Function
    ''' <summary>Stops tracking the specified control, removes its handlers and restores its original color.</summary>
    ''' <param name="Ctrl">The control to clean up</param>
    Public Sub RemoveControl(ByVal Ctrl As Control)
        'Find the tracker with this particular control.
        Dim R As ValidationRule = Nothing
        ' The loop does not stop at the first match. If the same control was added more than once,
        ' the tracker added last is the one removed, and each call detaches only one copy of each
        ' handler.
        For Each t In TrackedControls
            If Ctrl Is t._control Then
                R = t
            End If
        Next
        If R IsNot Nothing Then     'We found the tracker for the control
            'Remove the handlers
            RemoveHandler R._control.KeyPress, AddressOf ValidateKeyPress
            RemoveHandler R._control.TextChanged, AddressOf HandleTextChanged
            If TypeOf R._control Is ComboBox Then RemoveHandler DirectCast(R._control, ComboBox).SelectedIndexChanged, AddressOf HandleSelectedIndexChanged
            RemoveHandler R._control.LostFocus, AddressOf LostFocus
            'Restore original color
            R._control.BackColor = R.OriginalBackColor
            'Delete the tracker
            TrackedControls.Remove(R)
        End If
    End Sub
    ''' <summary>Re-evaluates the validity of the specified control.</summary>
    ''' <param name="Ctrl">The control whose validity must be rechecked</param>
    Public Sub ReValidateControl(ByVal Ctrl As Control)
        For Each t In TrackedControls
            If Ctrl Is t._control Then
                t.Evaluate()
                Exit For
            End If
        Next
    End Sub
    ''' <summary>Interally raises the <see cref="ControlValidated"/> event.</summary>
    ''' <param name="Ctrl">The control and tracker.</param>
    ''' <remarks>Here for the descendent.</remarks>
    Private Sub RaiseControlValidated(ByVal Ctrl As ValidationRule)
        ' Private is enough here because the nested rule classes can call it. The second argument
        ' is the stored IsValid result, True when valid.
        RaiseEvent ControlValidated(Ctrl._control, Ctrl.IsInvalid)
    End Sub
    ''' <summary>A standard way to add a control to the tracking list</summary>
    ''' <param name="Tracked"></param>
    ''' <param name="InitValue"></param>
    Private Sub InitiateControl(ByVal Tracked As ValidationRule, ByVal InitValue As String)
        ' Every handler finds the rule through Tag, so the control's Tag must not be used for
        ' anything else while the control is tracked.
        Tracked._control.Tag = Tracked
        TrackedControls.Add(Tracked)
        ' The text is set before the handlers are attached, so this assignment triggers no
        ' evaluation; the single Evaluate at the end does that. MaxLength set by the rule
        ' constructor limits typing only and does not cut this text.
        Tracked._control.Text = InitValue
        ' Adding the same control twice attaches a second set of handlers; since Tag then points
        ' at the newest rule, both sets run that rule.
        AddHandler Tracked._control.KeyPress, AddressOf ValidateKeyPress
        AddHandler Tracked._control.TextChanged, AddressOf HandleTextChanged
        If TypeOf Tracked._control Is ComboBox Then AddHandler DirectCast(Tracked._control, ComboBox).SelectedIndexChanged, AddressOf HandleSelectedIndexChanged
        AddHandler Tracked._control.LostFocus, AddressOf LostFocus
        ' Sets the initial tint and raises ControlValidated once for the starting text.
        Tracked.Evaluate()
    End Sub
    ''' <summary>
    ''' NotBlankRule judges a ComboBox by SelectedIndex rather than Text, so a selection change
    ''' needs its own re-check.
    ''' </summary>
    Private Sub HandleSelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim c = TryCast(sender, Control)
        If c IsNot Nothing Then
            Dim tcx As ValidationRule = TryCast(c.Tag, ValidationRule)
            If tcx IsNot Nothing Then tcx.Evaluate()
        End If
    End Sub
    ''' <summary>
    ''' Lets the rule drop a character by setting e.Handled. Rules with an empty HandleKeyPress
    ''' accept every key and leave the decision to IsValid.
    ''' </summary>
    Private Sub ValidateKeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs)
        Dim c = TryCast(sender, Control)
        If c IsNot Nothing Then
            Dim tcx As ValidationRule = TryCast(c.Tag, ValidationRule)
            If tcx IsNot Nothing Then tcx.HandleKeyPress(c, e)
        End If
    End Sub
    ''' <summary>Re-evaluates a tracked control whenever its text changes.</summary>
    Private Sub HandleTextChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim c = TryCast(sender, Control)
        If c IsNot Nothing Then
            Dim tcx As ValidationRule = TryCast(c.Tag, ValidationRule)
            If tcx IsNot Nothing Then tcx.Evaluate()
        End If
    End Sub
    ''' <summary>
    ''' On leaving the field: trim first, then reformat if the control is valid.
    ''' </summary>
    Private Sub LostFocus(ByVal sender As Object, ByVal e As EventArgs)
        Dim c = TryCast(sender, Control)
        If c Is Nothing Then Exit Sub
        Dim tcx As ValidationRule = TryCast(c.Tag, ValidationRule)
        ' Assigning Text raises TextChanged, which re-evaluates the control, so when trimming
        ' changes the text the next line sees the result for the trimmed text.
        If tcx.AutoTrim Then c.Text = c.Text.Trim()
        ' IsInvalid holds the IsValid result, so reformatting runs only on a control whose last
        ' check passed. Only CustomRule overrides Reformat; for the other rules this call does
        ' nothing.
        If tcx.IsInvalid Then tcx.TryReformat()
    End Sub
    ''' <summary>Private use. Each object of this class tracks a single control and its validation state.</summary>
    Private MustInherit Class ValidationRule
        ''' <summary>The <see cref="FormValidator"/> object that is running the show for all controls.</summary>
        Public _owner As FormValidator
        ''' <summary>The control that is being tracked.</summary>
        Public _control As Control
        ''' <summary>The back color of the control before we changed it, restored when the control is valid.</summary>
        Public OriginalBackColor As Color
        ''' <summary>Specifies whether the whitespace is trimmed from the Text property when focus moves away from the control.</summary>
        Public AutoTrim As Boolean
        ''' <summary>Result of the last validity check (True when the control's contents were valid).</summary>
        Public IsInvalid As Boolean
        ''' <summary>Objects of this class are created as inner classes of <see cref="FormValidator"/> so pass a reference to that object in the constructor here.</summary>
        ''' <param name="v">Must be Me</param>
        ''' <param name="c">The control that this object is to track.</param>
        Public Sub New(ByVal v As FormValidator, ByVal c As Control)
            Me._owner = v
            Me._control = c
            ' Captured before InitiateControl sets the text or any tint is applied, so Evaluate
            ' and RemoveControl restore the control's own color.
            Me.OriginalBackColor = c.BackColor
            Me.AutoTrim = True                 'Default to automatically trimming whitespace when the user exits the field.
            Me.IsInvalid = False
        End Sub
        ''' <summary>Checks the control, sets its back color accordingly and raises the owner's <see cref="ControlValidated"/> event.</summary>
        Public Sub Evaluate()
            IsInvalid = IsValid(_control)      'Calls the descendent which is specific to the actual data type being edited.
            ' A passing control, or a tint set to Color.Empty, gets its original color back; only
            ' a failing control is painted InvalidBackColor.
            If IsInvalid Or FormValidator.InvalidBackColor = Color.Empty Then
                _control.BackColor = OriginalBackColor
            Else
                _control.BackColor = FormValidator.InvalidBackColor
            End If
            _owner.RaiseControlValidated(Me)
        End Sub
        ''' <summary>If the tracked control has a data type which ought to have a specific format then reformat its contents according to that format.</summary>
        Public Sub TryReformat()
            ' The Boolean from Reformat is not used here.
            Reformat(_control)      'Calls the descendent which is specific to the actual data type being edited.
        End Sub
        ''' <summary>
        ''' Default: accept every key. An override that sets e.Handled to True drops the character
        ''' before it reaches the control.
        ''' </summary>
        Public Overridable Sub HandleKeyPress(ByVal Ctrl As Control, ByVal e As KeyPressEventArgs)
        End Sub
        ''' <summary>Evaluate whether the value in Ctrl is valid for the format of data expected in that field.</summary>
        ''' <param name="Ctrl"></param>
        ''' <returns></returns>
        Public Overridable Function IsValid(ByVal Ctrl As Control) As Boolean
            ' A rule that does not override this always passes.
            Return True
        End Function
        ''' <summary>Reformat the value in Ctrl according to the format of data expected in that field.</summary>
        ''' <param name="Ctrl"></param>
        Public Overridable Function Reformat(ByVal Ctrl As Control) As Boolean
            Return True
        End Function
    End Class
    ''' <summary>
    ''' Private use. Checks the contents of a combobox or textbox to make sure it is not blank.
    ''' </summary>
    Private NotInheritable Class NotBlankRule
        Inherits ValidationRule
        ''' <param name="v">The calling validation object.</param>
        ''' <param name="c">The control to be tracked.</param>
        ''' <param name="MaxLength">The maximum number of characters allowed in a textbox.</param>
        Public Sub New(ByVal v As FormValidator, ByVal c As Control, Optional ByVal MaxLength As Integer = -1)
            MyBase.New(v, c)
            If MaxLength >= 0 Then
                Dim tb As TextBox = TryCast(c, TextBox)
                If tb IsNot Nothing Then tb.MaxLength = MaxLength
            End If
            AutoTrim = True
        End Sub
        ''' <returns>True only if there is a nonblank string present or an option selected in the dropdown box.</returns>
        Public Overrides Function IsValid(ByVal Ctrl As Control) As Boolean
            ' A ComboBox is judged by SelectedIndex alone; its Text is not looked at.
            Dim DDL As ComboBox = TryCast(Ctrl, ComboBox)
            If DDL IsNot Nothing Then     'It is a DropDownList and we need to check the SelectedIndex.
                Return (DDL.SelectedIndex > -1)
            Else
                ' Whitespace-only text fails even before AutoTrim clears it on focus loss.
                Return (Not String.IsNullOrEmpty(Ctrl.Text.Trim()))
            End If
        End Function
    End Class
    ''' <summary>
    ''' Private use. Checks the contents of a textbox to make sure it is a 32-bit integer between validation parameters.
    ''' </summary>
    Private NotInheritable Class IntegerRule
        Inherits ValidationRule
        ''' <summary>The maximum number of characters the textbox accepts.</summary>
        Public ReadOnly MaxLength As Integer
        Protected _minValue As Integer
        Protected _maxValue As Integer
        ''' <summary>When True, a 0 in this field is allowed even outside the range.</summary>
        Protected _alwaysAllowZero As Boolean
        ''' <summary>When True, permits the box to be purely blank, otherwise must contain an integer in the range.</summary>
        Protected _allowBlank As Boolean
        ''' <param name="v">The calling validation object.</param>
        ''' <param name="c">The control to monitor</param>
        ''' <param name="Lower">The smallest acceptable integer.</param>
        ''' <param name="Upper">The largest acceptable integer.</param>
        ''' <param name="ZeroOK">Permits 0 even outside the specified range.</param>
        ''' <param name="Blank">Specifies whether to permit true blank entry into this text box.</param>
        Public Sub New(ByVal v As FormValidator, ByVal c As Control, ByVal Lower As Integer, ByVal Upper As Integer, ByVal ZeroOK As Boolean, ByVal Blank As Boolean)
            MyBase.New(v, c)
            ' Widest Int32 text, sign included: "-2147483648" is 11 characters against 10 for
            ' "2147483647", so MaxLength is 11.
            MaxLength = Math.Max(Int32.MaxValue.ToString().Length, Int32.MinValue.ToString().Length)
            Dim tb As TextBox = TryCast(c, TextBox)
            If tb IsNot Nothing Then tb.MaxLength = MaxLength
            Me._minValue = Lower
            Me._maxValue = Upper
            Me._alwaysAllowZero = ZeroOK
            Me._allowBlank = Blank
        End Sub
        ''' <summary>
        ''' No key filtering: a sign or any other character can be typed, and IsValid decides.
        ''' </summary>
        Public Overrides Sub HandleKeyPress(ByVal Ctrl As Control, ByVal e As KeyPressEventArgs)
        End Sub
        ''' <returns>True only if the text is an Int32 between the bounds.</returns>
        Public Overrides Function IsValid(ByVal Ctrl As Control) As Boolean
            'If .Text is purely empty, then use the value of AllowBlank
            If String.IsNullOrEmpty(Ctrl.Text) Then Return _allowBlank
            'Convert the current text to an int32 value
            Dim ThisNumber As Integer
            Try
                ' Integer.Parse accepts surrounding whitespace and a leading sign in the current
                ' culture. Text beyond the Int32 range throws OverflowException, which is caught
                ' as invalid.
                ThisNumber = Integer.Parse(Ctrl.Text)
            Catch ex As Exception
                'Any exception which comes from this means the text in the control was NOT valid.
                Return False
            End Try
            'Check whether the number is between the two values.
            If _minValue <= ThisNumber AndAlso ThisNumber <= _maxValue Then
                ' Both bounds are inclusive. With Lower 1, Upper 10 and AlwaysAllowZero, the
                ' values 0 through 10 pass.
                Return True
            ElseIf _alwaysAllowZero AndAlso ThisNumber = 0 Then
                Return True
            End If
            Return False
        End Function
    End Class
    ''' <summary>
    ''' Private use. Checks the contents of a textbox to make sure it is a 32-bit unsigned integer between validation parameters.
    ''' </summary>
    Private NotInheritable Class UIntegerRule
        Inherits ValidationRule
        Protected _minValue As UInt32
        Protected _maxValue As UInt32
        Protected _alwaysAllowZero As Boolean
        Protected _allowBlank As Boolean
        ''' <param name="v">The calling validation object.</param>
        ''' <param name="c">The control to monitor</param>
        ''' <param name="Lower">The smallest acceptable integer.</param>
        ''' <param name="Upper">The largest acceptable integer.</param>
        ''' <param name="ZeroOK">Permits 0 even outside the specified range.</param>
        ''' <param name="Blank">Specifies whether to permit true blank entry into this text box.</param>
        Public Sub New(ByVal v As FormValidator, ByVal c As Control, ByVal Lower As UInt32, ByVal Upper As UInt32, ByVal ZeroOK As Boolean, ByVal Blank As Boolean)
            MyBase.New(v, c)
            Dim tb As TextBox = TryCast(c, TextBox)
            If tb IsNot Nothing Then
                ' MaxLength is 9, or the length of the longer bound if that is more: bounds 0 and
                ' 4294967295 give 10, bounds 0 and 500 give 9.
                Dim DigitsNeeded As Integer = 9
                Dim NDigits As Integer = Lower.ToString().Length
                If NDigits > DigitsNeeded Then DigitsNeeded = NDigits
                NDigits = Upper.ToString().Length
                If NDigits > DigitsNeeded Then DigitsNeeded = NDigits
                ' This limits typing only; a bound with more digits than the default widens the
                ' box so that bound can be entered.
                tb.MaxLength = DigitsNeeded
            End If
            Me._minValue = Lower
            Me._maxValue = Upper
            Me._alwaysAllowZero = ZeroOK
            Me._allowBlank = Blank
        End Sub
        ''' <returns>True only if the text is a UInt32 between the bounds.</returns>
        Public Overrides Function IsValid(ByVal Ctrl As Control) As Boolean
            'If .Text is purely empty, then use the value of AllowBlank
            If String.IsNullOrEmpty(Ctrl.Text) Then Return _allowBlank
            Dim CtrlString As String = Ctrl.Text
            'Validate this string with a match for a valid unsigned value.
            Dim ThisNumber As UInt32
            ' Text must match REGEX_UINT32 before CUInt runs; anything the pattern rejects fails
            ' without a conversion.
            If Not Regex.IsMatch(CtrlString, REGEX_UINT32) Then Return False
            ThisNumber = CUInt(CtrlString)
            'Check to see if it is between that max and min.
            If _minValue <= ThisNumber AndAlso ThisNumber <= _maxValue Then
                Return True
            ElseIf _alwaysAllowZero AndAlso ThisNumber = 0 Then
                Return True
            End If
            Return False
        End Function
        ''' <summary>Only lets digits and control keys through.</summary>
        ''' <param name="Ctrl">The control that the user is typing into.</param>
        ''' <param name="e">The KeyPress event from the textbox.</param>
        Public Overrides Sub HandleKeyPress(ByVal Ctrl As Control, ByVal e As KeyPressEventArgs)
            ' Digits and control keys such as Backspace and Ctrl+V pass. Everything else,
            ' including a sign or a space, is dropped. Pasted text skips this filter, which is why
            ' IsValid checks the whole string.
            e.Handled = Not (Char.IsControl(e.KeyChar) OrElse Char.IsDigit(e.KeyChar))
        End Sub
    End Class
    ''' <summary>
    ''' Private use. Checks the contents of a textbox to make sure it is a 64-bit integer between validation parameters.
    ''' </summary>
    Private NotInheritable Class LongRule
        Inherits ValidationRule
        Protected _minValue As Int64
        Protected _maxValue As Int64
        Protected _alwaysAllowZero As Boolean
        Protected _allowBlank As Boolean
        ''' <param name="v">The calling validation object.</param>
        ''' <param name="c">The control to monitor</param>
        ''' <param name="Lower">The smallest acceptable integer.</param>
        ''' <param name="Upper">The largest acceptable integer.</param>
        ''' <param name="ZeroOK">Permits 0 even outside the specified range.</param>
        ''' <param name="Blank">Specifies whether to permit true blank entry into this text box.</param>
        Public Sub New(ByVal v As FormValidator, ByVal c As Control, ByVal Lower As Int64, ByVal Upper As Int64, ByVal ZeroOK As Boolean, ByVal Blank As Boolean)
            MyBase.New(v, c)
            Dim tb As TextBox = TryCast(c, TextBox)
            If tb IsNot Nothing Then
                ' At least 17 characters, or the longer bound's length: Long.MinValue,
                ' "-9223372036854775808", gives 20.
                Dim DigitsNeeded As Integer = 17
                Dim NDigits As Integer = Lower.ToString().Length
                If NDigits > DigitsNeeded Then DigitsNeeded = NDigits
                NDigits = Upper.ToString().Length
                If NDigits > DigitsNeeded Then DigitsNeeded = NDigits
                tb.MaxLength = DigitsNeeded
            End If
            Me._minValue = Lower
            Me._maxValue = Upper
            Me._alwaysAllowZero = ZeroOK
            Me._allowBlank = Blank
        End Sub
        ''' <returns>True only if the text is an Int64 between the bounds.</returns>
        Public Overrides Function IsValid(ByVal Ctrl As Control) As Boolean
            'If .Text is purely empty, then use the value of AllowBlank
            If String.IsNullOrEmpty(Ctrl.Text) Then Return _allowBlank
            Dim CtrlString As String = Ctrl.Text
            'Parse this string as a signed 64-bit value.
            Dim ThisNumber As Int64
            ' Long.TryParse accepts a leading sign and rejects text outside the Int64 range.
            If Not Long.TryParse(CtrlString, ThisNumber) Then Return False
            'Check to see if it is between that max and min.
            If _minValue <= ThisNumber AndAlso ThisNumber <= _maxValue Then
                Return True
            ElseIf _alwaysAllowZero AndAlso ThisNumber = 0 Then
                Return True
            End If
            Return False
        End Function
        ''' <summary>Only lets digits and control keys through.</summary>
        ''' <param name="Ctrl">The control that the user is typing into.</param>
        ''' <param name="e">The KeyPress event from the textbox.</param>
        Public Overrides Sub HandleKeyPress(ByVal Ctrl As Control, ByVal e As KeyPressEventArgs)
            ' Digits, control keys and the minus sign only.
            e.Handled = Not (Char.IsControl(e.KeyChar) OrElse Char.IsDigit(e.KeyChar) OrElse e.KeyChar = "-"c)
        End Sub
    End Class
    ''' <summary>
    ''' Private use. Checks the contents of a textbox to make sure it is an unsigned 64-bit integer between validation parameters.
    ''' </summary>
    Private NotInheritable Class ULongRule
        Inherits ValidationRule
        Protected _minValue As UInt64
        Protected _maxValue As UInt64
        Protected _alwaysAllowZero As Boolean
        Protected _allowBlank As Boolean
        ''' <param name="v">The calling validation object.</param>
        ''' <param name="c">The control to monitor</param>
        ''' <param name="Lower">The smallest acceptable integer.</param>
        ''' <param name="Upper">The largest acceptable integer.</param>
        ''' <param name="ZeroOK">Permits 0 even outside the specified range.</param>
        ''' <param name="Blank">Specifies whether to permit true blank entry into this text box.</param>
        Public Sub New(ByVal v As FormValidator, ByVal c As Control, ByVal Lower As UInt64, ByVal Upper As UInt64, ByVal ZeroOK As Boolean, ByVal Blank As Boolean)
            MyBase.New(v, c)
            Dim tb As TextBox = TryCast(c, TextBox)
            If tb IsNot Nothing Then
                ' At least 17 characters, or the longer bound's length: ULong.MaxValue,
                ' 18446744073709551615, gives 20.
                Dim DigitsNeeded As Integer = 17
                Dim NDigits As Integer = Lower.ToString().Length
                If NDigits > DigitsNeeded Then DigitsNeeded = NDigits
                NDigits = Upper.ToString().Length
                If NDigits > DigitsNeeded Then DigitsNeeded = NDigits
                tb.MaxLength = DigitsNeeded
            End If
            Me._minValue = Lower
            Me._maxValue = Upper
            Me._alwaysAllowZero = ZeroOK
            Me._allowBlank = Blank
        End Sub
        ''' <returns>True only if the text is a UInt64 between the bounds.</returns>
        Public Overrides Function IsValid(ByVal Ctrl As Control) As Boolean
            'If .Text is purely empty, then use the value of AllowBlank
            If String.IsNullOrEmpty(Ctrl.Text) Then Return _allowBlank
            Dim CtrlString As String = Ctrl.Text
            'Parse this string as an unsigned 64-bit value.
            Dim ThisNumber As UInt64
            ' ULong.TryParse rejects text outside the UInt64 range.
            If Not ULong.TryParse(CtrlString, ThisNumber) Then Return False
            'Check to see if it is between that max and min.
            If _minValue <= ThisNumber AndAlso ThisNumber <= _maxValue Then
                Return True
            ElseIf _alwaysAllowZero AndAlso ThisNumber = 0 Then
                Return True
            End If
            Return False
        End Function
        ''' <summary>Only lets digits and control keys through.</summary>
        ''' <param name="Ctrl">The control that the user is typing into.</param>
        ''' <param name="e">The KeyPress event from the textbox.</param>
        Public Overrides Sub HandleKeyPress(ByVal Ctrl As Control, ByVal e As KeyPressEventArgs)
            e.Handled = Not (Char.IsControl(e.KeyChar) OrElse Char.IsDigit(e.KeyChar))
        End Sub
    End Class
    ''' <summary>
    ''' Private use. Checks the contents of a textbox to make sure it is a 64-bit floating point value between validation parameters.
    ''' </summary>
    Private NotInheritable Class DoubleRule
        Inherits ValidationRule
        Protected _minValue As Double
        Protected _maxValue As Double
        Protected _alwaysAllowZero As Boolean
        Protected _allowBlank As Boolean
        ''' <summary>
        ''' maxLength comes from AddDouble, 21 by default; no limit is derived from the bounds here.
        ''' </summary>
        Public Sub New(ByVal v As FormValidator, ByVal c As Control, ByVal Lower As Double, ByVal Upper As Double, maxLength As Integer, ByVal ZeroOK As Boolean, ByVal Blank As Boolean)
            MyBase.New(v, c)
            Dim tb As TextBox = TryCast(c, TextBox)
            If tb IsNot Nothing Then tb.MaxLength = maxLength
            Me._minValue = Lower
            Me._maxValue = Upper
            Me._alwaysAllowZero = ZeroOK
            Me._allowBlank = Blank
        End Sub
        ''' <summary>
        ''' No key filtering; signs, separators and exponents are left to Double.Parse.
        ''' </summary>
        Public Overrides Sub HandleKeyPress(ByVal Ctrl As Control, ByVal e As KeyPressEventArgs)
        End Sub
        ''' <returns>True only if the text is a Double between the bounds.</returns>
        Public Overrides Function IsValid(ByVal Ctrl As Control) As Boolean
            'If .Text is purely empty, then use the value of AllowBlank
            If String.IsNullOrEmpty(Ctrl.Text) Then Return _allowBlank
            Dim ThisNumber As Double
            Try
                ' Double.Parse uses the current culture, so the decimal separator follows the
                ' user's settings, and it also accepts thousands separators and exponent notation.
                ' NaN parses but fails every comparison below, the zero test included, so it is
                ' invalid.
                ThisNumber = Double.Parse(Ctrl.Text)
            Catch ex As Exception
                'Any exception which comes from this means the text in the control was NOT valid.
                Return False
            End Try
            'Check whether the number is between the two values.
            If _minValue <= ThisNumber AndAlso ThisNumber <= _maxValue Then
                ' Bounds are inclusive; 0 and -0 both count as zero for the AlwaysAllowZero test.
                Return True
            ElseIf _alwaysAllowZero AndAlso ThisNumber = 0 Then
                Return True
            End If
            Return False
        End Function
    End Class
    ''' <summary>
    ''' Private use. Checks the contents of a textbox to make sure it is an IP address formatted correctly.
    ''' </summary>
    Private NotInheritable Class IPAddressRule
        Inherits ValidationRule
        Public Sub New(ByVal v As FormValidator, ByVal c As Control)
            MyBase.New(v, c)
            Dim tb As TextBox = TryCast(c, TextBox)
            ' 39 is eight groups of four hex digits plus seven colons, the longest full IPv6 form;
            ' IPv4 needs at most 15.
            If tb IsNot Nothing Then tb.MaxLength = 39
            AutoTrim = True
        End Sub
        Public Overrides Function IsValid(ByVal Ctrl As Control) As Boolean
            'If empty, exit now.
            If String.IsNullOrEmpty(Ctrl.Text) Then
                ' An IP field has no blank option: empty text always fails.
                Return False
            End If
            'Remove leading zeros.
            Dim IPString As String = Ctrl.Text
            ' Leading zeros are stripped before matching, so every check below runs on the
            ' shortened text, not on what the user typed.
            IPString = Regex.Replace(IPString, REGEX_HEX_LEAD0S, "")
            ' The text must match REGEX_IPADDRESS over its whole length; containing a match is not
            ' enough.
            Dim IPCapture As Match = Regex.Match(IPString, REGEX_IPADDRESS)
            If Not IPCapture.Success Then      'This string is definitely not an IP address.
                Return False
            ElseIf IPCapture.Value <> IPString Then      'Only part of the string looks like an IP address. Reject it.
                Return False
            End If
            'Convert it to an IPAddress (if possible) and back to its standard string form.
            Dim IApp As IPAddress
            Try
                ' Round-tripping through IPAddress gives its standard form, for example compressed
                ' IPv6 with "::", which must pass the same whole-string match again.
                IApp = IPAddress.Parse(IPString)
                IPString = IApp.ToString()
            Catch ex As Exception
                IPString = ""
            End Try
            'The standardized string must still be a complete IP address.
            IPCapture = Regex.Match(IPString, REGEX_IPADDRESS)
            If Not IPCapture.Success Then
                Return False
            ElseIf IPCapture.Value <> IPString Then
                Return False
            End If
            Return True
        End Function
    End Class
    ''' <summary>
    ''' Private use. Checks the contents of a textbox to make sure it is a date between validation parameters.
    ''' </summary>
    Private NotInheritable Class DateRule
        Inherits ValidationRule
        ''' <summary>The maximum number of characters the textbox accepts.</summary>
        Public ReadOnly MaxLength As Integer
        Protected _minDate As Date
        Protected _maxDate As Date
        Protected _allowBlank As Boolean
        ''' <param name="v">The calling validation object.</param>
        ''' <param name="c">The control to monitor</param>
        ''' <param name="Lower">The smallest acceptable date to be typed into the control.</param>
        ''' <param name="Upper">The largest acceptable date to be typed into the control.</param>
        ''' <param name="Blank">Specifies whether to permit true blank entry into this text box.</param>
        Public Sub New(ByVal v As FormValidator, ByVal c As Control, ByVal Lower As Date, ByVal Upper As Date, ByVal Blank As Boolean)
            MyBase.New(v, c)
            Dim tb As TextBox = TryCast(c, TextBox)
            ' The longer text of the two Date extremes in the current culture, so a full date with
            ' time can be typed.
            Me.MaxLength = Math.Max(Date.MaxValue.ToString().Length, Date.MinValue.ToString().Length)
            If tb IsNot Nothing Then tb.MaxLength = Me.MaxLength
            _minDate = Lower
            _maxDate = Upper
            _allowBlank = Blank
        End Sub
        Public Overrides Sub HandleKeyPress(ByVal Ctrl As Control, ByVal e As KeyPressEventArgs)
        End Sub
        ''' <returns>True only if the text is a date between the bounds.</returns>
        Public Overrides Function IsValid(ByVal Ctrl As Control) As Boolean
            'If blank allow and exit now.
            If String.IsNullOrEmpty(Ctrl.Text) Then
                Return _allowBlank
            End If
            'Convert the current text to a date/time using the system default formatting
            Dim ThisDate As DateTime
            Try
                ' DateTime.Parse uses the current culture and accepts a date alone, a time alone
                ' (taken as today) or both.
                ThisDate = DateTime.Parse(Ctrl.Text)
            Catch ex As Exception
                'Any exception which comes from this means the text in the control was NOT valid.
                Return False
            End Try
            'Check whether the date is between the two values.
            If _minDate <= ThisDate AndAlso ThisDate <= _maxDate Then
                ' Both bounds are inclusive and include the time: with Upper at midnight, any
                ' later time on that day fails.
                Return True
            End If
            Return False
        End Function
    End Class
    ''' <summary>Checks the contents of a textbox against a regular expression.</summary>
    Private NotInheritable Class CustomRegExRule
        Inherits ValidationRule
        Protected _pattern As String
        Public Sub New(ByVal v As FormValidator, ByVal c As Control, ByVal Pattern As String)
            MyBase.New(v, c)
            _pattern = Pattern
        End Sub
        Public Overrides Function IsValid(ByVal Ctrl As Control) As Boolean
            ' IsMatch succeeds on a match anywhere in the text unless the pattern is anchored, so
            ' use ^ and $ to test the whole field. Blank text is judged by the pattern alone.
            Return Regex.IsMatch(Ctrl.Text, _pattern)
        End Function
    End Class
    ''' <summary>Tracks the content of a textbox based on custom functions to validate and reformat it.</summary>
    Private NotInheritable Class CustomRule
        Inherits ValidationRule
        Protected _validatorDelegate As CustomValidator
        Protected _reformatterDelegate As CustomReformatter
        ''' <param name="v">The calling validation object.</param>
        ''' <param name="c">The control to test</param>
        ''' <param name="cb">The function which decides whether the control is valid</param>
        ''' <param name="cr">The function which reformats the control, or Nothing</param>
        Public Sub New(ByVal v As FormValidator, ByVal c As Control, ByVal cb As CustomValidator, cr As CustomReformatter)
            MyBase.New(v, c)
            _validatorDelegate = cb
            _reformatterDelegate = cr
        End Sub
        Public Overrides Function IsValid(ByVal Ctrl As Control) As Boolean
            ' With no validator, every text passes.
            If _validatorDelegate IsNot Nothing Then
                Return _validatorDelegate.Invoke(Ctrl)
            Else
                Return True
            End If
        End Function
        Public Overrides Function Reformat(ByVal Ctrl As Control) As Boolean
            If _reformatterDelegate IsNot Nothing Then
                Return _reformatterDelegate.Invoke(Ctrl)
            Else
                ' With no reformatter this reports False, unlike the base Reformat, which reports
                ' True.
                Return False
            End If
        End Function
    End Class
End Class
End Namespace
