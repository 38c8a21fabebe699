' A combo box used as a grid cell editor or inner input control, bound to a lookup table whose
' "_VALUE" column holds the stored value and whose "_DISP" column holds the shown text. The
' constructor takes type, length and null rules from the provider's schema, Load binds the list,
' and the _Value property maps values to list rows in both directions. Typed text becomes a value
' only when editing ends or validation runs, through selectValue and the _Value setter. In editor
' mode, navigation keys become leave events that carry a key name, and text changes raise
' value-changed and fill events for the host.
Imports System.ComponentModel
Imports teltarix.table
Imports System.Drawing
Imports System.Windows.Forms
Imports teltarix.common.Input
Imports teltarix.common.Cast
Imports teltarix.common.Collections
Imports teltarix.common.Style
Imports log4net
''' <summary>
''' グリッドコンボ(エディタビヘイビア)
''' </summary>
''' <remarks></remarks>
<System.ComponentModel.Browsable(False)>
Public Class _innerCombo
  Inherits UComboBox
  Implements IInputEditor

  ' //========================================================================================
  ' //     CLASS implements
  ' //========================================================================================
  ' //    nop
  ' //========================================================================================
  ' //     Event definition
  ' //========================================================================================
  ' //    nop
  ' //========================================================================================
  ' //     Const, enum, structure definition
  ' //========================================================================================
  ' //    nop
  ' //========================================================================================
  ' //     member definition
  ' //========================================================================================
  ' // == Class Variable ==

  '* リーブフラグ
  Protected LeaveEditByCursorKey As Boolean = FrameworkSettings.MFrameworkSettings.LeaveEditByCursorKey
  '* 入力可能最大バイト数
  Private _MaxLength As Integer = 0
  '* NULL使用不可
  Private _AllowNull As Boolean = True
  '* データ型
  Private _ValueType As Object

  '* 編集状態
  Private _IsEditor As Boolean = False

  ' == Local Variable ==

  Private _value_flg As Boolean = False

  ' //========================================================================================
  ' //     method implements
  ' //========================================================================================
  '* コンストラクタ
  ' ////////////////////////////////////////////////////////////////////////////////////////
  ' 機能：コンストラクタ
  ' 関数種別： SUB
  ' 引数
  '      IN：
  '   OUT：
  ' ////////////////////////////////////////////////////////////////////////////////////////
  Public Sub New(ByVal provider As IInputProvider, ByVal isEditor As Boolean)

		' 入力制御サイズのスキーマ
		_IsEditor = isEditor
    Me.FormattingEnabled = False
    ' _IsEditor is assigned first so the IME mode below is applied only to non-editor instances.
    With provider.Schema.Relation
      _ValueType = .ValueType
      If _IsEditor = False Then
        Me.ImeMode = .ImeMode
      End If
      ' _MaxLength is compared with the character count of Text in _Changed to decide when to
      ' raise the fill events.
      _MaxLength = .Length
      ' When null is not allowed, the _Value setter falls back to the first list item instead of
      ' clearing the text.
      _AllowNull = .ComboAllowNull
    End With

  End Sub

  ''' <summary>
  ''' Takes the cell's font and replaces any IME mode set by the constructor with NoControl.
  ''' </summary>
  Public Sub Initialize(ByVal cinfo As UTable.CField) Implements IEditor.Initialize
		Me.TabStop = False
    Me.Font = cinfo.DynamicSetting.Font
    Me.ImeMode = ImeMode.NoControl

  End Sub

	Public Sub Load(ByVal provider As IInputProvider, ByVal selectTable As DataTable) Implements IInnerControl.Load
		' With no select table the data source is left as it was, so Items may be empty and the
		' _Value setter then finds no match.
		If Not selectTable Is Nothing Then
			Dim provider2 As CComboInputProvider = CType(provider, CComboInputProvider)
			' Both columns must exist in the table returned by GetDataTable, and the _Value setter
			' reads each row's ValueMember column when matching.
			Me.ValueMember = "_VALUE"
			Me.DisplayMember = "_DISP"
			Me.DataSource = provider2.GetDataTable(selectTable)
		End If

	End Sub

  Public Sub ControlValidation(ByVal input As IInput, ByVal causeError As Boolean) Implements IInnerControl.ControlValidation

  End Sub

  ''' <summary>
  ''' NullChar means editing started without a typed key, so the text is left untouched.
  ''' </summary>
  Public Sub EditEnter(ByVal key As Char) Implements IEditor.EditEnter
		If key = ControlChars.NullChar Then Return
		Me.SelectedText = key
		Me.SelectionLength = 1
	End Sub

	Public Sub EditLeave() Implements IEditor.EditLeave
		selectValue()
	End Sub

  Public Function Focusable() As Boolean Implements IInnerControl.Focusable, IEditor.Focusable
    Return True
  End Function

  ''' <summary>
  ''' In editor mode, Left with the caret at the start and no selection, or Right with the caret at
  ''' the end, are reported as non-input keys so they reach ProcessDialogKey and can end editing.
  ''' For example, with Text "AB" and the caret at 2, Right returns False.
  ''' </summary>
  Protected Overrides Function IsInputKey(ByVal keyData As System.Windows.Forms.Keys) As Boolean
    If Me._IsEditor Then
      Select Case keyData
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
		Dim value As Boolean = MyBase.IsInputKey(keyData)
		RaiseEvent IInnerControlIsInputKey(Me, keyData, value)
		Return value
  End Function

  Protected Overrides Function ProcessDialogKey(ByVal keyData As System.Windows.Forms.Keys) As Boolean
    ' Delete clears the value in every mode and is consumed here, so it never reaches the
    ' listeners or the base handler.
    If keyData.Equals(Keys.Delete) Then
      _Value = Nothing
      Return True
    End If
    If Me._IsEditor Then
      Select Case keyData
        Case Keys.Escape
          RaiseEvent EditorLeave(Me, "ESC")
          Return True
        ' With LeaveEditByCursorKey off, Left and Right drop out of the Select and go on to the
        ' listeners and the base handler.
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
        ' Shift combined with Enter or Tab is a separate Keys value, so backward moves are caught
        ' apart from plain Enter and Tab.
        Case Keys.Enter Or Keys.Shift
          RaiseEvent EditorLeave(Me, "ENTER_PREV")
          Return True
        Case Keys.Tab
          RaiseEvent EditorLeave(Me, "TAB")
          Return True
        Case Keys.Tab Or Keys.Shift
          RaiseEvent EditorLeave(Me, "TAB_PREV")
          Return True
      End Select
    End If
		' Other keys are offered to IInnerControlProcessDialogKey listeners first, and the base
		' handler runs only if handled comes back False.
		Dim handled As Boolean = False
		RaiseEvent IInnerControlProcessDialogKey(Me, keyData, handled)
		If handled Then
			Return True
		Else
			Return MyBase.ProcessDialogKey(keyData)
		End If
  End Function

  ''' <summary>
  ''' Value-changed events fire on every text or selection change, including those made by the
  ''' _Value setter; only the fill check below is skipped for those.
  ''' </summary>
  Private Sub _Changed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.TextChanged, Me.SelectedIndexChanged
    RaiseEvent IInnerControlValueChanged(Me)
    RaiseEvent EditorValueChanged(Me)
    If _value_flg Then
      Return
    End If
    If Me.Text Is Nothing Then
      Return
    End If
    ' Fill is raised only while the caret is at the end. For example, with _MaxLength 4, typing a
    ' fourth character after "ABC" raises both fill events.
    If Me.SelectionStart <> Me.Text.Length Then
      Return
    End If
    If Len(Me.Text) = _MaxLength Then
      RaiseEvent IInnerControlFill(Me)
      RaiseEvent EditorFill(Me)
    End If

  End Sub

  ' Leave below

  Private Sub _Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Validating
    ' Runs before listeners see Validating, so typed text has already been matched against the
    ' list.
    selectValue()
		RaiseEvent IInnerControlValidating(Me, e)

  End Sub

	''' <summary>
	''' Acts only when no row is selected. The text is converted to _ValueType and passed to the
	''' setter, which selects the matching row or otherwise clears the text or picks the first item.
	''' A failed conversion sets Nothing, which takes the same fallback. For example, with list
	''' values 1 and 2, null allowed and "3" typed, no row matches and the text is cleared.
	''' </summary>
	Private Sub selectValue()
		Try
			If _Value Is Nothing Then
				_Value = CValue.Regularize(Me.Text, _ValueType)
			End If
		Catch ex As Exception
			_Value = Nothing
		End Try

	End Sub

	''' <summary>
	''' The getter reads SelectedValue, so typed text with no selected row does not count as a
	''' value.
	''' </summary>
	Public Property _Value As Object Implements IInnerControl.Value, IEditor.Value
		Get
			Return NullToNothing(Me.SelectedValue)
		End Get
		Set(ByVal value As Object)
			Try
				' The flag stops _Changed from raising fill events for changes made here; Finally
				' clears it even when Exit Try leaves early or an exception is swallowed.
				_value_flg = True
				For i As Integer = 0 To Me.Items.Count - 1
					' Assumes each item is a DataRowView as bound by Load. Matching uses Equals,
					' so the value must have the column's type; a boxed Integer 1 does not equal a
					' Long 1.
					If CType(Me.Items.Item(i), System.Data.DataRowView).Item(Me.ValueMember).Equals(value) Then
						Me.SelectedIndex = i
						Exit Try
					End If
				Next
				' Reached only when no row matched.
				If _AllowNull = False And Me.Items.Count > 0 Then
					Me.SelectedIndex = 0
				Else
					Me.Text = Nothing
				End If

			Catch ex As Exception
			Finally
				_value_flg = False
			End Try
		End Set
	End Property

  '=========================================
  ' //     Function definition
  ' //========================================
  ' //    nop
  '//========================================
  ' //     Event procedure definition
  ' //========================================
  Private Event EditorValueChanged As IEditor.ValueChangedEventHandler Implements IEditor.ValueChanged
  ''' <summary>
  ''' These events are private and implement interface events, so handlers attach through IEditor,
  ''' IInputEditor or IInnerControl references.
  ''' </summary>
  Private Event EditorFill As IInputEditor.EditorFillEventHandler Implements IInputEditor.EditorFill
  Private Event EditorLeave As IEditor.LeaveEventHandler Implements IEditor.Leave

	Private Event IInnerControlFill As IInnerControl.FillEventHandler Implements IInnerControl.Fill
	Private Event IInnerControlIsInputKey As IInnerControl.IsInputKeyEventHandler Implements IInnerControl.IsInputKey
	Private Event IInnerControlProcessDialogKey As IInnerControl.ProcessDialogKeyEventHandler Implements IInnerControl.ProcessDialogKey

	Private Event IInnerControlValueChanged As IInnerControl.ValueChangedEventHandler Implements IInnerControl.ValueChanged
	Private Event IInnerControlValidating As IInnerControl.ValidatingEventHandler Implements IInnerControl.Validating

  '//========================================
  ' //   Overload Function definition
  ' //========================================
  ' //    nop
  '//========================================
  ' //   Accessor procedure definition
  ' //========================================
  ' //    nop
  Public Sub ApplyStyle(ByVal entry As Hashtable) Implements IInnerControl.ApplyStyle, IEditor.ApplyStyle
    ' "3d" gives Standard, while "flat" and "none" both give Flat. Any other value leaves
    ' FlatStyle unchanged, and an entry with no borderstyle resets it to Standard.
    If Style.MStyle.HasSetting(entry, "borderstyle") Then
      Dim styleValue As Object = entry.Item("borderstyle")
      If styleValue = "3d" Then
        Me.FlatStyle = FlatStyle.Standard
      ElseIf styleValue = "flat" Then
        Me.FlatStyle = FlatStyle.Flat
      ElseIf styleValue = "none" Then
        Me.FlatStyle = FlatStyle.Flat
      End If
    Else
      Me.FlatStyle = FlatStyle.Standard
    End If
    ' An entry without a font falls back to CONTROL_FONT, replacing the font set by Initialize.
    If Style.MStyle.HasSetting(entry, "font") Then
      Me.Font = Style.MStyle.ToFont(CType(entry.Item("font"), Hashtable))
    Else
      Me.Font = Style.MStyle.CONTROL_FONT
    End If
  End Sub

  Public Function _Control() As System.Windows.Forms.Control
    Return Me
  End Function

  ''' <summary>
  ''' The Control member of both interfaces returns this combo box itself.
  ''' </summary>
  Private Function IInnerControl_Control() As System.Windows.Forms.Control Implements IInnerControl.Control, IEditor.Control
    Return _Control()
  End Function

	Public Sub DropDown() Implements IEditor.DropDown
		Me.DroppedDown = True
	End Sub

  Public Sub ExteriorClicked() Implements IInnerControl.ExteriorClicked, IEditor.ExteriorClicked

  End Sub

End Class
