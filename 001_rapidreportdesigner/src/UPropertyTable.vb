Imports System.ComponentModel
Imports teltarix.table
Imports teltarix.common
Imports teltarix.common.SCM
Imports jp.co.teltarix.report.component

''' <summary>
''' The property grid of the designer: one record per property of the selected report, group,
''' content or elements, with its caption, its value and, for the properties that have one, a
''' button that opens their editor. A value that passes validation is committed through the
''' controller, so undo and redo cover every edit.
''' </summary>
Public Class UPropertyTable
    Inherits UInputTable
    Implements IHelpProvider

    Private Const FLD_CAPTION As String = "_caption"
    Private Const FLD_BUTTON As String = "_button"
    Private Const BUTTON_WIDTH As Integer = 24

    Public Controller As Controller

    Private _Properties As Properties = Nothing
    ''' <summary>プロパティ定義（レコードごと）</summary>
    Private _RowDefs As New Dictionary(Of UTable.CRecord, Hashtable)
    Private _CaptionWidthRate As Single = 0.4F
    Private _LaidOutWidth As Integer = 0
    ''' <summary>
    ''' Set while a value is being committed. The selection the commit makes afterwards is kept in
    ''' _Pending and shown when the commit is over, so no record is rebuilt under the field being
    ''' validated.
    ''' </summary>
    Private _Committing As Boolean = False
    Private _Pending As Properties = Nothing
    Private _HasPending As Boolean = False

    Public Sub New()
        MyBase.New()
        Me.Content.SetRecordProvider(New UInputTable.InputRecordProvider)
        Me.CreateCols(3)
        _AdjustCols()
    End Sub

#Region "表示対象"

    ''' <summary>
    ''' Setting Nothing empties the table.
    ''' </summary>
    Public Property Properties() As Properties
        Get
            Return _Properties
        End Get
        Set(ByVal value As Properties)
            _Show(value)
        End Set
    End Property

    Public Sub SelectReport()
        _Show(New ReportProperties(Me.Controller))
    End Sub

    Public Sub SelectGroup(ByVal groupDesign As GroupDesign)
        _Show(New GroupProperties(Me.Controller, groupDesign))
    End Sub

    ''' <summary>
    ''' The focused row is kept when the same content is shown again.
    ''' </summary>
    Public Sub SelectContent(ByVal contentDesign As ContentDesign, ByVal preserve As Boolean)
        _Show(New ContentProperties(Me.Controller, contentDesign))
    End Sub

    ''' <summary>
    ''' Nothing leaves the content the controller has just shown.
    ''' </summary>
    Public Sub SelectElement(ByVal contentDesign As ContentDesign, ByVal elementDesc As Hashtable)
        If elementDesc Is Nothing Then
            Exit Sub
        End If
        _Show(New ElementsProperties(Me.Controller, contentDesign, New List(Of Hashtable) From {elementDesc}))
    End Sub

    ''' <summary>
    ''' Without force, the same elements already shown are left as they are.
    ''' </summary>
    Public Sub SelectElements(ByVal contentDesign As ContentDesign, ByVal elementDescs As List(Of Hashtable), ByVal force As Boolean)
        If Not force AndAlso TypeOf _Properties Is ElementsProperties AndAlso DirectCast(_Properties, ElementsProperties).DescsEq(elementDescs) Then
            Exit Sub
        End If
        _Show(New ElementsProperties(Me.Controller, contentDesign, elementDescs))
    End Sub

    Private Sub _Show(ByVal p As Properties)
        If _Committing Then
            _Pending = p
            _HasPending = True
            Exit Sub
        End If
        _Apply(p, False)
    End Sub

    ''' <summary>
    ''' The same target with the same properties keeps its records and only gets its values again.
    ''' Anything else rebuilds the records; after a commit that rebuild waits for the validation
    ''' under way to end.
    ''' </summary>
    Private Sub _Apply(ByVal p As Properties, ByVal afterCommit As Boolean)
        If p IsNot Nothing AndAlso _Properties IsNot Nothing AndAlso p.SameTarget(_Properties) AndAlso _SameKeys(p.Defs) Then
            _Properties = p
            UpdateValues()
            Exit Sub
        End If
        _Properties = p
        If afterCommit AndAlso Me.IsHandleCreated Then
            Me.BeginInvoke(New MethodInvoker(AddressOf _Rebuild))
        Else
            _Rebuild()
        End If
    End Sub

    Private Function _SameKeys(ByVal defs As ArrayList) As Boolean
        If defs.Count <> Me.Content.Records.Count Then
            Return False
        End If
        For i As Integer = 0 To defs.Count - 1
            Dim r As UTable.CRecord = Me.Content.Records(i)
            If Not _RowDefs.ContainsKey(r) OrElse _RowDefs(r)("key") <> defs(i)("key") OrElse _RowDefs(r)("type") <> defs(i)("type") Then
                Return False
            End If
        Next
        Return True
    End Function

    Private Sub _Rebuild()
        Using Me.RenderBlock()
            Me.Content.ClearRecord()
            _RowDefs.Clear()
            If _Properties IsNot Nothing Then
                For Each def As Hashtable In _Properties.Defs
                    _AddRow(def)
                Next
            End If
        End Using
        _ShowHelp(Nothing)
    End Sub

    ''' <summary>
    ''' Caption, value and, for the properties edited in a dialog, a button. The value spans the
    ''' button's column when there is none.
    ''' </summary>
    Private Sub _AddRow(ByVal def As Hashtable)
        Dim key As String = def("key")
        Dim type As String = def("type")
        Dim caption As String = _Caption(def)
        Dim r As UTable.CRecord = Me.Content.AddRecord()
        _RowDefs(r) = def
        r.AddField(FLD_CAPTION, New CCaptionFieldProvider(), New UTable.CGrid.CRegion(0, 0)).Value = caption

        Dim button As IFieldProvider = Nothing
        Select Case type
            Case "text", "expression", "array", "comment"
                button = New CButtonFieldProvider(, "...")
            Case "format"
                button = New FormatButtonFieldProvider(key)
            Case "sort_keys"
                button = New SortKeysButtonFieldProvider(key, caption, _Properties.CreateEditContext())
        End Select

        Dim schema As CInputSchema
        Dim selectTable As DataTable = _CreateSelectTable(def)
        If type = "bool" Then
            schema = MSCM.Bool()
        ElseIf selectTable IsNot Nothing Then
            schema = MSCM.String(100, ImeMode.Disable).FieldNameIs("value") _
                .DropDownFieldsAre(MSCM.String(100, ImeMode.Disable).FieldNameIs("caption")).DropDownWithValueIs(False).ComboDisplayWithValueIs(False)
        Else
            Dim ime As ImeMode = ImeMode.Disable
            If def("ime") AndAlso Me.Controller.Env.DesignerSetting.ImeControl Then
                ime = ImeMode.On
            End If
            schema = MSCM.String(100000, ime, type = "text" OrElse type = "comment")
        End If
        schema.KeyIs(key).CaptionIs(caption)

        Dim f As UTable.CField = r.AddField(key, New CInputFieldProvider(schema), New UTable.CGrid.CRegion(0, 1, 1, If(button Is Nothing, 2, 1)))
        If selectTable IsNot Nothing Then
            CType(f.Desc.Provider, CInputFieldProvider).SelectTable = selectTable
        End If
        If type = "array" Then
            f.Setting.Editable = UTable.EAllow.DISABLED
        End If
        f.Value = _ToDisplay(def, _Properties(_ValueKey(def)))
        If button IsNot Nothing Then
            r.AddField(FLD_BUTTON, button, New UTable.CGrid.CRegion(0, 2))
        End If
    End Sub

    ''' <summary>
    ''' The drop-down of a property with a fixed list: its values, the fonts, or the formatter types.
    ''' A blank first row unsets the property.
    ''' </summary>
    Private Function _CreateSelectTable(ByVal def As Hashtable) As DataTable
        Dim values As New List(Of KeyValuePair(Of String, String))
        Select Case def("type")
            Case "font"
                For Each n As String In Me.Controller.Env.FontNames
                    values.Add(New KeyValuePair(Of String, String)(n, n))
                Next
            Case "formatter"
                For Each ft As Hashtable In Me.Controller.Env.FormatterTypes
                    values.Add(New KeyValuePair(Of String, String)(ft("type"), Me.Controller.Env.GetCaption(ft("type"), ft("ja"))))
                Next
            Case Else
                If Not TypeOf def("values") Is ArrayList Then
                    Return Nothing
                End If
                For Each v As String In def("values")
                    values.Add(New KeyValuePair(Of String, String)(v, v))
                Next
        End Select
        Dim t As New DataTable
        t.Columns.Add("value", GetType(String))
        t.Columns.Add("caption", GetType(String))
        For Each v In values
            t.Rows.Add(v.Key, v.Value)
        Next
        Return t
    End Function

    ''' <summary>
    ''' Where the value of a property sits: a formatter's row holds the type of the formatter hash.
    ''' </summary>
    Private Function _ValueKey(ByVal def As Hashtable) As String
        If def("type") = "formatter" Then
            Return def("key") & ".type"
        End If
        Return def("key")
    End Function

    Private Function _Caption(ByVal def As Hashtable) As String
        If Me.Controller Is Nothing Then
            Return def("key")
        End If
        Return Me.Controller.Env.GetCaption(def("key"), def("ja"))
    End Function

    ''' <summary>
    ''' Puts the values of the shown properties into their fields again.
    ''' </summary>
    Public Sub UpdateValues()
        If _Properties Is Nothing Then
            Exit Sub
        End If
        Using Me.RenderBlock()
            For Each r As UTable.CRecord In Me.Content.Records
                If Not _RowDefs.ContainsKey(r) Then Continue For
                Dim def As Hashtable = _RowDefs(r)
                Dim f As UTable.CField = r.Fields(def("key"))
                Dim v As Object = _ToDisplay(def, _Properties(_ValueKey(def)))
                If Not Object.Equals(f.Value, v) Then
                    f.Value = v
                End If
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Captions follow the translate setting.
    ''' </summary>
    Public Sub UpdateAppearance()
        Using Me.RenderBlock()
            For Each r As UTable.CRecord In Me.Content.Records
                If _RowDefs.ContainsKey(r) Then
                    r.Fields(FLD_CAPTION).Value = _Caption(_RowDefs(r))
                End If
            Next
        End Using
    End Sub

#End Region

#Region "値の変換"

    ''' <summary>
    ''' The text a field shows for a value of the descriptor.
    ''' </summary>
    Private Function _ToDisplay(ByVal def As Hashtable, ByVal value As Object) As Object
        Select Case def("type")
            Case "bool"
                Return (value IsNot Nothing AndAlso CBool(value))
            Case "sort_keys"
                If TypeOf value Is ArrayList Then Return MPropertyUtil.ArrayToStr(value)
                Return Nothing
            Case "array"
                If TypeOf value Is ArrayList Then Return "[" & DirectCast(value, ArrayList).Count & "]"
                Return Nothing
            Case "number"
                If value Is Nothing Then Return Nothing
                Return Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
        End Select
        If value Is Nothing Then
            Return Nothing
        End If
        Return CStr(value)
    End Function

    ''' <summary>
    ''' The descriptor value for what a field holds. A value the property's type refuses throws
    ''' FormatException with the message to show.
    ''' </summary>
    Private Function _ToValue(ByVal def As Hashtable, ByVal value As Object) As Object
        Dim key As String = def("key")
        If value Is DBNull.Value Then value = Nothing
        Select Case def("type")
            Case "bool"
                Return (value IsNot Nothing AndAlso CBool(value))
            Case "array"
                Return _Properties(key)
            Case "sort_keys"
                ' The key button puts the list into the properties before validating, so text that
                ' still shows the design's list takes the list the properties hold.
                Dim text As String = If(value Is Nothing, "", CStr(value))
                Dim keys As ArrayList
                If text = MPropertyUtil.ArrayToStr(_Properties.SourceValue(key)) Then
                    keys = _Properties(key)
                Else
                    keys = MPropertyUtil.StrToArray(text)
                End If
                If keys Is Nothing Then Return Nothing
                If keys.Count = 0 Then Return Nothing
                Return keys
        End Select
        Dim s As String = If(value Is Nothing, Nothing, CStr(value))
        If String.IsNullOrEmpty(s) Then
            Return Nothing
        End If
        Select Case def("type")
            Case "number"
                Dim d As Decimal
                If Not Decimal.TryParse(s.Trim(), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d) Then
                    Throw New FormatException("「" & _Caption(def) & "」には数値を入力してください")
                End If
                If d = Decimal.Truncate(d) AndAlso d >= Integer.MinValue AndAlso d <= Integer.MaxValue Then
                    Return CInt(d)
                End If
                Return CDbl(d)
            Case "font", "formatter"
                Dim t As DataTable = _CreateSelectTable(def)
                If t.Select("value = '" & s.Replace("'", "''") & "'").Length = 0 Then
                    Throw New FormatException("「" & _Caption(def) & "」には一覧の値を指定してください")
                End If
        End Select
        If TypeOf def("values") Is ArrayList AndAlso Not DirectCast(def("values"), ArrayList).Contains(s) Then
            Throw New FormatException("「" & _Caption(def) & "」には一覧の値を指定してください")
        End If
        Return s
    End Function

#End Region

#Region "編集と確定"

    ''' <summary>
    ''' A refused value shows the message and the field gets its value back; an accepted one is
    ''' committed.
    ''' </summary>
    Private Sub UPropertyTable_FieldSmartValidating(ByVal field As UTable.CField, ByVal e As CancelEventArgs) Handles MyBase.FieldSmartValidating
        If _Properties Is Nothing OrElse Not _RowDefs.ContainsKey(field.Record) Then
            Exit Sub
        End If
        Dim def As Hashtable = _RowDefs(field.Record)
        Dim key As String = def("key")
        If field.Key <> key Then
            Exit Sub
        End If
        Dim value As Object
        Try
            value = _ToValue(def, field.Value)
        Catch ex As FormatException
            Using Me.Controller.DialogBlock()
                MessageBox.Show(ex.Message, "確認")
            End Using
            Throw CRestoreValueException.Get(_ToDisplay(def, _Properties(_ValueKey(def))), False)
        End Try
        If def("type") = "formatter" AndAlso value Is Nothing Then
            ' No formatter type: the formatter goes with all its properties.
            _Properties(key) = Nothing
        Else
            _Properties(_ValueKey(def)) = value
        End If
        _Commit(key)
        ' The field shows the value as the descriptor holds it ("1.50" becomes "1.5").
        Dim shown As Object = _ToDisplay(def, _Properties(_ValueKey(def)))
        If Not Object.Equals(shown, field.Value) Then
            Throw CRestoreValueException.Get(shown, False)
        End If
    End Sub

    Private Sub _Commit(ByVal key As String)
        Dim p As Properties = _Properties
        _HasPending = False
        Try
            _Committing = True
            p.Commit(key)
        Finally
            _Committing = False
        End Try
        If _HasPending Then
            _HasPending = False
            _Apply(_Pending, True)
            _Pending = Nothing
        End If
    End Sub

    ''' <summary>
    ''' The buttons of text, expressions, element lists and comments. Format and sort-key buttons
    ''' open their own editors.
    ''' </summary>
    Private Sub UPropertyTable_FieldButtonClick(ByVal field As UTable.CField) Handles MyBase.FieldButtonClick
        If field.Key <> FLD_BUTTON OrElse Not _RowDefs.ContainsKey(field.Record) Then
            Exit Sub
        End If
        If TypeOf field.Desc.Provider Is FormatButtonFieldProvider OrElse TypeOf field.Desc.Provider Is SortKeysButtonFieldProvider Then
            Exit Sub
        End If
        Dim def As Hashtable = _RowDefs(field.Record)
        Dim key As String = def("key")
        Dim v As CInputField = CType(field.Record.Fields(key), CInputField)
        Using Me.Controller.DialogBlock()
            Select Case def("type")
                Case "text"
                    Dim dlg As New FrmEditText(CStr(_Properties(key)), def("ime") AndAlso Me.Controller.Env.DesignerSetting.ImeControl, _Properties.CreateEditContext())
                    dlg.ShowDialog()
                    If dlg.Result IsNot Nothing Then
                        v.Value = dlg.Result.Text
                        v.RaiseValidate()
                    End If
                Case "expression"
                    Dim mockKey As String = _MockKey(key)
                    Dim dlg As New FrmEditExpWithMock(CStr(_Properties(key)), If(mockKey Is Nothing, Nothing, CStr(_Properties(mockKey))), _Properties.CreateEditContext())
                    dlg.ShowDialog()
                    If dlg.Result IsNot Nothing Then
                        v.Value = dlg.Result.Exp
                        v.RaiseValidate()
                        Dim m As CInputField = If(mockKey Is Nothing, Nothing, _FindField(mockKey))
                        If m IsNot Nothing Then
                            m.Value = dlg.Result.Mock
                            m.RaiseValidate()
                        End If
                    End If
                Case "array"
                    Dim list As ArrayList = Me.Controller.EditArrayDesc(_Properties(key))
                    If list IsNot _Properties(key) Then
                        _Properties(key) = list
                        v.Value = _ToDisplay(def, list)
                        _Commit(key)
                    End If
                Case "comment"
                    Dim dlg As New FrmEditComment(CStr(_Properties(key)), True)
                    dlg.ShowDialog()
                    If dlg.Result IsNot Nothing Then
                        v.Value = dlg.Result.Comment
                        v.RaiseValidate()
                    End If
                    dlg.Dispose()
            End Select
        End Using
    End Sub

    ''' <summary>
    ''' Only the element's value expression has a mock value, beside it: "exp" has "mock".
    ''' Other expressions ("visible") have none.
    ''' </summary>
    Private Function _MockKey(ByVal key As String) As String
        If key = "exp" Then
            Return "mock"
        ElseIf key.EndsWith(".exp") Then
            Return key.Substring(0, key.Length - 3) & "mock"
        End If
        Return Nothing
    End Function

    Private Function _FindField(ByVal key As String) As CInputField
        For Each r As UTable.CRecord In Me.Content.Records
            If r.Fields.ContainsKey(key) Then
                Return TryCast(r.Fields(key), CInputField)
            End If
        Next
        Return Nothing
    End Function

    Public Function Editing() As Boolean
        Return Me.Editor() IsNot Nothing
    End Function

#End Region

#Region "クリップボード"

    Public Shadows Sub ClipboardCopy()
        If TypeOf Me.FocusField Is CInputField Then
            Me.FocusField.ClipboardCopy()
        End If
    End Sub

    ''' <summary>
    ''' The pasted text is validated and committed like a typed one.
    ''' </summary>
    Public Shadows Sub ClipboardPaste()
        If TypeOf Me.FocusField Is CInputField Then
            Dim f As CInputField = CType(Me.FocusField, CInputField)
            f.ClipboardPaste()
            f.RaiseValidate()
        End If
    End Sub

#End Region

#Region "キャプション幅"

    ''' <summary>
    ''' The caption column's share of the table's width, kept when the table is resized. A border
    ''' moved by the user changes it.
    ''' </summary>
    Public Property CaptionWidthRate() As Single
        Get
            _SyncRate()
            Return _CaptionWidthRate
        End Get
        Set(ByVal value As Single)
            _CaptionWidthRate = Math.Min(Math.Max(value, 0.05F), 0.95F)
            _AdjustCols()
        End Set
    End Property

    Private Function _AvailableWidth() As Integer
        Return Math.Max(Me.ClientSize.Width - Me.ScrollBarWidth - 2, BUTTON_WIDTH * 3)
    End Function

    Private Sub _SyncRate()
        If _LaidOutWidth > 0 AndAlso Me.Cols.Count > 0 Then
            Dim expected As Integer = CInt(_LaidOutWidth * _CaptionWidthRate)
            If Me.Cols(0).Size <> expected Then
                _CaptionWidthRate = Math.Min(Math.Max(CSng(Me.Cols(0).Size / _LaidOutWidth), 0.05F), 0.95F)
            End If
        End If
    End Sub

    Private Sub _AdjustCols()
        If Me.Cols.Count < 3 Then
            Exit Sub
        End If
        _SyncRate()
        Dim w As Integer = _AvailableWidth()
        Using Me.RenderBlock()
            Me.Cols(0).Size = CInt(w * _CaptionWidthRate)
            Me.Cols(2).Size = BUTTON_WIDTH
            Me.Cols(1).Size = Math.Max(w - Me.Cols(0).Size - BUTTON_WIDTH, BUTTON_WIDTH)
        End Using
        _LaidOutWidth = w
    End Sub

    Private Sub UPropertyTable_Resize(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Resize
        _AdjustCols()
    End Sub

#End Region

#Region "ヘルプ"

    Private Sub UPropertyTable_FieldEnter(ByVal field As UTable.CField) Handles MyBase.FieldEnter
        _ShowHelp(field.Record)
    End Sub

    ''' <summary>
    ''' The designer's help pane shows the key and help of the property entered.
    ''' </summary>
    Private Sub _ShowHelp(ByVal record As UTable.CRecord)
        If Me.Controller Is Nothing OrElse Me.Controller.FmDesigner Is Nothing Then
            Exit Sub
        End If
        If record Is Nothing OrElse Not _RowDefs.ContainsKey(record) Then
            ' No row entered: the help of the component shown (report, group, content, element type).
            Dim type As String = If(_Properties Is Nothing, Nothing, _Properties.HelpType)
            Me.Controller.FmDesigner.LblPropertyHelpKey.Text = If(type, "")
            Me.Controller.FmDesigner.TxtPropertyHelp.Text = If(type Is Nothing OrElse Me.Controller.Env.ComponentHelp Is Nothing, "", CStr(Me.Controller.Env.ComponentHelp(type)))
        Else
            Me.Controller.FmDesigner.LblPropertyHelpKey.Text = GetKey(record) & "  " & GetKeyJa(record)
            Me.Controller.FmDesigner.TxtPropertyHelp.Text = GetHelp(record)
        End If
    End Sub

    Public Function GetKey(ByVal record As UTable.CRecord) As String Implements IHelpProvider.GetKey
        If Not _RowDefs.ContainsKey(record) Then Return Nothing
        Return _RowDefs(record)("key")
    End Function

    Public Function GetKeyJa(ByVal record As UTable.CRecord) As String Implements IHelpProvider.GetKeyJa
        If Not _RowDefs.ContainsKey(record) Then Return Nothing
        Return _RowDefs(record)("ja")
    End Function

    ''' <summary>
    ''' The help written for this kind of component ("field.exp") comes before the general one
    ''' ("exp").
    ''' </summary>
    Public Function GetHelp(ByVal record As UTable.CRecord) As String Implements IHelpProvider.GetHelp
        Dim key As String = GetKey(record)
        If key Is Nothing OrElse Me.Controller Is Nothing OrElse Me.Controller.Env.PropertyHelp Is Nothing Then
            Return Nothing
        End If
        Dim help As Hashtable = Me.Controller.Env.PropertyHelp
        If _Properties IsNot Nothing AndAlso _Properties.HelpType IsNot Nothing AndAlso help.ContainsKey(_Properties.HelpType & "." & key) Then
            Return help(_Properties.HelpType & "." & key)
        End If
        Return help(key)
    End Function

#End Region

End Class
