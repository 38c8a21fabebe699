' A postal-code input control, built on UPostal, that works either as a standalone field or as an
' inline editor inside a table. In editor mode, navigation keys become Leave notifications
' carrying a direction string. Otherwise, handlers of the inner key events may claim a key before
' the base class handles it. Every text change raises the value-changed events. A Fill
' notification is raised only when a keystroke completes a 7-character text, and the _value_flg
' guard stops assignments made through _Value from raising it.
Imports System.ComponentModel
Imports System.Windows.Forms
Imports teltarix.table

''' <summary>
''' インナー郵便番号コントロール
''' </summary>
<Browsable(False)> _
Public Class _innerPostal
    Inherits UPostal
    Implements IInputEditor

    ''' <summary>
    ''' 方向キーによるカーソル移動の有無
    ''' </summary>
    Private LeaveEditByCursorKey As Boolean = [Common].FrameworkSettings.MFrameworkSettings.LeaveEditByCursorKey
    ''' <summary>
    ''' 編集コントロール？
    ''' </summary>
    Private _IsEditor As Boolean = False
    ''' <summary>
    ''' 入力補完バッファクリアフラグ
    ''' </summary>
    Private _fillFlg As Boolean = False
    ''' <summary>
    ''' _Valueプロパティへの代入中
    ''' </summary>
    Private _value_flg As Boolean = False


    ''' <summary>
    ''' Automatic regularization is turned off here; it is done instead in ControlValidation. IME
    ''' input is disabled only for the non-editor form. Initialize later switches on editor mode but
    ''' leaves ImeMode unchanged.
    ''' </summary>
    Public Sub New(ByVal isEditor As Boolean)
        AutoRegularizeValue = False
        _IsEditor = isEditor
        If Not _IsEditor Then ImeMode = ImeMode.Disable
    End Sub

#Region "IInputEditor"


#Region " IInputEditor "

    Event _FillEvent(ByVal sender As Object) Implements IInputEditor.EditorFill
    Event _LeaveEvent(ByVal sender As Object, ByVal key As String) Implements IEditor.Leave
    Event _ValueChangedEvent(ByVal sender As Object) Implements IEditor.ValueChanged


    ''' <summary>
    ''' Switches on editor mode even if the constructor received False. The font comes from the
    ''' field's dynamic setting, and the border is removed so the control blends into the cell.
    ''' </summary>
    Public Sub Initialize(ByVal field As UTable.CField) Implements IInputEditor.Initialize
        TabStop = False
        BorderStyle = BorderStyle.None
        Font = field.DynamicSetting.Font
        _IsEditor = True
    End Sub

    Public Sub Load(ByVal provider As IInputProvider, ByVal selectTable As DataTable) Implements IInputEditor.Load

    End Sub

    ''' <summary>
    ''' The input and causeError arguments are ignored; validation only regularizes the current
    ''' value.
    ''' </summary>
    Public Sub ControlValidation(ByVal input As IInput, ByVal causeError As Boolean) Implements IInputEditor.ControlValidation
        RegularizeValue()
    End Sub

    ''' <summary>
    ''' Chr(0) means editing began without a keystroke, so the text is left as it is. Otherwise the
    ''' typed character replaces the text, and the caret is placed after it so the next key appends.
    ''' </summary>
    Public Sub EditEnter(ByVal key As Char) Implements IEditor.EditEnter
        If key = Chr(0) Then Exit Sub

        Text = key
        SelectionStart = 1
    End Sub

    Public Sub EditLeave() Implements IEditor.EditLeave
    End Sub

#End Region
    Public Function Focusable() As Boolean Implements IInnerControl.Focusable, IEditor.Focusable
        Return True
    End Function


    ''' <summary>
    ''' In editor mode, some arrow keys are reported as not being input keys, so they go on to
    ''' ProcessDialogKey, where they may become a Leave. This covers Up and Down, Left with the
    ''' caret at 0 and nothing selected, and Right with the caret at Mask.Length.
    ''' </summary>
    Protected Overrides Function IsInputKey(ByVal keyData As System.Windows.Forms.Keys) As Boolean
        If _IsEditor Then
            '矢印キーは要らない
            Select Case keyData
                Case Keys.Up, Keys.Down : Return False
                Case Keys.Left : If SelectionLength = 0 And SelectionStart = 0 Then Return False
                Case Keys.Right : If SelectionLength = 0 And SelectionStart = Mask.Length Then Return False
            End Select
        End If

        '値がセットされたのかどうか
        _fillFlg = SelectionStart.Equals(7)

        ' Handlers of InnerIsInputKey set this ByRef flag to True to claim the key; if none do,
        ' the base class decides.
        Dim inputKey As Boolean = False
        RaiseEvent InnerIsInputKey(Me, keyData, inputKey)
        If inputKey Then
            Return True
        Else
            Return MyBase.IsInputKey(keyData)
        End If
    End Function

    ''' <summary>
    ''' In editor mode, Escape, Enter, Tab and their Shift forms always raise Leave and consume the
    ''' key. Arrow keys do so only when LeaveEditByCursorKey is on and, for Left or Right, the caret
    ''' is at an edge with nothing selected. Keys.Enter Or Keys.Shift is a distinct value, so it is
    ''' matched separately from plain Enter.
    ''' </summary>
    Protected Overrides Function ProcessDialogKey(ByVal keyData As System.Windows.Forms.Keys) As Boolean
        If _IsEditor Then
            '矢印キーは要らない
            Select Case keyData
                Case Keys.Escape
                    RaiseEvent _LeaveEvent(Me, "ESC")
                    Return True
                Case Keys.Up
                    If LeaveEditByCursorKey Then
                        RaiseEvent _LeaveEvent(Me, "UP")
                        Return True
                    End If
                Case Keys.Down
                    If LeaveEditByCursorKey Then
                        RaiseEvent _LeaveEvent(Me, "DOWN")
                        Return True
                    End If
                Case Keys.Left
                    If LeaveEditByCursorKey AndAlso (SelectionLength = 0 And SelectionStart = 0) Then
                        RaiseEvent _LeaveEvent(Me, "LEFT")
                        Return True
                    End If
                Case Keys.Right
                    If LeaveEditByCursorKey AndAlso (SelectionLength = 0 And SelectionStart = Mask.Length) Then
                        RaiseEvent _LeaveEvent(Me, "RIGHT")
                        Return True
                    End If
                Case Keys.Enter
                    RaiseEvent _LeaveEvent(Me, "ENTER")
                    Return True
                Case Keys.Enter Or Keys.Shift
                    RaiseEvent _LeaveEvent(Me, "ENTER_PREV")
                    Return True
                Case Keys.Tab
                    RaiseEvent _LeaveEvent(Me, "TAB")
                    Return True
                Case Keys.Tab Or Keys.Shift
                    RaiseEvent _LeaveEvent(Me, "TAB_PREV")
                    Return True
            End Select
        End If

        ' A key not consumed above is offered to InnerProcessDialogKey handlers before it falls
        ' through to the base class.
        Dim isInputKey As Boolean = False
        RaiseEvent InnerProcessDialogKey(Me, keyData, isInputKey)
        If isInputKey Then
            Return True
        Else
            Return MyBase.ProcessDialogKey(keyData)
        End If
    End Function
#End Region

#Region " ChangedEvent Private "

    ''' <summary>
    ''' Fill needs three conditions: the change did not come from the _Value setter, the caret was
    ''' at position 7 at the last IsInputKey check, and the text is now 7 characters long. The flag
    ''' is cleared after every change, so a stale flag cannot trigger a later Fill.
    ''' </summary>
    Private Sub _Changed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.TextChanged
        RaiseEvent ValueChanged(Me)
        RaiseEvent _ValueChangedEvent(Me)

        If Not _value_flg AndAlso _fillFlg AndAlso Text.Length = 7 Then
            RaiseEvent Fill(Me)
            RaiseEvent _FillEvent(Me)
        End If
        _fillFlg = False
    End Sub

#End Region


#Region " Validating"

    Private Sub _Validating(ByVal sender As Object, ByVal e As CancelEventArgs) Handles Me.Validating
        RaiseEvent InnerValidating(Me, e)
    End Sub


#End Region

    ''' <summary>
    ''' An empty text converts to Nothing. The setter raises _value_flg around the assignment,
    ''' swallows any exception from it, and always clears the flag in Finally.
    ''' </summary>
    Public Shadows Property _Value() As Object Implements IInnerControl.Value, IEditor.Value
        Get
            Dim textValue As String = Cast.MCast.ToStr(Text)
            Return If(String.IsNullOrEmpty(textValue), Nothing, textValue)
        End Get
        Set(ByVal value As Object)
            Try
                _value_flg = True
                Me.Text = value
            Catch ex As Exception
            Finally
                _value_flg = False
            End Try
        End Set
    End Property

    ''' <summary>
    ''' When "borderstyle" is present, only "3d", "flat" and "none" change the border; any other
    ''' value leaves it as it is. When the key is absent, the border is set to Fixed3D. The font is
    ''' taken from the "font" entry, or from CONTROL_FONT when that entry is missing.
    ''' </summary>
    Public Sub ApplyStyle(ByVal entry As System.Collections.Hashtable) Implements IInnerControl.ApplyStyle, IEditor.ApplyStyle
        If Style.MStyle.HasSetting(entry, "borderstyle") Then
            Dim brdstl As Object = entry("borderstyle")
            If brdstl = "3d" Then
                Me.BorderStyle = BorderStyle.Fixed3D
            ElseIf brdstl = "flat" Then
                Me.BorderStyle = BorderStyle.FixedSingle
            ElseIf brdstl = "none" Then
                Me.BorderStyle = BorderStyle.None
            End If
        Else
            Me.BorderStyle = BorderStyle.Fixed3D
        End If
        If entry.ContainsKey("font") Then Me.Font = Style.MStyle.ToFont(entry("font"))
        If Not entry.ContainsKey("font") Then Me.Font = Style.MStyle.CONTROL_FONT
    End Sub


#Region "IInnerControl 実装"

    Public Function _Control() As Control Implements IEditor.Control, IInnerControl.Control
        Return Me
    End Function

    ''' <summary>
    ''' This control has no drop-down, so the call does nothing.
    ''' </summary>
    Public Sub DropDown() Implements IEditor.DropDown

    End Sub

    ''' <summary>
    ''' These events serve IInnerControl consumers; _Changed also raises the IEditor counterparts
    ''' alongside them.
    ''' </summary>
    Public Event ValueChanged(ByVal sender As Object) Implements IInnerControl.ValueChanged
    Public Event InnerValidating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Implements IInnerControl.Validating
    Public Event Fill(ByVal sender As Object) Implements IInnerControl.Fill
    ''' <summary>
    ''' Handlers claim a key by setting the ByRef isInputKey to True.
    ''' </summary>
    Public Event InnerProcessDialogKey(ByVal sender As Object, ByVal keyData As System.Windows.Forms.Keys, ByRef isInputKey As Boolean) Implements IInnerControl.ProcessDialogKey
    Public Event InnerIsInputKey(ByVal sender As Object, ByVal keyData As System.Windows.Forms.Keys, ByRef isInputKey As Boolean) Implements IInnerControl.IsInputKey

    Public Sub ExteriorClicked() Implements IInnerControl.ExteriorClicked, IEditor.ExteriorClicked

    End Sub


#End Region


End Class
