''' <summary>
''' Lets the user pick which columns of the setup's table to fetch, and reports the choice and the
''' next step through the shared SetupPrimaryTable object. SafeInit builds the table layout, and
''' SafeLoad fills one row per schema column, pre-ticked from any earlier selection. Back and OK
''' both copy the ticked rows into ColNames through _Update, then set Step to TABLE or COMMIT before
''' closing.
''' </summary>
Public Class FmQueryBuilderCols
    Inherits teltarix.common.UForm

    Public Sub New()
        MyBase.New()

        ' この呼び出しは
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。

    End Sub

    Public Sub New(setup As QueryBuilder.SetupPrimaryTable)
        MyBase.New()

        ' この呼び出しは
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        Me.Setup = setup
        ' CANCEL is the default outcome; only Back and OK overwrite it, so closing the form any
        ' other way leaves CANCEL.
        Me.Setup.Step = QueryBuilder.SetupPrimaryTable.EStep.CANCEL
    End Sub

    Public Setup As QueryBuilder.SetupPrimaryTable

    Private Sub FmSqlBuilderCols_SafeInit(sender As teltarix.common.UForm, ByRef cancel As Boolean) Handles Me.SafeInit
        Dim provider As New UInputTable.InputRecordProvider
        Dim lb As New teltarix.table.CLayoutBuilder
        provider.AddField("chk_select", New teltarix.table.CCheckFieldProvider("取得"), lb.Next).Setting.HorizontalAlignment = teltarix.table.UTable.EHAlign.CENTER
        provider.AddField("display", New teltarix.table.CCaptionFieldProvider("列名"), lb.Next)
        ' col_name gets no layout position; it keeps the raw column name for _Update, while
        ' display shows the name plus an order suffix.
        provider.AddField("col_name", New teltarix.table.CFieldProvider)
        lb = Nothing

        Me.TblColNames.Content.SetRecordProvider(provider)
        Me.TblColNames.CreateCaption()

        Me.TblColNames.Cols.SetSize({50, 380})

        Me.TblColNames.HeaderContent.Setting = teltarix.common.Style.MStyle.GetTableSetting("_table_header")
        Me.TblColNames.HeaderContent.BorderSetting = teltarix.common.Style.MStyle.GetTableBorderSetting("_table_header_border")

        Me.TblColNames.Content.Setting = teltarix.common.Style.MStyle.GetTableSetting("_sqlbuilder_list")
    End Sub

    Private Sub FmSqlBuilderCols_SafeLoad(sender As teltarix.common.UForm) Handles Me.SafeLoad
        Dim all_checked As Boolean = True

        Me.LblCaption.Text = "テーブル""" & Me.Setup.TableName & """から取得する列を選択してください。"

        Using Me.TblColNames.RenderBlock
            For Each col In Me.Setup.QueryBuilder.DbSchema.TableMap(Me.Setup.TableName).Cols
                Dim rec = Me.TblColNames.Content.AddRecord
                rec.Fields("col_name").Value = col.Name
                rec.Fields("display").Value = col.Name & Me.Setup.QueryBuilder.Query().GetOrderDisplay(col.Name)

                ' A Nothing list means no earlier choice, so every column starts ticked; otherwise
                ' only the names saved before are ticked.
                If Me.Setup.ColNames Is Nothing OrElse Me.Setup.ColNames.Contains(col.Name) Then
                    rec.Fields("chk_select").Value = True
                Else
                    all_checked = False
                End If
                rec = Nothing
            Next
        End Using

        ' ChkAll is only ever set here, never cleared; it is set when every row was ticked, for
        ' example when ColNames was Nothing.
        If all_checked Then
            Me.ChkAll.Checked = True
        End If
    End Sub

    Private Sub _Update()
        ' A fresh list in table row order replaces the old one, so going Back also keeps the
        ' current ticks for a return visit.
        Me.Setup.ColNames = New List(Of String)
        For Each rec In Me.TblColNames.Content.Records
            If CBool(rec.Fields("chk_select").Value) Then
                Me.Setup.ColNames.Add(CStr(rec.Fields("col_name").Value))
            End If
        Next
    End Sub

    Private Sub BtnBack_Click(sender As Object, e As EventArgs) Handles BtnBack.Click
        Me._Update()

        Me.Setup.Step = QueryBuilder.SetupPrimaryTable.EStep.TABLE

        Me.Close()
    End Sub

    Private Sub BtnOk_Click(sender As Object, e As EventArgs) Handles BtnOk.Click
        Me._Update()

        ' With nothing ticked, Step keeps its current value and the form stays open.
        If Me.Setup.ColNames.Count = 0 Then
            MessageBox.Show("列を必ず1つ以上選択してください。")
            Me.TblColNames.Select()
            Exit Sub
        End If

        Me.Setup.Step = QueryBuilder.SetupPrimaryTable.EStep.COMMIT

        Me.Close()
    End Sub

    Private Sub ChkAll_CheckedChanged(sender As Object, e As EventArgs) Handles ChkAll.CheckedChanged
        ' Changes made before the form reports itself loaded do not touch the rows.
        If Not Me.IsLoaded Then
            Exit Sub
        End If

        Using Me.TblColNames.RenderBlock
            For Each rec In Me.TblColNames.Content.Records
                rec.Fields("chk_select").Value = Me.ChkAll.Checked
            Next
        End Using
    End Sub
End Class
