Imports jp.co.teltarix.report
Imports jp.co.teltarix.report.renderer.gdi

''' <summary>
''' プレビュー画面。帳票を取得したデータで埋めてページごとに表示し、印刷もできる。
''' </summary>
Public Class FmPrintPreview

    ''' <summary>実行環境</summary>
    Public Runner As Runner

    ''' <summary>帳票デザイン</summary>
    Public ReportDesign As ReportDesign

    ''' <summary>帳票に渡すデータ</summary>
    Public DataCompound As DataCompound

    ''' <summary>表示しているページ</summary>
    Public Pages As ReportPages = Nothing

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Only references are stored here; the pages are built when the form loads.
    ''' </summary>
    Public Sub New(ByVal runner As Runner, ByVal reportDesign As ReportDesign, ByVal dataCompound As DataCompound)
        InitializeComponent()
        Me.Runner = runner
        Me.ReportDesign = reportDesign
        Me.DataCompound = dataCompound
        Me.Text = runner.GetTitle() & " - プレビュー"
    End Sub

    Private Sub FmPrintPreview_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' With the designer constructor there is no Runner, so nothing is built.
        If Me.Runner Is Nothing Then Return
        ' The runner method answers "preview" while the pages are shown.
        Me.Runner.Controller.Env.GetRunnerMethod().Instance.Format = "preview"
        ' Pages are built after the format is set, so whatever reads the runner method during page
        ' building sees "preview".
        Me.Pages = Me.Runner.GetPages(Me.ReportDesign, Me.DataCompound)

        ' The renderer and background settings used are the designer environment's, so the
        ' background image shows under the pages.
        PrintPreview.SetUp(Me.Pages, Me.Runner.Controller.Env.RendererSetting, Me.Runner.Controller.Env.BackgroundSetting)
        ' The page, zoom, search and multi-page controls are bound to PrintPreview only after it
        ' has its pages.
        PrintPreviewPage.Init(PrintPreview)
        PrintPreviewZoom.Init(PrintPreview)
        PrintPreviewSearch.Init(PrintPreview)
        PrintPreviewSearchPanel.Init(PrintPreview)
        PrintPreviewMultiPage.Init(PrintPreview)
        Slider.PrintPreview = PrintPreview
        PrintPreview.AutoZoomFitWidth = True
    End Sub

    Private Sub FmPrintPreview_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        If Me.Runner Is Nothing Then Return
        ' The format is cleared when the window closes, so a later run outside the preview does
        ' not see "preview".
        Me.Runner.Controller.Env.GetRunnerMethod().Instance.Format = Nothing
    End Sub

    Private Sub BtnPrint_Click(sender As Object, e As EventArgs) Handles BtnPrint.Click
        ' The pages already shown are printed; the data is not fetched again.
        Print(Me.Runner, Me.Pages, True)
    End Sub

    Private Sub BtnClose_Click(sender As Object, e As EventArgs) Handles BtnClose.Click
        Close()
    End Sub

    Private Sub FmPrintPreview_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then Close()
    End Sub

    ''' <summary>
    ''' 一覧表示と1ページ表示を切り替える
    ''' </summary>
    Private Sub ChkMultiPage_CheckedChanged(sender As Object, e As EventArgs) Handles ChkMultiPage.CheckedChanged
        ' Exactly one of the two views is visible at a time.
        PrintPreviewMultiPage.Visible = ChkMultiPage.Checked
        PrintPreview.Visible = Not ChkMultiPage.Checked
    End Sub

    ''' <summary>
    ''' 一覧でページをクリックしたらそのページを1ページ表示する
    ''' </summary>
    Private Sub PrintPreviewMultiPage_PageClicked(sender As Object, pageIndex As Integer) Handles PrintPreviewMultiPage.PageClicked
        ' Unchecking raises CheckedChanged, which switches to the single-page view. pageIndex is
        ' not read here.
        ChkMultiPage.Checked = False
    End Sub

    Private Sub PrintPreviewSearch_Searched(sender As Object, text As String, pageIndexes As List(Of Integer)) Handles PrintPreviewSearch.Searched
        ' The search panel repeats the same text; the page indexes found are not used here.
        PrintPreviewSearchPanel.Search(text)
    End Sub

    ''' <summary>
    ''' ページを印刷する。showDialog が True なら印刷ダイアログを出し、キャンセルされたら False を返す。
    ''' 印刷中は runner メソッドの format が "print" になる。
    ''' </summary>
    Public Shared Function Print(ByVal runner As Runner, ByVal pages As ReportPages, ByVal showDialog As Boolean) As Boolean
        Dim runnerMethod As RunnerMethod = runner.Controller.Env.GetRunnerMethod()
        ' The caller's format is saved so Finally can restore it. From the preview it is
        ' "preview"; from FmFetch it is whatever the runner method held.
        Dim format As String = runnerMethod.Instance.Format
        Try
            runnerMethod.Instance.Format = "print"
            ' The Printer is created before the dialog, so the dialog's choices are made on its
            ' PrintDocument.
            Dim printer As New Printer(pages, runner.Controller.Env.RendererSetting)
            If runner.Controller.Env.ReportRunnerFilePath IsNot Nothing Then
                printer.PrintDocument.DocumentName = IO.Path.GetFileNameWithoutExtension(runner.Controller.Env.ReportRunnerFilePath)
            End If
            If showDialog Then
                Using dlg As New PrintDialog()
                    dlg.Document = printer.PrintDocument
                    dlg.UseEXDialog = True
                    ' A cancelled dialog returns False without printing, and Finally still
                    ' restores the format.
                    If dlg.ShowDialog() <> DialogResult.OK Then
                        Return False
                    End If
                End Using
            End If
            ' With showDialog False, printing uses the PrintDocument's current settings without
            ' asking.
            printer.Print()
            Return True
        Finally
            ' From the preview the format goes back to "preview".
            runnerMethod.Instance.Format = format
        End Try
    End Function

End Class
