' Text box that serves either as a cell's inner control or, with isEditor set, as an in-place
' editor. The constructor copies input limits from the provider's relation schema, and `Load`
' attaches a drop-down when there is a select table and no auto-suggest. `TextChanging` vetoes
' texts that fail `IsValidText`. In editor mode, Escape, Tab, Enter and edge cursor keys become
' `EditorLeave` events carrying a direction string, and other keys go to listeners. Committed text
' raises value-changed events, plus fill events when the caret reaches the end at the length
' limit, except while `_Value` is being set.
Imports System.Text
Imports teltarix.table
Imports System.ComponentModel
Imports System.Text.RegularExpressions

<Browsable(False)>
Public Class _innerText
    Inherits UTextBox
    Implements IInnerControl, IInputEditor, IEditor

    ''' <summary>
    ''' These events are private and bound to interface events, so listeners subscribe only through
    ''' `IInnerControl`, `IInputEditor` or `IEditor`.
    ''' </summary>
    Private Event InnerValidating As IInnerControl.ValidatingEventHandler Implements IInnerControl.Validating
    Private Event InnerValueChanged As IInnerControl.ValueChangedEventHandler Implements IInnerControl.ValueChanged
    Private Event InnerFill As IInnerControl.FillEventHandler Implements IInnerControl.Fill
    Private Event InnerProcessDialogKey As IInnerControl.ProcessDialogKeyEventHandler Implements IInnerControl.ProcessDialogKey
    Private Event InnerIsInputKey As IInnerControl.IsInputKeyEventHandler Implements IInnerControl.IsInputKey
    Private Event EditorFill As IInputEditor.EditorFillEventHandler Implements IInputEditor.EditorFill
    Private Event EditorLeave As IEditor.LeaveEventHandler Implements IEditor.Leave
    Private Event EditorValueChanged As IEditor.ValueChangedEventHandler Implements IEditor.ValueChanged

    Public Caption As String
    Public Regex As String
    Public SingleByteOnly As Boolean
    Public WideChar As Boolean
    ''' <summary>
    ''' Holds the schema length separately from `MaxLength`; length checks use it when `WideChar` is
    ''' False.
    ''' </summary>
    Public MaxLength2 As Integer
    Public Trim As Boolean

    Public ZeroPadding As Boolean


    Public NewLineByAltEnter As Boolean = FrameworkSettings.MFrameworkSettings.NewLineByAltEnter
    Public DropDownValidateMode As MEnum.EDropDownValidateMode = MEnum.EDropDownValidateMode.CHANGE_VALUE
    Public LeaveEditByCursorKey As Boolean = FrameworkSettings.MFrameworkSettings.LeaveEditByCursorKey


    Public WithEvents DropDown As CDropDown
    Public WithEvents AutoSuggest As CAutoSuggest

    ''' <summary>
    ''' Fixed by the constructor; it switches on the editor key handling and skips applying the IME
    ''' mode.
    ''' </summary>
    Private _IsEditor As Boolean = False

    Public Sub New(provider As IInputProvider, isEditor As Boolean)
        _IsEditor = isEditor
        Text = Nothing

        ' Limits come from the relation schema, while `CAutoSuggest` receives the provider's own
        ' schema.
        Dim schema As CInputSchema = provider.Schema.Relation
        Caption = schema.Caption
        WideChar = schema.WideChar
        MaxLength2 = schema.Length
        MaxLength = schema.Length
        Regex = schema.Regex
        SingleByteOnly = schema.SingleByteOnly
        If _IsEditor = False Then
            ImeMode = schema.ImeMode  'ime control
        End If
        Multiline = schema.MultiLine
        PasswordChar = schema.PasswordChar
        Trim = schema.TextTrim
        ZeroPadding = schema.ZeroPadding

        DropDownValidateMode = schema.DropDownValidateMode

        If schema.AutoSuggest Then
            AutoSuggest = New CAutoSuggest(Me, provider.Schema, provider.TableProvider)
        End If
        schema = Nothing

        ' Alignment values other than the three listed leave `TextAlign` unchanged.
        Select Case provider.HAlign
            Case MEnum.EHAlign.LEFT
                TextAlign = HorizontalAlignment.Left
            Case MEnum.EHAlign.MIDDLE
                TextAlign = HorizontalAlignment.Center
            Case MEnum.EHAlign.RIGHT
                TextAlign = HorizontalAlignment.Right
        End Select
    End Sub

    ''' <summary>
    ''' The editor takes no tab stop, no border and the field's dynamic font, so it sits flush
    ''' inside the cell.
    ''' </summary>
    Public Sub Initialize(field As UTable.CField) Implements IInputEditor.Initialize
        TabStop = False
        BorderStyle = BorderStyle.None
        Font = field.DynamicSetting.Font()
    End Sub

    Public Sub Load(provider As IInputProvider, selectTable As DataTable) Implements IInputEditor.Load

        ' Drop-down and auto-suggest are exclusive. An existing drop-down is reused, but its table
        ' and schema-driven settings are refreshed on every `Load`.
        If selectTable IsNot Nothing AndAlso AutoSuggest Is Nothing Then
            If DropDown Is Nothing Then
                DropDown = New CDropDown(Me, provider.TableProvider)
            End If

            DropDown.SelectTable = selectTable

            Dim schema As CInputSchema = provider.Schema.Relation

            DropDown.ValueField = schema.FieldName
            DropDown.MakeRecordProviderFromInputSchema(schema.Self, False)
            DropDown.AutoDropDown = schema.AutoDropDown
            DropDown.DropDownOnEditing = schema.DropDownOnEditing
            DropDown.SelectValueStrict = schema.DropDownSelectValueStrict

            schema = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Validation here only applies zero padding; causeError is not used.
    ''' </summary>
    Public Sub ControlValidation(input As IInput, causeError As Boolean) Implements IInputEditor.ControlValidation
        doZeroPadding()
    End Sub

    Public Sub EditEnter(key As Char) Implements IInputEditor.EditEnter
        ' Nothing as a Char is Chr(0), so only a real starting keystroke replaces the text; typing
        ' "5" opens the editor with "5" and the caret at 1.
        If key <> Nothing Then
            Me.Text = key
            Me.SelectionStart = 1
        End If
    End Sub

    Public Sub EditLeave() Implements IInputEditor.EditLeave

    End Sub

    Public Function Focusable() As Boolean Implements IInnerControl.Focusable, IEditor.Focusable


        Return True

    End Function


    Private Sub CInternalText_TextChanging(sender As TextBox, ByRef cancel As Boolean) Handles MyBase.TextChanging
        If Not IsValidText(Me.Text) Then
            cancel = True
        End If
    End Sub

    ''' <summary>
    ''' Checks run in this order: length (only when `WideChar` is False and `MaxLength2` &gt; 0),
    ''' then regex, then single-byte. `Regex.Match` is unanchored, so the pattern "[0-9]" accepts
    ''' "a1" unless it anchors itself with ^ and $.
    ''' </summary>
    Public Function IsValidText(text As String) As Boolean
        If Not WideChar AndAlso MaxLength2 > 0 AndAlso Len(text) > MaxLength2 Then
            Return False
        ElseIf Not String.IsNullOrEmpty(Regex) AndAlso Not System.Text.RegularExpressions.Regex.Match(text, Regex).Success Then
            Return False
        ElseIf SingleByteOnly AndAlso CommonModule.ContaintsMultiByteChar(text) Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' In editor mode, arrow keys at the text's edges are reported as non-input keys so they can
    ''' leave the edit. For "ab" CR LF "cd", Up counts as first line for a caret at 0 to 2 (first CR
    ''' at 2). Down counts as last line from index 3, because the prepended CR moves the last CR
    ''' from index 2 to 3.
    ''' </summary>
    Protected Overrides Function _IsInputKey(keyData As Keys, defaultValue As Boolean) As Boolean
        If _IsEditor = True Then
            Select Case keyData
                Case Keys.Up
                    If Not Me.Multiline OrElse
                        Me.SelectionStart <= (Me.Text & vbCr).IndexOf(vbCr) Then
                        Return False
                    End If
                Case Keys.Down
                    If Not Me.Multiline OrElse
                        Me.SelectionStart >= (vbCr & Me.Text).LastIndexOf(vbCr) Then
                        Return False
                    End If
                Case Keys.Left
                    If Me.SelectionLength = 0 And Me.SelectionStart = 0 Then
                        Return False
                    End If
                Case Keys.Right
                    If Me.SelectionLength = 0 And Me.SelectionStart = Me.Text.Length Then
                        Return False
                    End If
            End Select
        End If

        ' Listeners get the final say through the ByRef flag, starting from the default value.
        Dim b As Boolean = defaultValue
        RaiseEvent InnerIsInputKey(Me, keyData, b)
        Return b
    End Function

    ''' <summary>
    ''' In editor mode, a True return consumes the key after raising `EditorLeave`. Escape and Tab
    ''' always leave, and cursor keys leave only when `LeaveEditByCursorKey` is set. Enter leaves
    ''' for single-line text, or whenever `NewLineByAltEnter` is set, since Alt+Enter then inserts
    ''' CRLF instead. Shift+Enter leaves as ENTER_PREV only for single-line text.
    ''' </summary>
    Protected Overrides Function _ProcessDialogKey(keyData As Keys) As Boolean
        If _IsEditor = True Then
            Select Case keyData
                Case Keys.Escape
                    RaiseEvent EditorLeave(Me, "ESC")
                    Return True
                Case Keys.Up
                    If LeaveEditByCursorKey Then
                        RaiseEvent EditorLeave(Me, "UP")
                        Return True
                    End If
                Case Keys.Down
                    If LeaveEditByCursorKey Then
                        RaiseEvent EditorLeave(Me, "DOWN")
                        Return True
                    End If
                Case Keys.Left
                    If LeaveEditByCursorKey Then
                        RaiseEvent EditorLeave(Me, "LEFT")
                        Return True
                    End If
                Case Keys.Right
                    If LeaveEditByCursorKey Then
                        RaiseEvent EditorLeave(Me, "RIGHT")
                        Return True
                    End If
                Case Keys.Enter
                    If Not Me.Multiline Or NewLineByAltEnter Then
                        RaiseEvent EditorLeave(Me, "ENTER")
                        Return True
                    End If
                Case Keys.Enter Or Keys.Alt
                    If NewLineByAltEnter Then
                        Me.SelectedText = vbCrLf
                        Return True
                    End If
                Case Keys.Enter Or Keys.Shift
                    If Not Me.Multiline Then
                        RaiseEvent EditorLeave(Me, "ENTER_PREV")
                        Return True
                    End If
                Case Keys.Tab
                    RaiseEvent EditorLeave(Me, "TAB")
                    Return True
                Case Keys.Tab Or Keys.Shift
                    RaiseEvent EditorLeave(Me, "TAB_PREV")
                    Return True
            End Select
        End If

        ' Unhandled keys go to listeners, and the result is True only if a listener set the flag.
        Dim b As Boolean = False
        RaiseEvent InnerProcessDialogKey(Me, keyData, b)
        Return If(b = True, True, False)
    End Function
    Private Const WM_SYSCOMMAND As Integer = &H112

    Protected Overrides Sub WndProc(ByRef m As Message)
        Select Case m.Msg
            Case WM_SYSCOMMAND
                ' WParam &HF100 is `SC_KEYMENU`. Dropping it keeps the Alt+Enter newline shortcut
                ' from triggering the window's keyboard menu.
                If NewLineByAltEnter AndAlso m.WParam.ToInt32() = &HF100 Then
                    Exit Sub
                End If
        End Select
        MyBase.WndProc(m)
    End Sub

    Private Sub _Validating(sender As Object, e As CancelEventArgs) Handles Me.Validating
        RaiseEvent InnerValidating(Me, e)
    End Sub

    ''' <summary>
    ''' Value-changed events always fire. Fill fires only for user typing that leaves the caret at
    ''' the end exactly at the limit, for example the sixth character when `MaxLength2` is 6. Both
    ''' limits come from schema.Length.
    ''' </summary>
    Private Sub _Changed(sender As TextBox) Handles MyBase.TextCommitted
        RaiseEvent InnerValueChanged(Me)
        RaiseEvent EditorValueChanged(Me)

        If _value_flg = False AndAlso Me.Text IsNot Nothing Then
            If Me.SelectionStart = Me.Text.Length Then
                If Not WideChar Then
                    If Len(Me.Text) = MaxLength2 Then
                        RaiseEvent InnerFill(Me)
                        RaiseEvent EditorFill(Me)
                    End If
                ElseIf Me.Text.Length = MaxLength Then
                    RaiseEvent InnerFill(Me)
                    RaiseEvent EditorFill(Me)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Pads only when the trimmed `_Value` is non-empty and `MaxLength2` is positive and longer
    ''' than the text: with `MaxLength2` 5, "42" becomes "00042".
    ''' </summary>
    Private Sub doZeroPadding()
        If ZeroPadding AndAlso Not String.IsNullOrEmpty(_Value) AndAlso
                Me.MaxLength2 > 0 AndAlso Me.Text.Length < Me.MaxLength2 Then
            Me.Text = Me.Text.PadLeft(Me.MaxLength2, "0"c)
        End If
    End Sub

    ''' <summary>
    ''' After the base handling, CHANGE_VALUE always validates, DECIDE validates only when decide is
    ''' True, and other modes never validate.
    ''' </summary>
    Protected Overrides Sub DropDownDecide(v As Object, decide As Boolean)
        MyBase.DropDownDecide(v, decide)

        Dim validating As Boolean = False
        Select Case DropDownValidateMode
            Case MEnum.EDropDownValidateMode.CHANGE_VALUE
                validating = True
            Case MEnum.EDropDownValidateMode.DECIDE
                validating = decide
        End Select

        If validating = True Then
            OnValidating(New CancelEventArgs)
        End If
    End Sub

    ''' <summary>
    ''' True only while `_Value` is being assigned, so `_Changed` skips fill events caused by that
    ''' assignment.
    ''' </summary>
    Private _value_flg As Boolean = False

    Public Property _Value As Object Implements IInnerControl.Value, IEditor.Value
        Get
            ' When `Trim` is set the text passes through `MCast.ToStr`. Empty text is returned as
            ' Nothing, so a blank box and no value compare alike.
            Dim v As String = Value

            If Trim = True Then
                v = Cast.MCast.ToStr(v)
            End If

            If String.IsNullOrEmpty(v) Then
                Return Nothing
            Else
                Return v
            End If
        End Get
        Set(value As Object)
            ' The flag is set around the assignment and cleared in `Finally`; exceptions from the
            ' assignment are swallowed.
            Try
                _value_flg = True
                Me.Value = value
            Catch ex As Exception
            Finally
                _value_flg = False
            End Try

        End Set
    End Property

    Public Sub ApplyStyle(entry As Hashtable) Implements IInnerControl.ApplyStyle, IEditor.ApplyStyle
        ' An unrecognised border style leaves the current border, and a missing setting falls back
        ' to `Fixed3D`; the font falls back to `CONTROL_FONT` likewise.
        If Style.MStyle.HasSetting(entry, "borderstyle") Then
            Select Case entry("borderstyle")
                Case "3d"
                    Me.BorderStyle = BorderStyle.Fixed3D
                Case "flat"
                    Me.BorderStyle = BorderStyle.FixedSingle
                Case "none"
                    Me.BorderStyle = BorderStyle.None
            End Select
        Else
            Me.BorderStyle = BorderStyle.Fixed3D
        End If

        If entry.ContainsKey("font") Then
            Me.Font = Style.MStyle.ToFont(CType(entry("font"), Hashtable))
        Else
            Me.Font = Style.MStyle.CONTROL_FONT
        End If
    End Sub

    Public Overloads Function _Control() As System.Windows.Forms.Control Implements IEditor.Control, IInnerControl.Control
        Return Me
    End Function

    ''' <summary>
    ''' Without a drop-down, this opens `FmInputText` for this control and then raises `EditorLeave`
    ''' with no direction.
    ''' </summary>
    Public Sub OpenDropDown() Implements IInputEditor.DropDown
        If DropDown IsNot Nothing Then
            DropDown.DropDown()
        Else
            FmInputText.Open(Me)
            RaiseEvent EditorLeave(Me, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Closes whichever of the drop-down and auto-suggest popups exist; either may be Nothing.
    ''' </summary>
    Public Sub ExteriorClicked() Implements IInnerControl.ExteriorClicked, IEditor.ExteriorClicked
        If DropDown IsNot Nothing Then DropDown.DropDownClose(False)
        If AutoSuggest IsNot Nothing Then AutoSuggest.DropDownClose()
    End Sub

End Class
