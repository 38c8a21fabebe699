Imports jp.co.teltarix.report
Imports jp.co.teltarix.report.data

''' <summary>
''' コマンドラインから画面を出さずに実行する（-preview, -print, -print-nodialog, -pdf, -excel）。
''' 設定ファイル(.rrrn)とパラメータファイルを読み込み、データを取得して出力する。
''' 戻り値は Main の RETURNCODE_*。読み込みや取得の失敗は例外のまま Main に返す（RETURNCODE_ERROR）。
''' </summary>
Public MustInherit Class SilentRunner

    Public Shared Function Preview() As SilentRunner
        ' Each factory returns a new runner; the subclass chosen decides only the final output
        ' step in _Run, while loading, parameters and the empty-data check are shared in Run.
        Return New PreviewRunner
    End Function

    Public Shared Function Print() As SilentRunner
        Return New PrintRunner(True)
    End Function

    Public Shared Function PrintNoDialog() As SilentRunner
        ' False skips the print dialog; Print passes True to show it.
        Return New PrintRunner(False)
    End Function

    Public Shared Function OutputPdf() As SilentRunner
        Return New OutputPdfRunner
    End Function

    Public Shared Function OutputExcel() As SilentRunner
        Return New OutputExcelRunner
    End Function

    Public Function Run(ByVal runner As Runner) As Integer
        ' The settings file is loaded and applied first; the parameter file and the data source
        ' are read only after that.
        runner.LoadInstance(runner.ExecuteOptions.ReportRunnerFilePath)
        runner.ApplyInstance()

        ' A missing parameter file means a run with no conditions or overrides.
        Dim param As Hashtable = runner.LoadParam(runner.ExecuteOptions.ParamFilePath)
        If param Is Nothing Then
            param = New Hashtable
        End If

        Dim ds As IReportDataSource
        Try
            ds = runner.GetDataSource(param)
        Catch ex As RunnerException
            ' A RunnerException's message goes to the console and the same exception is rethrown,
            ' so Main still sees the failure; other exceptions pass up without the message
            ' printed.
            Console.WriteLine(ex.Message)
            Throw
        End Try

        ' Zero records ends the run with RETURNCODE_NODATA before _Run, so nothing is previewed,
        ' printed or written.
        If ds.Size = 0 Then
            Console.WriteLine("該当するデータがありません")
            Return RETURNCODE_NODATA
        End If

        ' The same parameter table also feeds FmFetch.GetGlobalScope, and that scope travels with
        ' the data source in the DataCompound handed to the subclass.
        Return _Run(runner, New DataCompound(ds, FmFetch.GetGlobalScope(param)))
    End Function

    Protected MustOverride Function _Run(ByVal runner As Runner, ByVal dc As DataCompound) As Integer

    Private Class PreviewRunner
        Inherits SilentRunner
        Protected Overrides Function _Run(ByVal runner As Runner, ByVal dc As DataCompound) As Integer
            runner.ExecutePreview(dc)
            Return RETURNCODE_OK
        End Function
    End Class

    Private Class PrintRunner
        Inherits SilentRunner
        Private _ShowDialog As Boolean
        Public Sub New(ByVal showDialog As Boolean)
            _ShowDialog = showDialog
        End Sub
        Protected Overrides Function _Run(ByVal runner As Runner, ByVal dc As DataCompound) As Integer
            ' Pages are built from the data first; a False result from FmPrintPreview.Print
            ' becomes RETURNCODE_CANCELED.
            If FmPrintPreview.Print(runner, runner.GetPages(dc), _ShowDialog) Then
                Return RETURNCODE_OK
            End If
            Return RETURNCODE_CANCELED
        End Function
    End Class

    Private Class OutputPdfRunner
        Inherits SilentRunner
        Protected Overrides Function _Run(ByVal runner As Runner, ByVal dc As DataCompound) As Integer
            ' Pages are built from the data, then written to the output path taken from the
            ' execute options.
            runner.ExecuteOutputPdf(runner.GetPages(dc), runner.ExecuteOptions.PdfOutputPath)
            Return RETURNCODE_OK
        End Function
    End Class

    Private Class OutputExcelRunner
        Inherits SilentRunner
        Protected Overrides Function _Run(ByVal runner As Runner, ByVal dc As DataCompound) As Integer
            runner.ExecuteOutputExcel(runner.GetPages(dc), runner.ExecuteOptions.ExcelOutputPath)
            Return RETURNCODE_OK
        End Function
    End Class

End Class
