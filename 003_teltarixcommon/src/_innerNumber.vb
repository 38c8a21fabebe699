' A numeric text box built on UNumberBox that serves either as an inner input control or as a grid
' cell editor, depending on the isEditor flag. The constructor copies digit, fraction, sign and
' drop-down rules from the provider's input schema. Load can then attach a CDropDown fed by a
' selection table. In editor mode, arrow, Enter, Tab and Escape keys end editing through
' EditorLeave with a direction code; other key decisions go to subscribers of InnerIsInputKey and
' InnerProcessDialogKey. Committed numbers raise value-changed events and, once typing fills the
' field, fill events, which _value_flg suppresses during programmatic assignment.
Option Explicit On

Imports System.ComponentModel
Imports Microsoft.VisualBasic
Imports System.Collections
Imports teltarix.table

#Region "_innerNumber"

<Browsable(False)> _
Public Class _innerNumber
    Inherits UNumberBox
    Implements IInputEditor
    ''' <summary>
    ''' Decides when a drop-down pick triggers validation in DropDownDecide; the constructor
    ''' overwrites this default with the schema's mode.
    ''' </summary>
    Public DropDownValidateMode As MEnum.EDropDownValidateMode = MEnum.EDropDownValidateMode.CHANGE_VALUE
    ''' <summary>
    ''' When True in editor mode, cursor keys end editing; Up and Down do so only while no drop-down
    ''' is attached.
    ''' </summary>
    Public LeaveEditByCursorKey As Boolean = FrameworkSettings.MFrameworkSettings.LeaveEditByCursorKey
    ''' <summary>
    ''' Stays Nothing until Load receives a selection table, so every drop-down use below checks for
    ''' Nothing first.
    ''' </summary>
    Public WithEvents DropDown As CDropDown = Nothing
    ''' <summary>
    ''' Set once in the constructor; switches key handling between editor behaviour and plain
    ''' forwarding.
    ''' </summary>
    Private _IsEditor As Boolean = False
    Private Event InnerValidating As IInnerControl.ValidatingEventHandler Implements IInnerControl.Validating
    Private Event InnerValueChanged As IInnerControl.ValueChangedEventHandler Implements IInnerControl.ValueChanged
    Private Event InnerFill As IInnerControl.FillEventHandler Implements IInnerControl.Fill
    Private Event InnerProcessDialogKey As IInnerControl.ProcessDialogKeyEventHandler Implements IInnerControl.ProcessDialogKey
    Private Event InnerIsInputKey As IInnerControl.IsInputKeyEventHandler Implements IInnerControl.IsInputKey
    Private Event EditorFill As IInputEditor.EditorFillEventHandler Implements IInputEditor.EditorFill
    Private Event EditorLeave As IEditor.LeaveEventHandler Implements IEditor.Leave
    Private Event EditorValueChanged As IEditor.ValueChangedEventHandler Implements IEditor.ValueChanged

    ''' <summary>
    ''' Value is cleared first so the box starts empty; an HAlign outside the three listed cases
    ''' leaves TextAlign at its default.
    ''' </summary>
    Public Sub New(ByVal provider As IInputProvider, ByVal isEditor As Boolean)
        Value = Nothing
        _IsEditor = isEditor
        Me.ImeMode = ImeMode.Disable

        Dim _in_schema As CInputSchema = provider.Schema.Relation
        Me.MaxNumLen = _in_schema.Length
        Me.MaxFracLen = _in_schema.FracLength
        Me.AllowNegative = _in_schema.AllowNegative
        Me.DropDownValidateMode = _in_schema.DropDownValidateMode
        _in_schema = Nothing

        ' The cast throws InvalidCastException unless the provider is a CNumberInputProvider.
        Me.SpecificFormat = (CType(provider, CNumberInputProvider).FormatString)
        Select Case provider.HAlign()
            Case MEnum.EHAlign.LEFT
                Me.TextAlign = HorizontalAlignment.Left
            Case MEnum.EHAlign.MIDDLE
                Me.TextAlign = HorizontalAlignment.Center
            Case MEnum.EHAlign.RIGHT
                Me.TextAlign = HorizontalAlignment.Right
        End Select
    End Sub

    ''' <summary>
    ''' Strips the tab stop and border and takes the field's font so the editor blends into the cell
    ''' it covers.
    ''' </summary>
    Public Sub Initialize(ByVal [field] As UTable.CField) Implements IEditor.Initialize
        Me.TabStop = False
        Me.BorderStyle = BorderStyle.None
        Me.Font = [field].DynamicSetting().Font
    End Sub
    ''' <summary>
    ''' A Nothing table changes nothing; the drop-down is created only once, and later calls just
    ''' swap its table and reapply the schema settings.
    ''' </summary>
    Public Sub Load(ByVal provider As IInputProvider, ByVal selectTable As System.Data.DataTable) Implements IInnerControl.Load
        If selectTable IsNot Nothing Then
            If Me.DropDown Is Nothing Then
                Me.DropDown = New CDropDown(Me, provider.TableProvider())
            End If
            Me.DropDown.SelectTable = selectTable
            Dim _relation As CInputSchema = provider.Schema.Relation
            Me.DropDown.ValueField = _relation.FieldName
            Me.DropDown.MakeRecordProviderFromInputSchema(_relation.Self(), False)
            Me.DropDown.AutoDropDown = _relation.AutoDropDown
            Me.DropDown.DropDownOnEditing = _relation.DropDownOnEditing
            Me.DropDown.SelectValueStrict = _relation.DropDownSelectValueStrict
            _relation = Nothing

        End If
    End Sub
    Public Sub ControlValidation(ByVal input As IInput, ByVal causeError As Boolean) Implements IInnerControl.ControlValidation
        ' Only reformats the displayed text; input and causeError are not used.
        Me.SetFormattedText()
    End Sub
    ''' <summary>
    ''' The character that started editing replaces the text, with the caret after it; vbNullChar
    ''' means editing began without a typed key, so the text is kept.
    ''' </summary>
    Public Sub EditEnter(ByVal key As Char) Implements IEditor.EditEnter
        If key <> vbNullChar Then
            Me.Text = key
            Me.SelectionStart = 1
        End If
    End Sub
    Public Sub EditLeave() Implements IEditor.EditLeave
    End Sub
    Public Function Focusable() As Boolean Implements IInnerControl.Focusable, IEditor.Focusable
        Return True
    End Function
    ''' <summary>
    ''' In editor mode, returning False hands a key over to dialog-key processing: Up and Down when
    ''' no drop-down exists, Left only at the start of the text and Right only at its end, both with
    ''' nothing selected. Every other key starts from defaultValue, which InnerIsInputKey
    ''' subscribers may change through the ByRef flag.
    ''' </summary>
    Protected Overrides Function _IsInputKey(ByVal keyData As System.Windows.Forms.Keys, ByVal defaultValue As Boolean) As Boolean
        If Me._IsEditor Then
            Select Case keyData
                Case Keys.Up, Keys.Down
                    If Me.DropDown Is Nothing Then '選択モードに応じる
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
        Dim _ret As Boolean = defaultValue
        RaiseEvent InnerIsInputKey(Me, keyData, _ret)
        Return _ret
    End Function
    ''' <summary>
    ''' Editor mode maps each navigation key to a leave code and consumes it; keys not handled here
    ''' reach InnerProcessDialogKey, and the method returns True only if a subscriber sets the flag.
    ''' </summary>
    Protected Overrides Function _ProcessDialogKey(ByVal keyData As System.Windows.Forms.Keys) As Boolean
        If Me._IsEditor Then
            Select Case keyData
                Case Keys.Escape
                    RaiseEvent EditorLeave(Me, "ESC")
                    Return True
                Case Keys.Up
                    ' With a drop-down attached, Up and Down do not end editing here.
                    If Me.LeaveEditByCursorKey AndAlso Me.DropDown Is Nothing Then
                        RaiseEvent EditorLeave(Me, "UP")
                        Return True
                    End If
                Case Keys.Down
                    If Me.LeaveEditByCursorKey AndAlso Me.DropDown Is Nothing Then
                        RaiseEvent EditorLeave(Me, "DOWN")
                        Return True
                    End If
                ' Because _IsInputKey keeps Left and Right as input keys away from the text edges,
                ' leaving by cursor only happens once the caret cannot move further.
                Case Keys.Left
                    If Me.LeaveEditByCursorKey Then
                        RaiseEvent EditorLeave(Me, "LEFT")
                        Return True
                    End If
                Case Keys.Right
                    If Me.LeaveEditByCursorKey Then
                        RaiseEvent EditorLeave(Me, "RIGHT")
                        Return True
                    End If
                Case Keys.Enter
                    RaiseEvent EditorLeave(Me, "ENTER")
                    Return True
                ' Keys values are flags, so Enter plus Shift equals the key data for Shift+Enter.
                Case Keys.Enter + Keys.Shift
                    RaiseEvent EditorLeave(Me, "ENTER_PREV")
                    Return True
                Case Keys.Tab
                    RaiseEvent EditorLeave(Me, "TAB")
                    Return True
                Case Keys.Tab + Keys.Shift
                    RaiseEvent EditorLeave(Me, "TAB_PREV")
                    Return True
            End Select
        End If
        Dim _ret As Boolean = False
        RaiseEvent InnerProcessDialogKey(Me, keyData, _ret)
        If _ret Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' True only while the _Value setter assigns, so programmatic values never raise fill events.
    ''' </summary>
    Private _value_flg As Boolean = False
    ''' <summary>
    ''' Value-changed events always fire. Fill fires only for a non-empty value with the caret at
    ''' the end and the text at full length. For example, MaxNumLen 5 and MaxFracLen 2 give 6
    ''' characters, plus 1 for a minus sign: "-123.45" has length 7 and raises both fill events.
    ''' </summary>
    Private Sub _Changed() Handles MyBase.NumberCommitted
        RaiseEvent InnerValueChanged(Me)
        RaiseEvent EditorValueChanged(Me)

        If _value_flg = False Then
            If Me.Value IsNot Nothing AndAlso Me.SelectionStart = Me.Text.Length Then
                Dim _len As Integer = Me.MaxNumLen
                If Me.MaxFracLen > 0 Then
                    _len += 1
                End If
                If Me.Value < 0 Then
                    _len += 1
                End If
                If Me.Text.Length = _len Then
                    RaiseEvent InnerFill(Me)
                    RaiseEvent EditorFill(Me)
                End If
            End If
        End If
    End Sub
    Private Sub _Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Validating
        RaiseEvent InnerValidating(Me, e)
    End Sub
    ''' <summary>
    ''' The base handles the pick first. CHANGE_VALUE then validates on every pick and DECIDE only
    ''' when decide is True; any other mode never validates. OnValidating raises Validating, which
    ''' _Validating forwards as InnerValidating.
    ''' </summary>
    Protected Overrides Sub DropDownDecide(ByVal v As Object, ByVal decide As Boolean)
        MyBase.DropDownDecide(v, decide)
        Dim _change As Boolean = False
        Select Case Me.DropDownValidateMode
            Case MEnum.EDropDownValidateMode.CHANGE_VALUE
                _change = True
            Case MEnum.EDropDownValidateMode.DECIDE
                _change = decide
        End Select
        If _change Then
            Me.OnValidating(New CancelEventArgs())
        End If

    End Sub
#Region "IEditor"
    ''' <summary>
    ''' The setter swallows any exception from the assignment, and Finally clears the flag even on
    ''' failure.
    ''' </summary>
    Public Property _Value() As Object Implements IInnerControl.Value, IEditor.Value
        Get
            Return Me.Value
        End Get
        Set(ByVal value As Object)
            Try
                _value_flg = True
                Me.Value = value
            Catch ex As Exception

            Finally
                _value_flg = False
            End Try

        End Set
    End Property
    ''' <summary>
    ''' A missing border setting means Fixed3D, while an unrecognised string leaves the border
    ''' unchanged; a missing font falls back to CONTROL_FONT.
    ''' </summary>
    Public Sub ApplyStyle(ByVal entry As Hashtable) Implements IInnerControl.ApplyStyle, IEditor.ApplyStyle
        If Style.MStyle.HasSetting(entry, "borderstyle") Then
            Dim _borderstyle As Object = entry.Item("borderstyle")
            If _borderstyle = "3d" Then
                Me.BorderStyle = BorderStyle.Fixed3D
            ElseIf _borderstyle = "flat" Then
                Me.BorderStyle = BorderStyle.FixedSingle
            ElseIf _borderstyle = "none" Then
                Me.BorderStyle = BorderStyle.None
            End If
        Else
            Me.BorderStyle = BorderStyle.Fixed3D
        End If

        If entry.ContainsKey("font") Then
            Me.Font = Style.MStyle.ToFont(CType(entry.Item("font"), Hashtable))
        Else
            Me.Font = Style.MStyle.CONTROL_FONT
        End If

    End Sub
    Public Function _Control() As Control Implements IInnerControl.Control, IEditor.Control
        Return Me
    End Function
    ''' <summary>
    ''' Does nothing when no selection table has been loaded.
    ''' </summary>
    Public Sub ShowDropDown() Implements IEditor.DropDown
        If Me.DropDown IsNot Nothing Then
            Me.DropDown.DropDown()
        End If
    End Sub
    ''' <summary>
    ''' Closes any open drop-down when the user clicks outside the control.
    ''' </summary>
    Public Sub ExteriorClicked() Implements IInnerControl.ExteriorClicked, IEditor.ExteriorClicked
        If Me.DropDown IsNot Nothing Then
            Me.DropDown.DropDownClose(False)
        End If
    End Sub
#End Region
End Class

#End Region
