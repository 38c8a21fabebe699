' Text-box input controls for a forms framework, plus tab styling, validation exceptions and
' shared settings. UTextBox turns TextChanged into a cancellable TextChanging followed by
' TextCommitted, and exposes itself to a drop-down through IDropDownAttachable. URichComboBox
' builds on it: Text shows formatted columns of a row from DropDown.SelectTable, while Value holds
' that row's ValueField. Flags such as _changed, _ignoreCommitted, _dropDownDecide and
' _dropDownSetFocus stop text the code sets itself from being handled as a user edit.
' UTabControlBase brings a page to front when a selectable child gains focus, and applies MStyle
' entries once the top-level UForm is initialized. MFrameworkSettings holds process-wide defaults;
' DropDownButtonWidth sizes the drop-down button here.
Imports System.Data.Common
Imports System.ComponentModel
Imports teltarix.table
Imports teltarix.common.Cast
Imports teltarix.common.Style
Imports teltarix.common.FrameworkSettings
Imports teltarix.common.SCM

''' <summary>
''' Combo-like text box whose selected key lives in _selectedValue, apart from the displayed text;
''' ValueChanged fires when that key changes or when the user commits new text.
''' </summary>
Public Class URichComboBox : Inherits UTextBox

    ''' <summary>
    ''' Built in the constructor with this control and the table provider; it supplies SelectTable,
    ''' ValueField, AllowNull and FindIndex used throughout this class.
    ''' </summary>
    Public DropDown As CDropDown
    Public Event ValueChanged(sender As Object)

    Public Sub New(tableProvider As ITableProvider)
        DropDown = New CDropDown(Me, tableProvider)
    End Sub

    Private _selectedValue As Object = Nothing
    ''' <summary>
    ''' True while the Value setter writes display text, so the TextCommitted handler does not wipe
    ''' the selection that is being made.
    ''' </summary>
    Private _ignoreCommitted As Boolean = False

    Public Overrides Property Value() As Object
        Get
            Return _selectedValue
        End Get
        Set(e As Object)
            ' Setting looks up the row whose ValueField matches; if one is found, Text becomes its
            ' display string and the key becomes its column value, otherwise both are cleared.
            ' FindDataRow falls back to row 0 when AllowNull is False, so setting Nothing on a
            ' non-empty table selects the first row.
            If DropDown.SelectTable IsNot Nothing AndAlso DropDown.ValueField IsNot Nothing Then
                Dim dr = FindDataRow(e, DropDown.SelectTable, DropDown.ValueField, DropDown.AllowNull)
                If dr IsNot Nothing Then
                    Dim fields As List(Of String) = DisplayFields
                    ' Without DisplayFields the text is just the key column, for example "001".
                    If fields Is Nothing Then
                        fields = New List(Of String) From {DropDown.ValueField}
                    End If
                    Try
                        _ignoreCommitted = True
                        ' MyBase.Value sets Text, which raises TextChanged and then TextCommitted;
                        ' without the flag the handler would reset _selectedValue and raise
                        ' ValueChanged.
                        MyBase.Value = DisplayString(dr, fields, DisplayProviders, SplitString)
                    Finally
                        _ignoreCommitted = False
                    End Try

                    ' The key is stored after the text, so ValueChanged subscribers already see
                    ' the matching Text.
                    _setValue(NullToNothing(dr(DropDown.ValueField)))

                    Return
                End If
            End If
            _setValue(Nothing)
            Try
                _ignoreCommitted = True
                MyBase.Value = Nothing
            Finally
                _ignoreCommitted = False
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Raises ValueChanged only when the stored key really changes: Nothing to Nothing and equal
    ''' values stay silent. The test uses bk.Equals(v), so a boxed Integer 1 and a boxed Long 1
    ''' count as different.
    ''' </summary>
    Private Sub _setValue(v As Object)
        Dim bk As Object = _selectedValue
        _selectedValue = v
        If bk Is Nothing Then
            If v IsNot Nothing Then
                RaiseEvent ValueChanged(Me)
            End If
        Else
            If Not bk.Equals(v) Then
                RaiseEvent ValueChanged(Me)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The drop-down is keyed by the displayed text, not by _selectedValue.
    ''' </summary>
    Protected Overrides Function DropDownKeyValue() As Object
        Return MyBase.Value
    End Function

    ''' <summary>
    ''' Linear scan using Visual Basic's late-bound = against the column after NullToNothing; with
    ''' duplicate keys the first match wins. When value is Nothing or unmatched, the result is the
    ''' first row, unless allowNull is True or the table is empty, in which case it is Nothing.
    ''' </summary>
    Public Shared Function FindDataRow(value As Object, selectTable As DataTable, valueField As String, allowNull As Boolean) As DataRow
        If selectTable IsNot Nothing Then
            If value IsNot Nothing Then
                For Each r As DataRow In selectTable.Rows
                    If value = NullToNothing(r(valueField)) Then
                        Return r
                    End If
                Next
            End If
            If Not allowNull AndAlso selectTable.Rows.Count > 0 Then
                Return selectTable.Rows(0)
            End If
        End If
        Return Nothing
    End Function

    Public SplitString As String = " "
    ''' <summary>
    ''' Nothing means only ValueField is shown.
    ''' </summary>
    Public DisplayFields As List(Of String) = Nothing
    ''' <summary>
    ''' Per-column formatters keyed by field name; columns without an entry are appended as their
    ''' raw value.
    ''' </summary>
    Public DisplayProviders As Dictionary(Of String, IInputProvider) = Nothing

    ''' <summary>
    ''' Appends each field in list order, passing DBNull through NullToNothing first and formatting
    ''' it with the registered provider when there is one.
    ''' </summary>
    Public Shared Function DisplayString(row As DataRow, displayFields As List(Of String), displayProviders As Dictionary(Of String, IInputProvider), splitString As String) As String
        Dim result As String = ""
        ' The separator goes between fields only. For fields CODE and NAME with " ", the result
        ' is "001 Apple".
        Dim needsSeparator As Boolean = False
        For Each key As String In displayFields
            If needsSeparator Then
                result &= splitString
            End If
            If displayProviders IsNot Nothing AndAlso displayProviders.ContainsKey(key) Then
                result &= displayProviders(key).FormatValue(NullToNothing(row(key)), Nothing)
            Else
                result &= NullToNothing(row(key))
            End If
            needsSeparator = True
        Next
        Return result
    End Function

    ''' <summary>
    ''' Any committed text change not made by the Value setter drops the selection. The key is
    ''' cleared and ValueChanged is raised even if the key was already Nothing, so SelectValue must
    ''' later resolve the text back to a row.
    ''' </summary>
    Private Sub URichComboBox_TextCommitted(sender As TextBox) Handles Me.TextCommitted
        If Not _ignoreCommitted Then
            _selectedValue = Nothing
            RaiseEvent ValueChanged(Me)
        End If
    End Sub

    Public AutoSelectValue As Boolean = True

    ''' <summary>
    ''' When AutoSelectValue is on, typed text that cannot be matched to a row is replaced by the
    ''' default selection.
    ''' </summary>
    Private Sub URichComboBox_Validating(sender As Object, e As CancelEventArgs) Handles Me.Validating
        If AutoSelectValue AndAlso Not SelectValue() Then
            SelectDefaultValue()
        End If
    End Sub

    ''' <summary>
    ''' Acts only when no key is selected and RunTimeMode is on (And evaluates both operands). It
    ''' returns True when nothing needs resolving, and otherwise maps the text to a row through
    ''' DropDown.FindIndex and assigns that row's key, which also rewrites the text. It returns
    ''' False only when FindIndex gives -1. An index past the row count returns True without
    ''' selecting anything.
    ''' </summary>
    Public Function SelectValue() As Boolean

        If Value Is Nothing And RunTimeMode Then
            ' For example, with AllowNull set and an empty Text the method returns True and
            ' changes nothing.
            If DropDown.AllowNull OrElse DropDown.SelectTable Is Nothing OrElse DropDown.SelectTable.Rows.Count = 0 Then
                If String.IsNullOrEmpty(Text) Then
                    Return True
                End If
            End If
            Dim index As Integer = DropDown.FindIndex()
            If index <> -1 Then
                If DropDown.SelectTable.Rows.Count > index Then
                    Value = NullToNothing(DropDown.SelectTable.Rows(index)(DropDown.ValueField))
                End If
            Else
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Nothing when null is allowed; otherwise the first row's key, or Nothing when the table is
    ''' missing or empty.
    ''' </summary>
    Public Sub SelectDefaultValue()
        If DropDown.AllowNull Then
            Value = Nothing
        Else
            If (DropDown.SelectTable IsNot Nothing) AndAlso _
               (DropDown.SelectTable.Rows.Count > 0) Then
                Value = NullToNothing(DropDown.SelectTable.Rows(0)(DropDown.ValueField))
            Else
                Value = Nothing
            End If
        End If
    End Sub

End Class

Partial Public Class UTabControlBase : Inherits TabControl : Implements ILoadable, IDynamicStyle

    ''' <summary>
    ''' Hooks Enter on every ISelectable control nested anywhere in each page, so focusing one by
    ''' keyboard or code shows its page. Controls added after Load are not hooked.
    ''' </summary>
    Public Sub Load() Implements ILoadable.Load
        For Each page As TabPage In TabPages
            For Each c As Control In RecursiveControls(page.Controls)
                If TypeOf c Is ISelectable Then
                    AddHandler c.Enter, AddressOf Me.__enter
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Walks up the parent chain to the ancestor whose parent is this control, which is the
    ''' TabPage, and selects it. The entered control is then selected again so that focus stays on
    ''' it after the tab switch.
    ''' </summary>
    Private Sub __enter(sender As Object, e As EventArgs)
        Dim c = DirectCast(sender, Control)
        Dim d As Control = c
        Do While d IsNot Nothing
            If d.Parent Is Me Then
                SelectedTab = DirectCast(d, TabPage)
            End If
            d = d.Parent
        Loop
        c.Select()
    End Sub

    ''' <summary>
    ''' Style class per page, read and written through CSmartDictionary's Get and Let.
    ''' </summary>
    Private _PagesStyleClass As New CSmartDictionary(Of TabPage, String)
    Private _StyleClass As String = Nothing
    Public Property StyleClass As String
        Get
            Return _StyleClass
        End Get
        Set(value As String)
            ' The class takes effect at once only when the top-level control is an initialized
            ' UForm; otherwise it applies on the next ApplyStyle call.
            _StyleClass = value
            If TypeOf TopLevelControl Is UForm AndAlso _
                DirectCast(TopLevelControl, UForm).IsInitialized Then
                applyStyleTab()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Default indexed property, so tabControl(page) reads or sets that page's style class.
    ''' </summary>
    Default Public Property PagesStyleClass(tabPage As TabPage) As String
        Get
            Return _PagesStyleClass.Get(tabPage)
        End Get
        Set(value As String)
            _PagesStyleClass.Let(tabPage, value)
            If TypeOf TopLevelControl Is UForm AndAlso _
                DirectCast(TopLevelControl, UForm).IsInitialized Then
                applyStylePage(tabPage)
            End If
        End Set
    End Property

    Public Sub ApplyStyle() Implements IDynamicStyle.ApplyStyle
        applyStyleTab()
        For Each tabPage As TabPage In TabPages
            applyStylePage(tabPage)
        Next
    End Sub

    Private Sub applyStylePage(tabPage As TabPage)
        ' The entry is looked up by "all", "tabpage" and the page's class; the tab strip itself
        ' uses "tab" with StyleClass.
        Dim entry = MStyle.GetEntry("all", "tabpage", PagesStyleClass(tabPage))
        applyStylePage_aux(tabPage, entry)
    End Sub

    Private Sub applyStyleTab()
        Dim entry = MStyle.GetEntry("all", "tab", StyleClass)
        applyStyleTab_aux(entry)
    End Sub

    ''' <summary>
    ''' Uses the entry's font, or falls back to MStyle.CONTROL_FONT, so removing a font setting and
    ''' reapplying resets the font.
    ''' </summary>
    Private Sub applyStyleTab_aux(entry As Hashtable)

        If entry.ContainsKey("font") Then
            Font = MStyle.ToFont(entry("font"))
        Else
            Font = MStyle.CONTROL_FONT
        End If
    End Sub

    ''' <summary>
    ''' Each property falls back to a system default when the entry lacks it, so reapplying after a
    ''' style change clears old values. An unrecognized borderstyle value leaves the current border
    ''' untouched.
    ''' </summary>
    Private Sub applyStylePage_aux(tabPage As TabPage, entry As Hashtable)
        If MStyle.HasSetting(entry, "forecolor") Then
            tabPage.ForeColor = MStyle.ToColor(entry("forecolor"))
        Else
            tabPage.ForeColor = SystemColors.ControlText
        End If

        If MStyle.HasSetting(entry, "backcolor") Then
            tabPage.BackColor = MStyle.ToColor(entry("backcolor"))
        Else
            tabPage.BackColor = SystemColors.Control
        End If

        If MStyle.HasSetting(entry, "borderstyle") Then
            Select Case entry("borderstyle")
                Case "3d"
                    tabPage.BorderStyle = BorderStyle.Fixed3D
                Case "flat"
                    tabPage.BorderStyle = BorderStyle.FixedSingle
                Case "none"
                    tabPage.BorderStyle = BorderStyle.None
            End Select
        Else
            tabPage.BorderStyle = BorderStyle.None
        End If
    End Sub

End Class

''' <summary>
''' TextBox that vets text changes through events and serves as the host a drop-down attaches to.
''' </summary>
Public Class UTextBox : Inherits TextBox : Implements IDropDownAttachable
    ''' <summary>
    ''' A handler that sets cancel to True makes the control restore the previous accepted text.
    ''' </summary>
    Public Event TextChanging(sender As TextBox, ByRef cancel As Boolean)
    Public Event TextCommitted(sender As TextBox)

    ''' <summary>
    ''' Private events that implement the interface, so only code holding the control as
    ''' IDropDownAttachable can subscribe.
    ''' </summary>
    Private Event DropDownValueChanged As IDropDownAttachable.ValueChangedEventHandler Implements IDropDownAttachable.ValueChanged
    Private Event DropDownIsInputKey As IDropDownAttachable.IsInputKeyEventHandler Implements IDropDownAttachable.IsInputKey
    Private Event DropDownProcessDialogKey As IDropDownAttachable.ProcessDialogKeyEventHandler Implements IDropDownAttachable.ProcessDialogKey

    Public Overridable Property Value() As Object
        Get
            Return Text
        End Get
        Set(value As Object)
            ' With TextHighLight off, the caret moves to the end after a programmatic set.
            Me.Text = value
            If Not TextHighLight AndAlso Me.Text IsNot Nothing Then
                Me.SelectionStart = Me.Text.Length
            End If
        End Set
    End Property

    Public TextHighLight As Boolean = True

    Private Sub UTextBox_Enter(sender As Object, e As EventArgs) Handles Me.Enter
        ScrollToCaret()
        ' Entering selects all text, unless focus came from the drop-down's SetFocus.
        If TextHighLight And Not _dropDownSetFocus Then
            SelectionStart = 0
            SelectionLength = Me.Text.Length
        End If
    End Sub
    ''' <summary>
    ''' Last accepted text, used to revert a cancelled change.
    ''' </summary>
    Private lastText As String = ""
    Private _changed As Boolean = False
    Private Sub UTextBox_TextChanged(sender As Object, e As EventArgs) Handles Me.TextChanged
        ' Restoring Text inside this handler raises TextChanged again; the guard makes that nested
        ' call do nothing, so a revert neither loops nor raises TextCommitted.
        If Not _changed Then
            Try
                _changed = True
                Dim cancel As Boolean = False
                RaiseEvent TextChanging(Me, cancel)
                If cancel Then
                    ' The caret position is computed before Text is restored, because
                    ' findSelectionPos compares lastText with the rejected text.
                    Dim pos As Integer = findSelectionPos()
                    Text = lastText
                    SelectionStart = pos
                Else
                    RaiseEvent TextCommitted(Me)
                    ' When the drop-down itself set the value, its ValueChanged is not echoed back
                    ' to it.
                    If Not _dropDownDecide Then
                        RaiseEvent DropDownValueChanged()
                    End If
                End If
                ' Updated in both branches; after a revert it simply equals the old text again.
                lastText = Text

            Finally
                _changed = False
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Returns the first index at which the old and new text differ, or the old length. For
    ''' example, "abc" to "abXc" gives 2, "abc" to "ab" gives 3, and "ab" to "abc" gives 2.
    ''' </summary>
    Private Function findSelectionPos() As Integer
        For i As Integer = 0 To lastText.Length - 1
            If i > Text.Length - 1 Then
                Exit For
            End If
            If Not lastText(i).Equals(Text(i)) Then
                Return i
            End If
        Next
        Return lastText.Length
    End Function

    Private Function Control() As Control Implements IDropDownAttachable.Control
        Return Me
    End Function

    ''' <summary>
    ''' A strip DropDownButtonWidth wide at the right edge, at full client height; a 120-wide client
    ''' with the default 16 gives X = 104.
    ''' </summary>
    Private Function ButtonRect() As System.Drawing.Rectangle Implements IDropDownAttachable.ButtonRect
        Return New Rectangle(Me.ClientRectangle.Width - DropDownButtonWidth, 0, DropDownButtonWidth, Me.ClientRectangle.Height)
    End Function

    Private _dropDownSetFocus As Boolean = False
    ''' <summary>
    ''' The flag tells the Enter handler not to select all the text while the drop-down moves focus
    ''' here.
    ''' </summary>
    Private Sub SetFocus() Implements IDropDownAttachable.SetFocus
        Me._dropDownSetFocus = True
        Try
            Me.Focus()
        Finally
            Me._dropDownSetFocus = False
        End Try
    End Sub
    Private _dropDownDecide As Boolean = False
    ''' <summary>
    ''' Sets Value and selects all the text; _dropDownDecide stops TextChanged from raising
    ''' DropDownValueChanged back to the drop-down.
    ''' </summary>
    Protected Overridable Sub DropDownDecide(v As Object, decide As Boolean)
        Try
            Me._dropDownDecide = True
            Me.Value = v
            Me.SelectAll()
        Finally
            Me._dropDownDecide = False
        End Try
    End Sub
    Private Sub SetValue(v As Object, decide As Boolean) Implements IDropDownAttachable.SetValue
        Me.DropDownDecide(v, decide)
    End Sub

    ''' <summary>
    ''' Overridable hooks behind the interface members Value and KeyValue; URichComboBox overrides
    ''' the key hook to return the text.
    ''' </summary>
    Protected Overridable Function DropDownValue() As Object
        Return Me.Value
    End Function
    Private Function DropDownAttachableValue() As Object Implements IDropDownAttachable.Value
        Return Me.DropDownValue()
    End Function

    Protected Overridable Function DropDownKeyValue() As Object
        Return Me.Value
    End Function

    Private Function KeyValue() As Object Implements IDropDownAttachable.KeyValue
        Return Me.DropDownKeyValue()
    End Function

    ''' <summary>
    ''' The base result is offered to the drop-down's handler before the _IsInputKey hook gives the
    ''' final answer.
    ''' </summary>
    Protected Overrides Function IsInputKey(ByVal keyData As Keys) As Boolean
        Dim r As Boolean = MyBase.IsInputKey(keyData)
        RaiseEvent DropDownIsInputKey(keyData, r)
        Return _IsInputKey(keyData, r)
    End Function

    ''' <summary>
    ''' Order of precedence: the drop-down handler, then the subclass hook, then TextBox's default
    ''' dialog-key processing.
    ''' </summary>
    Protected Overrides Function ProcessDialogKey(keyData As Keys) As Boolean
        Dim r As Boolean = False

        RaiseEvent DropDownProcessDialogKey(keyData, r)
        If r Then
            Return True
        End If

        If _ProcessDialogKey(keyData) Then
            Return True
        End If
        Return MyBase.ProcessDialogKey(keyData)
    End Function

    Protected Overridable Function _IsInputKey(keyData As Keys, defaultValue As Boolean) As Boolean
        Return defaultValue
    End Function

    Protected Overridable Function _ProcessDialogKey(keyData As Keys) As Boolean
        Return False
    End Function

End Class
''' <summary>
''' Validation failure carrying a message id, its parameters, the input to focus, and whether the
''' failure is a control error. The private constructor forces use of the factories: Get and
''' GetByControl set ControlError to False, GetControlError sets it to True.
''' </summary>
Public Class CValidateException : Inherits Exception
    Public MessageId As Object
    Public MessageParam As List(Of String)
    Public CauseInput As IInput
    Public ControlError As Boolean
    Public Shared Function GetByControl(messageId As Object, ByRef control As Control, Optional messageParams As List(Of String) = Nothing) As CValidateException
        Return New CValidateException(messageId, New _input(control), messageParams, False)
    End Function

    ''' <summary>
    ''' Adapts a plain Control to IInput so that Select focuses that control.
    ''' </summary>
    Public Class _input : Inherits CInput
        Public control As Control
        Public Sub New(c As Control)
            MyBase.New(MSCM.Dummy())
            control = c
        End Sub
        Public Overrides Sub [Select]()
            control.Select()
        End Sub
    End Class
    Public Shared Function [Get](messageId As Object, Optional ByRef control As IInput = Nothing, Optional messageParam As List(Of String) = Nothing) As CValidateException
        Return New CValidateException(messageId, control, messageParam, False)
    End Function

    Public Shared Function GetControlError(messageId As Object, ByRef control As IInput, Optional messageParam As List(Of String) = Nothing) As CValidateException
        Return New CValidateException(messageId, control, messageParam, True)
    End Function

    Private Sub New(messageId As Object, control As IInput, messageParams As List(Of String), controlError As Boolean)
        Me.MessageId = messageId
        Me.MessageParam = messageParams
        Me.CauseInput = control
        Me.ControlError = controlError
    End Sub

End Class

''' <summary>
''' Carries a value to put back and whether validation should run again; the one-argument Get sets
''' RaiseValidate to True.
''' </summary>
Public Class CRestoreValueException : Inherits Exception
    Public Value As Object
    Public RaiseValidate As Boolean
    Public Shared Function [Get](value As Object) As CRestoreValueException
        Return [Get](value, True)
    End Function

    Public Shared Function [Get](value As Object, raiseValidate As Boolean) As CRestoreValueException
        Return New CRestoreValueException() With {.Value = value, .RaiseValidate = raiseValidate}
    End Function

    Public Sub New()
    End Sub

End Class
Namespace FrameworkSettings
''' <summary>
''' Process-wide defaults kept as public mutable fields, so a change is seen by every later read.
''' </summary>
Public Module MFrameworkSettings
    Public PostalPath As String = "C:\postal\postal\"
    ''' <summary>
    ''' The folder AppPath gives; Nothing means the folder of the program.
    ''' </summary>
    Public AppDirectory As String = Nothing
    Public ControlSizeCoefficient As Decimal = 0.71D
    Public CannotLeaveOnError As Boolean = False
    Public CannotLeaveOnControlError As Boolean = False
    Public FocusNextOnFill As Boolean = False
    Public ClearOnValidating As Boolean = False
    Public CancelOnValidating As Boolean = False
    Public SearchRaiser As ISearchRaiser = Nothing

    Public TextTrim As Boolean = True
    Public DropDownWithValue As Boolean = True
    Public DropDownSelectValueStrict As Boolean = False
    Public ComboNullItem As Boolean = True
    Public ComboDisplayWithValue As Boolean = True
    Public ComboKeyRule As EComboKeyRule = EComboKeyRule.VALUE
    Public ComboDisplayRule As EComboDisplayRule = EComboDisplayRule.UNI
    Public ComboSplitString As String = " "
    Public DropDownValidateMode As EDropDownValidateMode = EDropDownValidateMode.CHANGE_VALUE
    Public AutoDropDown As Boolean = False
    Public DropDownOnEditing As Boolean = False
    Public DropDownFormSize As Size = New Size(480, 240)
    Public DropDownFocusLoop As Boolean = True
    Public MouseWheelEnabled As Boolean = True
    Public CancelEnterKeyOnDecide As Boolean = True

    ''' <summary>
    ''' ButtonRect in UTextBox uses this width for the drop-down button strip.
    ''' </summary>
    Public DropDownButtonWidth As Integer = 16

    Public AutoSuggestItemCount As Integer = 10
    Public DateFormatterFactory As IDateFormatterFactory = New CDateFormatterFactory(EDateFormatPattern.YEAR4)
    Public MinDate As Date = StrToDate("1900/01/01")
    Public MaxDate As Date = StrToDate("2070/12/31")
    Public DateCommandSelectionEnd As Boolean = False
    Public DateCompleteLenient As Boolean = True
    Public DefaultEra As Integer = 0
    Public DataCodePage As Integer = 0

    Public LengthDisplaySize As Boolean = True
    Public TabBehavior As EKeyBehavior = EKeyBehavior.NEXT_CONTROL
    Public EnterBehavior As EKeyBehavior = EKeyBehavior.NEXT_CONTROL
    Public MultiLineEditDialog As Boolean = True
    Public SerialFieldName As String = "_SERIAL_NUMBER"
    Public CommandTimeOut As Integer = 30
    Public QueryRetry As Boolean = False

    Public NewLineByAltEnter As Boolean = False

    Public IgnoreRelateError As Boolean = False
    Public CauseComboError As Boolean = False
    Public CauseDateError As Boolean = False
    Public LeaveEditByCursorKey As Boolean = True

    Public TrimFracZero As Boolean = False
    Public InputTextFormWidth As Integer = 300
    Public InputTextFormHeight As Integer = 300
    Public DateBetweenTranslate As Boolean = True
    Public FiscalStartMonth As Integer = 4
    Public AutoSuggestFocusNext As Boolean = False
    Public DropDownUpDownSelectNull As Boolean = False
End Module
End Namespace
