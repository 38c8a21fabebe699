''' <summary>
''' A rich combo box that serves as either a standalone inner input control or an in-place table
''' cell editor, and passes URichComboBox behaviour on through the IInnerControl, IInputEditor and
''' Table.IEditor events. The constructor copies combo settings from the provider's schema relation.
''' Load then binds the select table, display fields, value field and key fields to the drop-down.
''' The base ValueChanged, TextChanged and Validating events are re-raised as interface events, and
''' the _Value setter holds _value_flg so that assigning a value in code raises no Fill. In editor
''' mode, navigation keys raise Leave with a string code; other keys go to IsInputKey and
''' ProcessDialogKey listeners.
''' </summary>
<System.ComponentModel.Browsable(False)> _
Public Class _innerRichCombo
    Inherits URichComboBox
    Implements IInnerControl
    Implements IInputEditor
    Implements Table.IEditor

    ''' <summary>
    ''' These events are Private but bound to interface events, so subscribers reach them only
    ''' through the interfaces; the handlers and overrides below raise them.
    ''' </summary>
    Private Event __ValueChanged As IInnerControl.ValueChangedEventHandler _
        Implements IInnerControl.ValueChanged

    Private Event __Fill As IInnerControl.FillEventHandler _
        Implements IInnerControl.Fill
    Private Event __ProcessDialogKey As IInnerControl.ProcessDialogKeyEventHandler _
        Implements IInnerControl.ProcessDialogKey
    Private Event __IsInputKey As IInnerControl.IsInputKeyEventHandler _
        Implements IInnerControl.IsInputKey

    Private Event __Validating As IInnerControl.ValidatingEventHandler _
      Implements IInnerControl.Validating

    ''' <summary>
    ''' The IInputEditor and Table.IEditor events are raised next to their IInnerControl
    ''' counterparts, so Fill and ValueChanged each notify both sets of subscribers.
    ''' </summary>
    Private Event ___Fill As IInputEditor.EditorFillEventHandler Implements IInputEditor.EditorFill
    Private Event ___Leave As Table.IEditor.LeaveEventHandler Implements Table.IEditor.Leave
    Private Event ___ValueChanged As Table.IEditor.ValueChangedEventHandler Implements Table.IEditor.ValueChanged
#Region "メンバ"
    ''' <summary>
    ''' Holds the schema Length; _Changed compares the text length with it to decide when to raise
    ''' Fill.
    ''' </summary>
    Public MaxLength2 As Integer
    ''' <summary>
    ''' The constructor overwrites this default from the schema; DropDownDecide reads it to decide
    ''' whether a drop-down choice triggers validation.
    ''' </summary>
    Public DropDownValidateMode As MEnum.EDropDownValidateMode = MEnum.EDropDownValidateMode.CHANGE_VALUE
    ''' <summary>
    ''' ControlValidation throws only when this and the caller's causeError are both True; otherwise
    ''' it falls back to SelectDefaultValue.
    ''' </summary>
    Public CauseComboError As Boolean = False

    ''' <summary>
    ''' In editor mode, Left and Right leave the cell only when this is True; when it is False they
    ''' fall through to the ProcessDialogKey listeners.
    ''' </summary>
    Public LeaveEditByCursorKey As Boolean = FrameworkSettings.LeaveEditByCursorKey

    ''' <summary>
    ''' Set once in the constructor; it enables the editor-only key handling and stops the schema
    ''' ImeMode from being applied.
    ''' </summary>
    Private _IsEditor As Boolean = False

#End Region

#Region "constructor"
    Public Sub New(ByVal provider As IInputProvider, ByVal tableProvider As ITableProvider, _
        ByVal isEditor As Boolean)

        MyBase.New(tableProvider)

        Me.AutoSelectValue = False

        Me._IsEditor = isEditor

        With provider.Schema().Relation

            MyBase.DropDown.AutoDropDown = .AutoDropDown
            MyBase.DropDown.DropDownOnEditing = .DropDownOnEditing

            MyBase.DropDown.SelectValueStrict = .DropDownSelectValueStrict

            Me.SplitString = .ComboSplitString

            If Not Me._IsEditor Then
                Me.ImeMode = .ImeMode
            End If
            Me.MaxLength2 = .Length
            Me.DropDownValidateMode = .DropDownValidateMode
            Me.CauseComboError = .CauseComboError

        End With

    End Sub
#End Region

#Region "初期化 [INITIALIZE]"
    Sub Initialize(ByVal field As Table.UTable.CField) _
     Implements Table.IEditor.Initialize

        'コントロールとしてのフォーカスは取得しない
        Me.TabStop = False
        Me.BorderStyle = BorderStyle.None

        Me.Font = field.DynamicSetting().Font()

    End Sub
    ''' <summary>
    ''' [I/F  IInnerControl]
    ''' </summary>
    Function Focusable() As Boolean _
        Implements IInnerControl.Focusable, Table.IEditor.Focusable
        Return True
    End Function
#End Region

#Region "初期データロード [LOAD]"
    ''' <summary>
    ''' Does nothing for a Nothing selectTable; the DirectCast needs provider to be a
    ''' CRichComboInputProvider, otherwise it throws InvalidCastException.
    ''' </summary>
    Sub Load(ByVal provider As IInputProvider, ByVal selectTable As DataTable) _
          Implements IInnerControl.Load
        If selectTable Is Nothing Then Exit Sub


        MyBase.DropDown.SelectTable = selectTable

        With DirectCast(provider, CRichComboInputProvider)
            Me.DisplayFields = .DisplayFields
            Me.DisplayProviders = .DisplayProviders
        End With

        With provider.Schema.Relation

            MyBase.DropDown.ValueField = .FieldName

            '----------------------------------------------------
            'コンボリストフィールドの設定
            '*この処理の前に下記メンバを必ず設定しておくこと
            '
            '----------------------------------------------------
            MyBase.DropDown.MakeRecordProviderFromInputSchema(.Self, True)

            MyBase.DropDown.AllowNull = .ComboAllowNull
            MyBase.DropDown.NullItem = .ComboNullItem

            ' An explicit ComboKeyFields list wins; only without one are the keys built from
            ' ComboKeyRule.
            If Not .ComboKeyFields Is Nothing Then

                MyBase.DropDown.KeyFields = .ComboKeyFields

            Else

                MyBase.DropDown.KeyFields = New List(Of String)

                If Not .DropDownFields Is Nothing AndAlso _
                    .DropDownFields.Count > 0 Then

                    ' Only the first drop-down field is used. For example, with FieldName "CODE"
                    ' and first drop-down field "NAME", VALUE_DROPDOWN gives [CODE, NAME],
                    ' DROPDOWN gives [NAME], DROPDOWN_VALUE gives [NAME, CODE] and any other rule
                    ' gives [CODE].
                    Select Case .ComboKeyRule

                        Case MEnum.EComboKeyRule.VALUE_DROPDOWN
                            MyBase.DropDown.KeyFields.Add(.FieldName)
                            MyBase.DropDown.KeyFields.Add(.DropDownFields(0).FieldName)

                        Case MEnum.EComboKeyRule.DROPDOWN
                            MyBase.DropDown.KeyFields.Add(.DropDownFields(0).FieldName)

                        Case MEnum.EComboKeyRule.DROPDOWN_VALUE
                            MyBase.DropDown.KeyFields.Add(.DropDownFields(0).FieldName)
                            MyBase.DropDown.KeyFields.Add(.FieldName)

                        Case Else
                            MyBase.DropDown.KeyFields.Add(.FieldName)

                    End Select

                Else
                    ' With no drop-down fields the key is the value field alone, whatever
                    ' ComboKeyRule says.
                    MyBase.DropDown.KeyFields.Add(.FieldName)

                End If

            End If

        End With


    End Sub
#End Region

    Public Sub ControlValidation(ByVal input As IInput, ByVal causeError As Boolean) _
        Implements IInnerControl.ControlValidation

        ' A False result from SelectValue counts as an invalid entry; the error carries the input
        ' so the caller can point at the failing field.
        If Not Me.SelectValue Then
            If causeError And Me.CauseComboError Then
                Throw CValidateException.GetControlError _
                    (CommonMessage.ERR_COMBO_INVALID_VALUE, _
                        input, Nothing)
            Else
                SelectDefaultValue()
            End If
        End If
    End Sub


    ''' <summary>
    ''' [I/F  IInputEditor]</summary>
    Sub EditEnter(ByVal key As Char) _
        Implements IInputEditor.EditEnter

        ' A Char compared with Nothing tests for ChrW(0), so entering the editor without a typed
        ' key leaves the text untouched.
        If key <> Nothing Then
            Me.SelectedText = key
            Me.SelectionLength = 1
        End If
    End Sub
    Public Sub EditLeave() Implements IInputEditor.EditLeave

    End Sub

    Protected Overrides Function _IsInputKey(ByVal keyData As System.Windows.Forms.Keys, ByVal defaultValue As Boolean) As Boolean

        ' For Left with the caret at 0, or Right with the caret at the end (for example, "abc"
        ' with the caret at 3), this returns False when nothing is selected, so the key is handed
        ' to _ProcessDialogKey, where it may leave the cell.
        If Me._IsEditor Then

            'エディター用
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

        ' The listeners get the default in isInput, and the value it holds after the event is
        ' returned, so a handler that takes it by reference can override it.
        Dim isInput As Boolean = defaultValue

        RaiseEvent __IsInputKey(Me, keyData, isInput)

        Return isInput


    End Function

    Protected Overrides Function _ProcessDialogKey(ByVal keyData As System.Windows.Forms.Keys) As Boolean

        ' Delete clears the value through the _Value setter, so no Fill is raised, and the key is
        ' consumed in both modes.
        If keyData = Keys.Delete Then
            'デリートキー
            Me._Value = Nothing

            Return True
        End If

        Dim value As Boolean
        If Me._IsEditor Then

            ' Shift combinations match only the exact keyData, so Shift+Enter gives "ENTER_PREV"
            ' and Shift+Tab gives "TAB_PREV"; the code string tells the table which way to move.
            Select Case keyData
                Case Keys.Escape
                    RaiseEvent ___Leave(Me, "ESC")
                    Return True

                Case Keys.Left
                    If LeaveEditByCursorKey Then
                        RaiseEvent ___Leave(Me, "LEFT")
                        Return True
                    End If

                Case Keys.Right
                    If LeaveEditByCursorKey Then
                        RaiseEvent ___Leave(Me, "RIGHT")
                        Return True
                    End If

                Case Keys.Enter
                    RaiseEvent ___Leave(Me, "ENTER")
                    Return True

                Case Keys.Enter Or Keys.Shift
                    RaiseEvent ___Leave(Me, "ENTER_PREV")
                    Return True

                Case Keys.Tab
                    RaiseEvent ___Leave(Me, "TAB")
                    Return True

                Case Keys.Tab Or Keys.Shift
                    RaiseEvent ___Leave(Me, "TAB_PREV")
                    Return True
            End Select

        End If

        ' Keys not consumed above go to ProcessDialogKey listeners, and a True from them consumes
        ' the key.
        value = False
        RaiseEvent __ProcessDialogKey(Me, keyData, value)

        If value Then
            Return True
        End If

        Return False


    End Function

    ''' <summary>
    ''' True only while the _Value setter runs, which keeps _Changed from raising Fill for text set
    ''' from code.
    ''' </summary>
    Private _value_flg As Boolean = False


    Private Sub _ValueChanged(ByVal sender As Object) Handles Me.ValueChanged
        RaiseEvent __ValueChanged(Me)
        RaiseEvent ___ValueChanged(Me)

    End Sub


    Private Sub _Changed(ByVal sender As Object, ByVal e As EventArgs) _
        Handles Me.TextChanged

        If _value_flg Then Exit Sub

        ' Fill is raised when the caret is at the end and the character count reaches MaxLength2;
        ' for example, with MaxLength2 = 4, typing the fourth character at the end raises both
        ' Fill events.
        If Me.Text IsNot Nothing AndAlso _
            Me.SelectionStart = Me.Text.Length AndAlso _
            Len(Me.Text) = Me.MaxLength2 Then

            '全角文字数分入力されエディット位置が最後の場合
            RaiseEvent __Fill(Me)
            RaiseEvent ___Fill(Me)

        End If

    End Sub
    Private Sub _Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Validating
        RaiseEvent __Validating(Me, e)

    End Sub

    ''' <summary>
    ''' [I/F  IInnerControl]
    ''' </summary>
    Public Property _Value() As Object _
        Implements IInnerControl.Value, Table.IEditor.Value
        Get
            Return Me.Value
        End Get
        Set(ByVal v As Object)
            ' Exceptions from assigning Value are swallowed, and Finally resets _value_flg so
            ' later typing can still raise Fill.
            Try
                _value_flg = True
                Me.Value = v
            Catch ex As Exception
                '例外が発生した場合何もしない

            Finally
                _value_flg = False
            End Try
        End Set
    End Property

#Region "ロストフォーカス/バリデート"
    Protected Overrides Sub DropDownDecide(ByVal v As Object, ByVal decide As Boolean)
        MyBase.DropDownDecide(v, decide)

        Dim cause_error As Boolean = False
        ' CHANGE_VALUE validates on every drop-down decision, DECIDE only when decide is True, and
        ' any other mode never does; the Cancel flag of the new CancelEventArgs is not read
        ' afterwards.
        Select Case DropDownValidateMode

            Case MEnum.EDropDownValidateMode.CHANGE_VALUE
                cause_error = True

            Case MEnum.EDropDownValidateMode.DECIDE
                cause_error = decide

        End Select

        If cause_error Then
            Me.OnValidating(New System.ComponentModel.CancelEventArgs)
        End If

    End Sub
#End Region

    Public Sub ApplyStyle(ByVal entry As Hashtable) _
        Implements IInnerControl.ApplyStyle, Table.IEditor.ApplyStyle


        ' Only "3d", "flat" and "none" are recognised, and any other value leaves the border
        ' unchanged; a missing key resets the border to Fixed3D.
        If Style.MStyle.HasSetting(entry, "borderstyle") Then

            Dim v As Object = entry("borderstyle")
            If v = "3d" Then
                Me.BorderStyle = BorderStyle.Fixed3D

            ElseIf v = "flat" Then
                Me.BorderStyle = BorderStyle.FixedSingle

            ElseIf v = "none" Then
                Me.BorderStyle = BorderStyle.None

            End If
        Else
            'デフォルト
            'URichComboBoxがBorderStyle.FixedSingleのため
            Me.BorderStyle = BorderStyle.Fixed3D
        End If

        ' Without a font entry the font resets to CONTROL_FONT, so applying a style again drops a
        ' font set by an earlier style.
        If entry.ContainsKey("font") Then
            Me.Font = Style.MStyle.ToFont(CType(entry("font"), Hashtable))
        Else
            Me.Font = Style.MStyle.CONTROL_FONT
        End If

    End Sub

    Public Function _Control() As Control _
        Implements Table.IEditor.Control, IInnerControl.Control
        Return Me
    End Function

    ''' <summary>
    ''' Shadows hides the inherited DropDown member behind this method, while MyBase.DropDown still
    ''' reaches the base object.
    ''' </summary>
    Public Shadows Sub DropDown() Implements Table.IEditor.DropDown
        If MyBase.DropDown Is Nothing Then Exit Sub

        MyBase.DropDown.DropDown()
    End Sub
    Public Sub ExteriorClicked() _
        Implements IInnerControl.ExteriorClicked, Table.IEditor.ExteriorClicked
        If MyBase.DropDown Is Nothing Then Exit Sub

        ' A click outside the control closes an open drop-down, passing False to DropDownClose.
        MyBase.DropDown.DropDownClose(False)
    End Sub

End Class
