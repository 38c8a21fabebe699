' Wraps a masked text box so it can serve either as an input's inner control or, when constructed
' with isEditor True, as a cell editor. Settings come from the provider's input schema, and Load
' attaches a drop-down list only when no auto-suggest exists. Key handling routes arrow keys at
' the text edges, Esc, Tab and Enter into Leave events that carry a direction string. A flag armed
' at the last mask position lets a typed final character raise the Fill events, and a second flag
' keeps programmatic Value assignments from doing so.
Option Explicit On

Imports teltarix.table
Imports teltarix.common.Style
Imports teltarix.common.FrameworkSettings
Imports System.ComponentModel

Public Class _innerMaskedText
	Inherits UMaskedTextBox
	Implements IInputEditor

	Private Event __Validating As IInnerControl.ValidatingEventHandler Implements IInnerControl.Validating
	Private Event __ValueChanged As IInnerControl.ValueChangedEventHandler Implements IInnerControl.ValueChanged
	Private Event __Fill As IInnerControl.FillEventHandler Implements IInnerControl.Fill
	Private Event __ProcessDialogKey As IInnerControl.ProcessDialogKeyEventHandler Implements IInnerControl.ProcessDialogKey
	Private Event __IsInputKey As IInnerControl.IsInputKeyEventHandler Implements IInnerControl.IsInputKey

	Private Event ___Fill As IInputEditor.EditorFillEventHandler Implements IInputEditor.EditorFill

	Private Event ___Leave As IEditor.LeaveEventHandler Implements IEditor.Leave
	Private Event ___ValueChanged As IEditor.ValueChangedEventHandler Implements IEditor.ValueChanged

	Public WithEvents DropDown As CDropDown = Nothing
	Public WithEvents AutoSuggest As CAutoSuggest = Nothing

	Public DropDownValidateMode As MEnum.EDropDownValidateMode = MEnum.EDropDownValidateMode.CHANGE_VALUE

	Public LeaveEditByCursorKey As Boolean = MFrameworkSettings.LeaveEditByCursorKey

	Private _IsEditor As Boolean = False
	Private _fillFlg As Boolean = False
	Private _value_flg As Boolean = False

	Sub New(ByVal provider As IInputProvider, ByVal isEditor As Boolean)
		' remains MaskedTextBox.Text = String.Empty
		Me.Text = Nothing

		' Editor mode keeps the ImeMode default below and changes how keys are classified and
		' handled.
		Me._IsEditor = isEditor

		Dim inputSch As CInputSchema = provider.Schema().Relation
		Me.Mask = inputSch.Mask
		If Me._IsEditor = False Then
			Me.ImeMode = inputSch.ImeMode
		End If

		Me.DropDownValidateMode = inputSch.DropDownValidateMode
		If inputSch.AutoSuggest Then
			Me.AutoSuggest = New CAutoSuggest(Me, provider.Schema(), provider.TableProvider())
		End If
		inputSch = Nothing

		' Any alignment outside the three cases leaves the default TextAlign in place.
		Select Case provider.HAlign()
			Case MEnum.EHAlign.LEFT
				Me.TextAlign = HorizontalAlignment.Left
			Case MEnum.EHAlign.MIDDLE
				Me.TextAlign = HorizontalAlignment.Center
			Case MEnum.EHAlign.RIGHT
				Me.TextAlign = HorizontalAlignment.Right
			Case Else
		End Select
	End Sub

	''' <summary>
	''' As an editor the control takes no tab stop and shows no border of its own, and it uses the
	''' cell field's font.
	''' </summary>
	Public Sub Initialize(ByVal [field] As UTable.CField) Implements IEditor.Initialize
		Me.TabStop = False
		Me.BorderStyle = Windows.Forms.BorderStyle.None
		Me.Font = [field].DynamicSetting().Font()
	End Sub

	Public Sub Load(ByVal provider As IInputProvider, ByVal selectTable As DataTable) Implements IInnerControl.Load
		' A drop-down is built only when there is a select table and no auto-suggest. It is
		' created once and then reused, with its table and settings refreshed on each Load.
		If selectTable IsNot Nothing AndAlso Me.AutoSuggest Is Nothing Then
			If Me.DropDown Is Nothing Then
				Me.DropDown = New CDropDown(Me, provider.TableProvider())
			End If

			Me.DropDown.SelectTable = selectTable

			Dim inputSch As CInputSchema = provider.Schema().Relation
			Me.DropDown.ValueField = inputSch.FieldName

			Me.DropDown.MakeRecordProviderFromInputSchema(inputSch.Self(), False)
			Me.DropDown.AutoDropDown = inputSch.AutoDropDown
			Me.DropDown.DropDownOnEditing = inputSch.DropDownOnEditing
			Me.DropDown.SelectValueStrict = inputSch.DropDownSelectValueStrict
			inputSch = Nothing
		End If
	End Sub

	''' <summary>
	''' Both arguments are ignored, and validation only regularizes the current value.
	''' </summary>
	Public Sub ControlValidation(ByVal input As IInput, ByVal causeError As Boolean) Implements IInnerControl.ControlValidation
		Me.RegularizeValue()
	End Sub

	Public Sub EditEnter(ByVal key As Char) Implements IEditor.EditEnter
		' Chr(0) means editing began without a typed character, so the text is kept. Otherwise the
		' typed character replaces the text and the caret is placed after it.
		If key <> Chr(0) Then
			Me.Text = key
			Me.SelectionStart = 1
		End If
	End Sub

	Public Sub EditLeave() Implements IEditor.EditLeave

	End Sub

	Public Function Focusable() As Boolean Implements IInnerControl.Focusable, IEditor.Focusable
		Return True
	End Function

	'  キー入力判定処理 
	Protected Overrides Function _IsInputKey(ByVal keyData As Keys, ByVal defaultValue As Boolean) As Boolean
		' In editor mode, arrow keys that would move the caret past the text's edge are reported
		' as non-input keys, so they reach _ProcessDialogKey and can end the edit. These early
		' returns skip the fill flag and the __IsInputKey event.
		If Me._IsEditor Then
			'  エディタ用 
			Select Case keyData
				Case Keys.Up				' 上カーソルキー 
					If Me.Multiline Then
						' Appending vbCr makes IndexOf return the end of the first line even when
						' there is no break. For "ab" & vbCr & "cd" it returns 2, so a caret at 0
						' to 2 counts as being on the first line.
						If Me.SelectionStart <= (Me.Text & vbCr).IndexOf(vbCr) Then
							Return False
						End If
					Else
						Return False
					End If

				Case Keys.Down				' 下カーソルキー 
					If Me.Multiline Then
						' Prepending vbCr shifts every index by one, so LastIndexOf gives the
						' start of the last line. For "ab" & vbCr & "cd" it returns 3, so a caret
						' at 3 or later is on the last line.
						If Me.SelectionStart >= (vbCr & Me.Text).LastIndexOf(vbCr) Then
							Return False
						End If
					Else
						Return False
					End If

				Case Keys.Right				' 右カーソルキー 
					If Me.SelectionLength = 0 And Me.SelectionStart = Me.Text.Length Then
						Return False
					End If

				Case Keys.Left				' 左カーソルキー 
					If Me.SelectionLength = 0 And Me.SelectionStart = 0 Then
						Return False
					End If

			End Select
		End If

		' The flag is armed when the caret sits on the final mask position as a key arrives. With
		' mask "000", a caret at 2 arms it.
		Me._fillFlg = (Me.SelectionStart.Equals(Me.Mask.Length - 1))

		' Handlers receive the default answer, and whatever ret holds after the event is the value
		' returned.
		Dim ret As Boolean = defaultValue

		'  デリゲート呼び出し 
		RaiseEvent __IsInputKey(Me, keyData, ret)

		Return ret
	End Function

	'  コントロールが処理するキーの中で、入力が必要なキーを処理 
	Protected Overrides Function _ProcessDialogKey(ByVal keyData As Keys) As Boolean
		' Esc and both Tab directions always end the edit. Arrow keys end it only when
		' LeaveEditByCursorKey is set, and Enter only when the box is single-line, so a multiline
		' box keeps Enter.
		If Me._IsEditor Then
			'  エディタ用 
			Select Case keyData
				Case Keys.Escape	'  ESC 
					'  デリゲート呼び出し 
					RaiseEvent ___Leave(Me, "ESC")
					Return True

				Case Keys.Up				' 上カーソルキー 
					If LeaveEditByCursorKey Then
						'  デリゲート呼び出し 
						RaiseEvent ___Leave(Me, "UP")
						Return True
					End If

				Case Keys.Down				' 下カーソルキー 
					If LeaveEditByCursorKey Then
						'  デリゲート呼び出し 
						RaiseEvent ___Leave(Me, "DOWN")
						Return True
					End If

				Case Keys.Left				' 左カーソルキー 
					If LeaveEditByCursorKey Then
						'  デリゲート呼び出し 
						RaiseEvent ___Leave(Me, "LEFT")
						Return True
					End If

				Case Keys.Right				' 右カーソルキー 
					If LeaveEditByCursorKey Then
						'  デリゲート呼び出し 
						RaiseEvent ___Leave(Me, "RIGHT")
						Return True
					End If

				Case Keys.Enter				' リターンキー 
					If Not Me.Multiline Then
						RaiseEvent ___Leave(Me, "ENTER")
						Return True
					End If

				' keyData carries modifier bits, so Shift+Enter is matched as a separate value
				' from plain Enter.
				Case Keys.Enter Or Keys.Shift			' シフト+リターンキー 
					If Not Me.Multiline Then
						RaiseEvent ___Leave(Me, "ENTER_PREV")
						Return True
					End If

				Case Keys.Tab	'  Tabキー 
					RaiseEvent ___Leave(Me, "TAB")
					Return True

				Case Keys.Tab Or Keys.Shift		'  Shift+Tabキー 
					RaiseEvent ___Leave(Me, "TAB_PREV")
					Return True
			End Select
		End If

		' Keys not consumed above go to the __ProcessDialogKey handlers, which decide whether the
		' key counts as handled.
		Dim handled As Boolean = False
		'  デリゲート呼び出し 
		RaiseEvent __ProcessDialogKey(Me, keyData, handled)
		If handled Then
			Return True
		Else
			Return False
		End If
	End Function

	Private Sub _Changed(ByVal sender As Object, ByVal e As EventArgs) Handles Me.TextChanged
		'  デリゲート呼び出し 
		RaiseEvent __ValueChanged(Me)
		RaiseEvent ___ValueChanged(Me)

		' Fill fires only for a change caused by typing at the armed position that leaves Value as
		' long as the mask. A value assigned through __Value never fires it.
		If (Not Me._value_flg) AndAlso Me._fillFlg AndAlso Me.Value IsNot Nothing AndAlso Me.Value.Length = Me.Mask.Length Then
			'  デリゲート呼び出し 
			RaiseEvent __Fill(Me)
			RaiseEvent ___Fill(Me)
		End If
		' Clearing the flag after every change means a later change made without a keystroke
		' cannot reuse it.
		Me._fillFlg = False
	End Sub

	Private Sub _Validating(ByVal sender As Object, ByVal e As CancelEventArgs) Handles Me.Validating
		'  デリゲート呼び出し 
		RaiseEvent __Validating(Me, e)
	End Sub

	Property __Value As Object Implements IInnerControl.Value, IEditor.Value
		Get
			Return Me.Value
		End Get
		Set(ByVal value As Object)
			' _value_flg is set for the whole assignment so the TextChanged it triggers skips
			' Fill. Exceptions from the assignment are discarded, and Finally always resets the
			' flag.
			Try
				Me._value_flg = True
				Me.Value = value
			Catch ex As Exception
			Finally
				Me._value_flg = False
			End Try
		End Set
	End Property

	Public Sub ApplyStyle(ByVal entry As Hashtable) Implements IInnerControl.ApplyStyle, IEditor.ApplyStyle
		' An unrecognised borderstyle value leaves the border as it was, while a missing setting
		' restores Fixed3D.
		If MStyle.HasSetting(entry, "borderstyle") Then
			Dim st As Object = entry("borderstyle")
			If st = "3d" Then
				Me.BorderStyle = Windows.Forms.BorderStyle.Fixed3D
			ElseIf st = "flat" Then
				Me.BorderStyle = Windows.Forms.BorderStyle.FixedSingle
			ElseIf st = "none" Then
				Me.BorderStyle = Windows.Forms.BorderStyle.None
			End If
		Else
			Me.BorderStyle = Windows.Forms.BorderStyle.Fixed3D
		End If

		If entry.ContainsKey("font") Then
			Me.Font = MStyle.ToFont(CType(entry("font"), Hashtable))
		Else
			Me.Font = MStyle.CONTROL_FONT
		End If
	End Sub

	Public Function _Control() As Control
		Return Me
	End Function

	Private Function IEditor_Control() As Control Implements IEditor.Control
		Return Me._Control()
	End Function

	Private Function IInnerControl_Control() As Control Implements IInnerControl.Control
		Return Me._Control()
	End Function

	''' <summary>
	''' Does nothing when Load has not created a drop-down.
	''' </summary>
	Public Sub ShowDropDown() Implements IEditor.DropDown
		If Me.DropDown IsNot Nothing Then
			Me.DropDown.DropDown()
		End If
	End Sub

	Public Sub ExteriorClicked() Implements IInnerControl.ExteriorClicked, IEditor.ExteriorClicked

	End Sub
End Class
