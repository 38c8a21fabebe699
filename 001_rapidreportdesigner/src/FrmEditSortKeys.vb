' Dialog for editing a report's sort keys as comma-separated text. A table lists the context's
' field and derived-value keys, each with ascending and descending buttons. The buttons append the
' key to the text box, with a "^" prefix for descending. Each text change greys out the buttons of
' keys already in the text and enables OK. OK stores the parsed keys in Result before closing;
' Cancel and Escape close with Result left Nothing, which tells the caller nothing was confirmed.
Imports teltarix.common
Imports teltarix.common.Style
Imports teltarix.table
Imports teltarix.common.SCM


Partial Public Class FrmEditSortKeys

    Inherits UForm

#Region "result class"

    ''' <summary>
    ''' Carries the confirmed key list back to the caller; a non-Nothing Result means OK was
    ''' pressed.
    ''' </summary>
    Public Class ResultClass
        Public Keys As ArrayList
        Public Sub New(ByVal keys As ArrayList)
            Me.Keys = keys
        End Sub
    End Class


#End Region

#Region "入力変数"

    ''' <summary>
    ''' 処理完了時に設定されます。
    ''' </summary>
    Public Result As ResultClass = Nothing

    ' キー
    Public Keys As ArrayList
    ' コンテキスト
    Public Context As EditContext

#End Region

#Region "シンプルフォームオーバーライド"

    ''' <summary>
    ''' コンストラクタ
    ''' </summary>
    Public Sub New()

        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。

    End Sub

    ''' <summary>
    ''' コンストラクタ
    ''' </summary>
    Public Sub New(ByVal keys As ArrayList, ByVal caption As String, ByVal context As EditContext)

        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        Me.Keys = keys
        ' The caption passed in becomes the window title.
        Me.Text = caption
        Me.Context = context

    End Sub

#End Region

#Region "フォームイベント"

    ''' <summary>
    ''' フォーム初期化
    ''' </summary>
    ''' <param name="cancel">処理を中断する場合trueを設定します。</param>
    Private Sub FmEditGroup_SafeInit(ByVal sender As UForm, ByRef cancel As Boolean) Handles Me.SafeInit

        ' テーブル初期化
        Dim p As UInputTable.InputRecordProvider = New UInputTable.InputRecordProvider
        ' Each sch.Next gives the next layout slot, so the fields sit in the order they are added:
        ' column, ascending, descending.
        Dim sch As New CLayoutBuilder
        ' The column caption is merged through to the add_desc field, and the two button fields
        ' create no caption of their own.
        p.AddField("col", New CFieldProvider("列"), sch.Next).MergeCaption = "add_desc"
        p.AddField("add_asc", New CButtonFieldProvider("昇順"), sch.Next).CreateCaption = False
        p.AddField("add_desc", New CButtonFieldProvider("降順"), sch.Next).CreateCaption = False
        sch = Nothing
        TblCols.Content.SetRecordProvider(p)
        TblCols.Content.Setting = MStyle.GetTableSetting("_cols_list")
        TblCols.CreateCaption()
        ' Widths follow the field order: column 180, then 40 for each button.
        TblCols.Cols.SetSize(New Integer() {180, 40, 40})
        TblCols.KeyboardOperation.TabBehavior = CKeyboardOperation.EBehavior.ROW

        Dim c As EditContext.FieldHelp
        ' Only FIELD and DERIVED_VAL entries become selectable rows; every other field type is
        ' skipped.
        For Each c In Me.Context.CollectFields.List
            Select Case c.Type
                Case EditContext.EFieldType.FIELD, EditContext.EFieldType.DERIVED_VAL
                    TblCols.Content.AddRecord().Fields("col").Value = c.Key
                Case Else
                    Continue For
            End Select
        Next

    End Sub

    ''' <summary>
    ''' フォームの読み込み
    ''' </summary>
    Private Sub FmEditGroup_SafeLoad(ByVal sender As UForm) Handles Me.SafeLoad

        ' Setting Text raises TextChanged, which enables OK, so OK is disabled afterwards and
        ' stays off until the user makes a change.
        Me.TxtKeys.Text = MPropertyUtil.ArrayToStr(Me.Keys)
        Me.BtnOK.Enabled = False

    End Sub

    Private Sub TblCols_FieldButtonClick(ByVal field As UTable.CField) Handles TblCols.FieldButtonClick

        Select Case field.Key
            Case "add_asc"
                Dim t As String = TxtKeys.Text
                If t IsNot Nothing Then t = t.Trim
                ' A comma is added only when the trimmed text is non-empty, so adding "b" to "a"
                ' gives "a,b" and adding it to blank text gives "b".
                If t.Length > 0 Then
                    t = t & "," & field.Record.Fields("col").Value
                Else
                    t = t & field.Record.Fields("col").Value
                End If
                TxtKeys.Text = t
            Case "add_desc"
                Dim t As String = TxtKeys.Text
                If t IsNot Nothing Then t = t.Trim
                If t.Length > 0 Then
                    ' Descending keys carry a "^" prefix, so pressing the descending button for
                    ' "b" after "a" gives "a,^b".
                    t = t & ",^" & field.Record.Fields("col").Value
                Else
                    t = t & "^" & field.Record.Fields("col").Value
                End If
                TxtKeys.Text = t
        End Select

    End Sub

    Private Sub TxtKeys_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles TxtKeys.TextChanged
        ' Each entry is passed through StripSortKey before the row values are checked against it.
        Dim m As New ArrayList
        For Each a In MPropertyUtil.StrToArray(TxtKeys.Text)
            m.Add(MPropertyUtil.StripSortKey(a))
        Next
        ' RenderBlock wraps the per-row setting changes, which are all applied inside one block.
        Using Me.TblCols.RenderBlock()
            For Each r As UTable.CRecord In Me.TblCols.Content.Records
                ' A key already in the text disables both of its buttons, so the same column
                ' cannot be added twice through the table; editing the text by hand re-enables
                ' them.
                If m.Contains(r.Fields("col").Value) Then
                    r.Fields("add_asc").Setting.Editable = UTable.EAllow.DISABLED
                    r.Fields("add_desc").Setting.Editable = UTable.EAllow.DISABLED
                Else
                    r.Fields("add_asc").Setting.Editable = UTable.EAllow.ENABLED
                    r.Fields("add_desc").Setting.Editable = UTable.EAllow.ENABLED
                End If
            Next
        End Using
        ' Any text change, including one made by the buttons, allows the result to be confirmed.
        Me.BtnOK.Enabled = True
    End Sub

    Private Sub FrmEditText_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown

        Select Case e.KeyCode
            ' Escape closes without setting Result, the same as Cancel.
            Case System.Windows.Forms.Keys.Escape
                Me.Close()
        End Select

    End Sub

    Private Sub BtnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnOK.Click

        ' The text is parsed again here, so any hand edits in the box are part of the result.
        Result = New ResultClass(MPropertyUtil.StrToArray(TxtKeys.Text))
        Me.Close()

    End Sub

    Private Sub BtnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnCancel.Click

        Me.Close()

    End Sub

#End Region

End Class
