Imports jp.co.teltarix.report
Imports jp.co.teltarix.report.data
Imports teltarix.common

''' <summary>
''' データ取得画面の基底クラス。派生クラスが _FillParam でパラメータを作り、
''' ここでデータを取得してプレビュー、印刷、PDF出力、Excel出力を行う。
''' </summary>
Public Class FmFetch

    ''' <summary>
    ''' 実行環境
    ''' </summary>
    Public Runner As Runner

    ''' <summary>
    ''' Only the designer uses this constructor; Runner stays Nothing, which the Load handler here
    ''' does not check.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The base constructor does not read param. FmFetchDBBuild and FmFetchDBEdit read it to show
    ''' the parameters saved by the last run again.
    ''' </summary>
    Public Sub New(ByVal runner As Runner, ByVal param As Hashtable)
        InitializeComponent()
        Me.Runner = runner
        ' Closing the window any way other than the back button ends the run.
        Me.Runner.Step = rapidreport.designer.Runner.EStep.CANCEL
        Me.Text = runner.GetTitle()
    End Sub

    ''' <summary>
    ''' 実行ボタンを下端に並べ直す。派生フォームの InitializeComponent が基底のボタンをもう一度
    ''' 拡大縮小する（Mono）ため、位置を画面の大きさから決める。
    ''' </summary>
    Private Sub FmFetch_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Buttons are placed right to left with a 12 px margin and a 6 px gap. With a client width
        ' of 800 and 75 px buttons, BtnClose starts at x 713, BtnExcel at 632 and BtnPdf at 551.
        Dim x As Integer = Me.ClientSize.Width - 12
        For Each b As Button In New Button() {BtnClose, BtnExcel, BtnPdf, BtnPrint, BtnPreview}
            x -= b.Width
            ' Each button's bottom edge sits 12 px above the client bottom, whatever its height.
            b.Location = New Point(x, Me.ClientSize.Height - 12 - b.Height)
            x -= 6
        Next
        ' BtnDesign sits alone at the bottom left, away from the run buttons.
        BtnDesign.Location = New Point(12, Me.ClientSize.Height - 12 - BtnDesign.Height)
    End Sub

    '-------------------------------------------------
    ' パラメータの作成
    ' 内容：派生クラスが画面の内容をパラメータに書き込む
    '-------------------------------------------------
    Protected Overridable Sub _FillParam(ByVal param As Hashtable)
    End Sub

    ''' <summary>
    ''' 画面の内容からパラメータを作り、保存してからデータを取得する。
    ''' 取得に失敗した場合、データが無い場合はメッセージを出して Nothing を返す。
    ''' </summary>
    Protected Function _CreateDataCompound() As DataCompound
        ' If edit validation fails, nothing is saved or fetched.
        If Not Me.RaiseEditedValidate() Then
            Return Nothing
        End If

        ' A fresh table on every click keeps the derived forms' param.Add calls from hitting keys
        ' left by an earlier click, since Hashtable.Add throws on a duplicate key.
        Dim param As New Hashtable
        _FillParam(param)
        ' Saving comes before the fetch, so the entered conditions are kept even when the fetch
        ' fails or finds no rows.
        Me.Runner.SaveParam(param)

        Dim ds As IReportDataSource
        Try
            Using Me.WaitCursorBlock()
                ds = Me.Runner.GetDataSource(param)
            End Using
        Catch ex As RunnerException
            MessageBox.Show(ex.Message, "確認")
            Return Nothing
        End Try

        If ds.Size = 0 Then
            MessageBox.Show("該当するデータがありません", "確認")
            Return Nothing
        End If

        ' The data and the global variables both come from the same param that was just saved.
        Return New DataCompound(ds, GetGlobalScope(param))
    End Function

    ''' <summary>
    ''' パラメータの "global" に書かれたグローバル変数の一覧を返す。無ければ空の一覧。
    ''' </summary>
    Public Shared Function GetGlobalScope(ByVal param As Hashtable) As ArrayList
        ' A missing "global" key, or a value that is not an ArrayList, gives an empty list, so
        ' callers never get Nothing.
        If param IsNot Nothing AndAlso TypeOf param("global") Is ArrayList Then
            Return param("global")
        End If
        Return New ArrayList
    End Function

    Private Sub BtnPreview_Click(sender As Object, e As EventArgs) Handles BtnPreview.Click
        Dim dc As DataCompound = _CreateDataCompound()
        If dc IsNot Nothing Then
            Me.Runner.ExecutePreview(dc)
        End If
    End Sub

    Private Sub BtnPrint_Click(sender As Object, e As EventArgs) Handles BtnPrint.Click
        Dim dc As DataCompound = _CreateDataCompound()
        If dc IsNot Nothing Then
            ' The print dialog is shown; if it is cancelled, Print returns False and nothing else
            ' happens.
            FmPrintPreview.Print(Me.Runner, Me.Runner.GetPages(dc), True)
        End If
    End Sub

    Private Sub BtnPdf_Click(sender As Object, e As EventArgs) Handles BtnPdf.Click
        ' The output method is bound to the Runner held at click time; _Output supplies the pages
        ' and the chosen path.
        _Output("PDFファイル(*.pdf)|*.pdf", AddressOf Me.Runner.ExecuteOutputPdf)
    End Sub

    Private Sub BtnExcel_Click(sender As Object, e As EventArgs) Handles BtnExcel.Click
        _Output("Excelファイル(*.xlsx)|*.xlsx", AddressOf Me.Runner.ExecuteOutputExcel)
    End Sub

    ''' <summary>
    ''' データを取得し、尋ねた出力先へ write で書き出す。
    ''' </summary>
    Private Sub _Output(ByVal filter As String, ByVal write As Action(Of ReportPages, String))
        ' Data is fetched before the save dialog, so a failed or empty fetch ends without asking
        ' for a path.
        Dim dc As DataCompound = _CreateDataCompound()
        If dc IsNot Nothing Then
            Dim path As String = _AskOutputPath(filter)
            If path IsNot Nothing Then
                Try
                    Using Me.WaitCursorBlock()
                        write(Me.Runner.GetPages(dc), path)
                    End Using
                    MessageBox.Show(path & "を保存しました", "確認")
                Catch ex As Exception
                    MessageBox.Show(path & "の保存に失敗しました" & vbCrLf & ex.Message, "確認")
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' 出力先を尋ねる。既定の名前は設定ファイルと同じ名前。キャンセルなら Nothing。
    ''' </summary>
    Private Function _AskOutputPath(ByVal filter As String) As String
        Dim dlg As New SaveFileDialog()
        dlg.AddExtension = True
        dlg.Filter = filter
        dlg.InitialDirectory = Me.Runner.Controller.Env.ExportDirectory
        If Me.Runner.Controller.Env.ReportRunnerFilePath IsNot Nothing Then
            ' The report file name without its extension is the default; AddExtension adds the
            ' filter's .pdf or .xlsx.
            dlg.FileName = IO.Path.GetFileNameWithoutExtension(Me.Runner.Controller.Env.ReportRunnerFilePath)
        End If
        If dlg.ShowDialog() = DialogResult.OK Then
            ' The chosen folder becomes the starting folder for the next export.
            Me.Runner.Controller.Env.ExportDirectory = IO.Path.GetDirectoryName(dlg.FileName)
            Return dlg.FileName
        End If
        Return Nothing
    End Function

    Private Sub BtnDesign_Click(sender As Object, e As EventArgs) Handles BtnDesign.Click
        ' DESIGN is set before closing; every other way out leaves the CANCEL set in the
        ' constructor.
        Me.Runner.Step = rapidreport.designer.Runner.EStep.DESIGN
        Close()
    End Sub

    Private Sub BtnClose_Click(sender As Object, e As EventArgs) Handles BtnClose.Click
        ' Step stays CANCEL, so closing here ends the run.
        Close()
    End Sub

End Class
