' A date entry box built on UDateBox that works either as a standalone inner control or as an
' in-place cell editor, depending on the flag given to the constructor. The constructor copies the
' date settings from the provider's schema and takes the provider's formatter. In editor mode,
' ProcessDialogKey turns Escape, Enter, Tab and, optionally, the arrow keys into EditorLeave
' events with a direction string; other keys go to InnerProcessDialogKey subscribers and then to
' the base class. IsInputKey records whether the caret sits on the last digit, and the user-change
' handler uses that to raise Fill and EditorFill. Values set through _Value raise no Fill.
Imports System.ComponentModel
Imports teltarix.table

<Browsable(False)> Public Class _innerDate
    Inherits UDateBox
    Implements IInputEditor

    '================================================================================
    '- define
    '================================================================================
    ' 次項目移動の設定(TRUE/FALSE)
    Public LeaveEditByCursorKey As Boolean = FrameworkSettings.MFrameworkSettings.LeaveEditByCursorKey
    ' エラー出力(TRUE/FALSE)
    Public CauseDateError As Boolean = False

    '================================================================================
    '- event
    '================================================================================
    ''' <summary>
    ''' バリデータ
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Event InnerValidating As IInnerControl.ValidatingEventHandler Implements IInnerControl.Validating
    Public Event ValueChanged As IInnerControl.ValueChangedEventHandler Implements IInnerControl.ValueChanged
    Public Event Fill As IInnerControl.FillEventHandler Implements IInnerControl.Fill
    Public Event InnerProcessDialogKey As IInnerControl.ProcessDialogKeyEventHandler Implements IInnerControl.ProcessDialogKey
    Public Event InnerIsInputKey As IInnerControl.IsInputKeyEventHandler Implements IInnerControl.IsInputKey
    '2015/11/30 データ入力終了速度向上に伴う処理見直し_15116 Add Start
    Public Event EditorFill As IInputEditor.EditorFillEventHandler Implements IInputEditor.EditorFill
    '2015/11/30 データ入力終了速度向上に伴う処理見直し_15116 Add End
    Public Event EditorLeave As IEditor.LeaveEventHandler Implements IEditor.Leave
    Public Event IEditor_ValueChanged As IEditor.ValueChangedEventHandler Implements IEditor.ValueChanged

    '================================================================================
    '- constructor
    '================================================================================
    Public Sub New(ByVal provider As IInputProvider, ByVal isEditor As Boolean)
        MyBase.New()
        ' Clears any value before the provider settings are applied.
        Me.Value = Nothing
        ' Fixed for the life of the control; IsInputKey and ProcessDialogKey use it to decide
        ' whether keys may end the edit.
        _IsEditor = isEditor
        Me.ImeMode = Windows.Forms.ImeMode.Disable
        Me.AutoComplete = False

        ' 日付プロバイダの情報をフィールド設定に反映
        With provider.Schema().Relation
            ' The schema relation supplies the error, selection-end and lenient-completion
            ' behaviour, so each field can set these itself.
            Me.CauseDateError = .CauseDateError
            Me.CommandSelectionEnd = .DateCommandSelectionEnd
            Me.CompleteLenient = .DateCompleteLenient
        End With
        ' The provider must be a CDateInputProvider; any other IInputProvider makes this cast
        ' throw an InvalidCastException.
        Me.Formatter = DirectCast(provider, CDateInputProvider).Formatter
    End Sub

    '================================================================================
    '- function
    '================================================================================
    ''' <summary>
    ''' 表示されているすべてのコントロール（コンテナコントロールを含む）の初期化
    ''' </summary>
    ''' <param name="field"></param>
    ''' <remarks></remarks>
    Public Sub Initialize(ByVal field As UTable.CField) Implements IEditor.Initialize
        ' When hosted as a cell editor, the box blends into the cell: no tab stop, no border, and
        ' the field's current font.
        Me.TabStop = False
        Me.BorderStyle = Windows.Forms.BorderStyle.None
        Me.Font = field.DynamicSetting.Font
    End Sub

    ''' <summary>
    ''' 子フォームの初期データロード
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Load(ByVal provider As IInputProvider, ByVal selectTable As DataTable) Implements IInnerControl.Load
    End Sub

    ''' <summary>
    ''' 独自コントロールの確定処理
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ControlValidation(ByVal input As IInput, ByVal causeError As Boolean) Implements IInnerControl.ControlValidation
        ' An incomplete date either raises the invalid-date validation error or is cleared to
        ' empty text, so a partial date is never kept silently.
        If Me.Complete = False Then
            If causeError = True And Me.CauseDateError = True Then
                Throw CValidateException.GetControlError(CommonMessage.MCommonMessage.ERR_DATE_INVALID_VALUE, input, Nothing)
            Else
                Me.Text = ""
            End If
        End If
    End Sub

    ''' <summary>
    ''' 編集の開始
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub EditEnter(ByVal key As Char) Implements IEditor.EditEnter
        ' A zero character means editing began without a typed key; then the box is not cleared
        ' and no default text is set.
        If key <> ChrW(0) Then
            Dim tok As UDateBox.CToken = Me.Formatter.DefaultToken

            If tok IsNot Nothing Then
                ' まず初期化
                Me.Clear()

                ' When the token cannot pre-edit with the typed key, the key itself becomes the
                ' token text and the caret moves one past the token's position. Editor subscribers
                ' are then told the value changed.
                If Not tok.PreEdit(Me, key) Then
                    ' 必要な初期化項目が存在しない場合、初期値を設定して続ける。
                    tok.SetText(Me, key)
                    Me.SelectionStart = tok.GetPosition(Me) + 1
                    RaiseEvent IEditor_ValueChanged(Me)
                End If
            End If

            ' メッセージの設定
            SetDefaultText()
        End If
    End Sub

    '2014/03/10 データ削除処理とデータ検索処理に伴う処理見直し_14102 Add Start
    Private Sub _innerDate_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.TextChanged
    End Sub
    '2014/03/10 データ削除処理とデータ検索処理に伴う処理見直し_14102 Add End

    ''' <summary>
    ''' 編集の終了
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub EditLeave() Implements IEditor.EditLeave
    End Sub

    ''' <summary>
    ''' フォーカス可能かどうか
    ''' </summary>
    ''' <remarks></remarks>
    Public Function Focusable() As Boolean Implements IInnerControl.Focusable, IEditor.Focusable
        ' The box can always take focus, in both roles.
        Return True
    End Function

#Region "Override"

    ''' <summary>
    ''' カーソルキー入力がカーソル移動なのかリスト制御なのか制御する
    ''' </summary>
    ''' <param name="keyData"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function IsInputKey(ByVal keyData As System.Windows.Forms.Keys) As Boolean
        ' In editor mode, Up and Down are never input keys, so they reach ProcessDialogKey. Left
        ' and Right do the same only at the text edges with nothing selected. For example, with
        ' caret 0 and no selection, Left leaves the edit.
        If _IsEditor Then
            Select Case keyData
                Case Windows.Forms.Keys.Up
                    Return False
                Case Windows.Forms.Keys.Down
                    Return False
                Case Windows.Forms.Keys.Left
                    If Me.SelectionLength = 0 And Me.SelectionStart = 0 Then Return False
                Case Windows.Forms.Keys.Right
                    ' Mask.Length is treated as the position after the last character.
                    If Me.SelectionLength = 0 And Me.SelectionStart = Me.Mask.Length Then Return False
            End Select
        End If
        Select Case keyData
            Case Windows.Forms.Keys.Up, Windows.Forms.Keys.Down
            Case Else
                ' Records whether this keystroke is being typed into the final digit position. For
                ' mask "0000/00/00", lastCursorPos returns 10, so the flag is True only when the
                ' caret is at 9. A mask with no "0" gives -1, so the flag is never True.
                Me._fillFlg = Me.SelectionStart.Equals(lastCursorPos() - 1)
        End Select

        ' The base decision goes to InnerIsInputKey subscribers and is then returned.
        Dim result As Boolean = MyBase.IsInputKey(keyData)

        RaiseEvent InnerIsInputKey(Me, keyData, result)
        Return result
    End Function

    ''' <summary>
    ''' エスケープや[方向],Enter,Tab処理時のLeaveイベント
    ''' </summary>
    ''' <param name="keyData"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function ProcessDialogKey(ByVal keyData As System.Windows.Forms.Keys) As Boolean
        ' Escape, Enter, Shift+Enter, Tab and Shift+Tab always end the edit. Arrows end it only
        ' when LeaveEditByCursorKey is True; otherwise they fall through to the subscriber and
        ' base handling below.
        If _IsEditor Then
            Select Case keyData
                Case Windows.Forms.Keys.Escape
                    RaiseEvent EditorLeave(Me, "ESC")
                    Return True
                Case Windows.Forms.Keys.Up
                    If Me.LeaveEditByCursorKey Then
                        RaiseEvent EditorLeave(Me, "UP")
                        Return True
                    End If
                Case Windows.Forms.Keys.Down
                    If Me.LeaveEditByCursorKey Then
                        RaiseEvent EditorLeave(Me, "DOWN")
                        Return True
                    End If
                Case Windows.Forms.Keys.Left
                    If Me.LeaveEditByCursorKey Then
                        RaiseEvent EditorLeave(Me, "LEFT")
                        Return True
                    End If
                Case Windows.Forms.Keys.Right
                    If Me.LeaveEditByCursorKey Then
                        RaiseEvent EditorLeave(Me, "RIGHT")
                        Return True
                    End If
                Case Windows.Forms.Keys.Enter
                    RaiseEvent EditorLeave(Me, "ENTER")
                    Return True
                ' Matches only the exact Shift+Enter combination, and it is reported as a move to
                ' the previous cell.
                Case Windows.Forms.Keys.Shift Or Windows.Forms.Keys.Enter
                    RaiseEvent EditorLeave(Me, "ENTER_PREV")
                    Return True
                Case Windows.Forms.Keys.Tab
                    RaiseEvent EditorLeave(Me, "TAB")
                    Return True
                Case Windows.Forms.Keys.Shift Or Windows.Forms.Keys.Tab
                    RaiseEvent EditorLeave(Me, "TAB_PREV")
                    Return True
            End Select
        End If

        ' ハンドルされないイベントが指定された場合
        Dim handled As Boolean = False
        ' handled is read back after the event. If it is True the key counts as consumed and the
        ' base class never sees it.
        RaiseEvent InnerProcessDialogKey(Me, keyData, handled)

        If handled Then
            Return True
        Else
            Return MyBase.ProcessDialogKey(keyData)
        End If
    End Function
#End Region

#Region "UserValueChanged"

    ''' <summary>
    ''' Runs only for user edits reported by UDateBox. Both change events fire on every call. Fill
    ''' fires only when the key landed on the final digit, the change did not come from the _Value
    ''' setter, and a value now exists.
    ''' </summary>
    Private Sub _Changed(ByVal sender As Object) Handles MyBase.UserValueChanged
        RaiseEvent ValueChanged(Me)
        RaiseEvent IEditor_ValueChanged(Me)
        If Not _value_flg AndAlso _fillFlg AndAlso (Not Me.Value Is Nothing) Then
            RaiseEvent Fill(Me)
            '2015/11/30 データ入力終了速度向上に伴う処理見直し_15116 Add Start
            RaiseEvent EditorFill(Me)
            '2015/11/30 データ入力終了速度向上に伴う処理見直し_15116 Add End
        End If
        ' Reset on every change, so each later Fill needs a new keystroke recorded by IsInputKey.
        _fillFlg = False
    End Sub

#End Region

#Region "function"
    ''' <summary>
    ''' Scans the mask backwards for the last "0" placeholder and returns its index plus one, or 0
    ''' when the mask has none.
    ''' </summary>
    Private Function lastCursorPos() As Integer
        Dim last As Integer = Me.Mask.Length() - 1
        While last >= 0 AndAlso Not Me.Mask.Substring(last, 1).Equals("0")
            last -= 1
        End While
        Return last + 1
    End Function

#End Region

#Region "Override"
    ''' <summary>
    ''' 入力チェック
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e">キャンセルフラグにより確定を止めることが出来る</param>
    ''' <remarks></remarks>
    Private Sub _Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Validating
        ' Subscribers can set e.Cancel to stop the value from being committed and keep focus here.
        RaiseEvent InnerValidating(Me, e)
    End Sub

#End Region

#Region "参照"

    ''' <summary>
    ''' Set by the constructor and visible within the assembly.
    ''' </summary>
    Friend _IsEditor As Boolean = False
    ''' <summary>
    ''' Written by IsInputKey and cleared after each user value change.
    ''' </summary>
    Private _fillFlg As Boolean = False
    ''' <summary>
    ''' True only while the _Value setter runs, so programmatic assignments never trigger Fill.
    ''' </summary>
    Private _value_flg As Boolean = False

    ''' <summary>
    ''' データプロパティ設定の場合とコントロールプロパティ設定の場合の両方を有効にする
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Property _Value() As Object Implements IEditor.Value, IInnerControl.Value
        Get
            Return Me.Value
        End Get
        Set(ByVal value As Object)
            ' Any exception from the assignment is discarded, so callers get no error. Finally
            ' still clears the flag, so a failed set cannot block later Fill events.
            Try
                _value_flg = True
                Me.Value = value
            Catch ex As Exception
            Finally
                _value_flg = False
            End Try
        End Set
    End Property

    Public Sub ApplyStyle(ByVal entry As Hashtable) Implements IInnerControl.ApplyStyle, IEditor.ApplyStyle
        ' A missing borderstyle entry means Fixed3D; an unknown value leaves the current border as
        ' it is. A missing font entry falls back to the common control font.
        If Style.MStyle.HasSetting(entry, "borderstyle") Then
            Dim style As Object = entry.Item("borderstyle")
            Select Case style
                Case "3d"
                    Me.BorderStyle = Windows.Forms.BorderStyle.Fixed3D
                Case "flat"
                    Me.BorderStyle = Windows.Forms.BorderStyle.FixedSingle
                Case "none"
                    Me.BorderStyle = Windows.Forms.BorderStyle.None
            End Select
        Else
            Me.BorderStyle = Windows.Forms.BorderStyle.Fixed3D
        End If
        ' font
        If entry.ContainsKey("font") Then
            Me.Font = Style.MStyle.ToFont(DirectCast(entry.Item("font"), Hashtable))
        Else
            Me.Font = Style.MStyle.CONTROL_FONT
        End If
    End Sub

    ''' <summary>
    ''' The box is its own hosted control for both interfaces.
    ''' </summary>
    Public Function _Control() As Windows.Forms.Control Implements IEditor.Control, IInnerControl.Control
        Return Me
    End Function

#End Region

#Region "UDateBox"

    ''' <summary>
    ''' DropdownボタンClick時に呼べない事現象への対応
    ''' </summary>
    ''' <remarks></remarks>
    Public Overloads Sub DropDown() Implements IEditor.DropDown
        ' The calendar form must exist before it is configured, and both steps come before the
        ' base drop-down opens it.
        Me.CreateCalendarForm()
        Me.CalendarForm.SetCloseBeforeCallProperty()
        MyBase.DropDown()
    End Sub

    '2014/08/19 登録処理不良に伴う応急処理 Add Start
    ''' <summary>
    ''' カレンダーフォームを閉じる処理（スーパークラスの影響を受けないのでここで独自に制御）
    ''' </summary>
    ''' <remarks></remarks>
    Public Overloads Sub ExteriorClicked() Implements IInnerControl.ExteriorClicked, IEditor.ExteriorClicked
        ' Closes the calendar only if one was created; without a calendar, an outside click does
        ' nothing.
        If (Me.CalendarForm IsNot Nothing) Then
            Me.CalendarForm.SafeClose()
        End If
    End Sub
    '2014/08/19 登録処理不良に伴う応急処理 Add End

#End Region

End Class
