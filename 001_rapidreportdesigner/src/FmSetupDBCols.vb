' Shows the runner instance's columns in an editable table and writes the edited captions back to
' them. Load builds a four-column table (No, 列名, 型, 見出し) with one row per column. Next rebuilds
' the column collection from the table rows and sets Step to DONE. Back sets Step to SWITCH. Any
' other close leaves Step at CANCEL, which the constructor set, and asks for confirmation first.
' The caller reads Setup.Step after the dialog closes to decide where to go.
Imports teltarix.common
Imports teltarix.table
Imports Style = teltarix.common.Style.MStyle

Public Class FmSetupDBCols
    Inherits UForm

    Public Setup As SetupDB


    Public Sub New()

        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。

    End Sub


    Public Sub New(runner As Runner, setup As SetupDB)

        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        Me.Setup = setup
        ' Step starts as CANCEL so that closing the window any other way than Back or Next counts
        ' as a cancel.
        Me.Setup.[Step] = SetupDB.EStep.CANCEL
        Me.Text = runner.GetTitle()
    End Sub


    Private Sub FmSetupCols_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim p As New UInputTable.InputRecordProvider
        Dim lb As New CLayoutBuilder
        ' The keys "no", "name", "type" and "caption" are the field names that the row-filling
        ' loop and BtnNext_Click read back.
        p.AddField("no", New CCaptionFieldProvider("No", True), lb.Next()).Setting.HorizontalAlignment = UTable.EHAlign.Right
        p.AddField("name", New CCaptionFieldProvider("列名"), lb.Next())
        p.AddField("type", New CCaptionFieldProvider("型"), lb.Next())
        p.AddField(SCM.String(100, ImeMode.Disable, False, Nothing).ImeModeIs(ImeMode.NoControl).KeyIs("caption").CaptionIs("見出し").ImeModeIs(ImeMode.On), lb.Next())
        lb = Nothing
        TblCols.Content.SetRecordProvider(p)
        TblCols.CreateCaption()
        ' The four widths apply in field order: number, name, type, caption.
        TblCols.Cols.SetSize(30, 220, 100, 220)
        TblCols.HeaderContent.Setting = Style.GetTableSetting("_table_header")
        TblCols.HeaderContent.BorderSetting = Style.GetTableBorderSetting("_table_header_border")

        TblCols.SetAutoNumber("no")

        ' One table row is added per column, in the collection's current order.
        For Each col In Me.Setup.Runner.Instance.Cols
            Dim r As UTable.CRecord = TblCols.Content.AddRecord()
            r.Fields("name").Value = col.Name
            r.Fields("type").Value = col.GetTypeName()
            r.Fields("caption").Value = col.Caption
        Next
    End Sub


    Private Sub BtnBack_Click(sender As Object, e As EventArgs) Handles BtnBack.Click
        Me.Setup.[Step] = SetupDB.EStep.SWITCH
        Me.Close()
    End Sub

    Private Sub BtnNext_Click(sender As Object, e As EventArgs) Handles BtnNext.Click

        Dim ncols As New Fetch.Cols()
        For Each rec In Me.TblCols.Content.Records
            ' Each row is matched to its existing Col object by the name field, and that object is
            ' modified and reused.
            Dim col As Fetch.Col = Me.Setup.Runner.Instance.Cols.GetByName(rec.Fields("name").Value)
            ' When normalization yields Nothing, the caption falls back to the column name.
            Dim caption As String = Fetch.NormalizeSymbol(rec.Fields("caption").Value)
            If caption IsNot Nothing Then
                col.Caption = caption
            Else
                col.Caption = col.Name
            End If
            ncols.AddCol(col)
        Next

        ' The new collection replaces the old one, holding exactly the Col objects that appear in
        ' the table rows.
        Me.Setup.Runner.Instance.Cols = ncols


        Me.Setup.[Step] = SetupDB.EStep.DONE
        Me.Close()
    End Sub


    Private Sub FmSetupDBCols_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        If Me.Setup.[Step] = SetupDB.EStep.CANCEL Then
            ' Only a cancel close asks for confirmation. If the user declines, the form stays
            ' open. Back and Next change Step first, so they close without a prompt.
            e.Cancel = Not Runner.ClosingConfirm()
        End If


    End Sub
End Class
