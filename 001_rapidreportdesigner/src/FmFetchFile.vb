' Lets the user choose an xlsx or csv data file for the report and keeps the choice in a FetchFile
' object. The Path button picks a handler by file type. For xlsx, a sheet dialog is followed by a
' column/row position dialog. For csv, the first row must yield at least one column name. Both
' handlers store the result with FetchFile.Set and then call _Update, which refreshes the labels
' and the Reset button. _FillParam hands the stored settings to the caller under the key "file".
Imports System.IO
Imports System.Text
Imports teltarix.table

Public Class FmFetchFile
    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub New(runner As Runner, param As Hashtable)
        MyBase.New(runner, param)
        InitializeComponent()

        '帳票名設定
        Me.LblCaption.Text = runner.Instance.ReportDesc("caption")

        ' The FetchFile starts from the report's data source file and the incoming parameters, and
        ' _Update shows that starting state.
        _FetchFile = New FetchFile(runner.Instance.DataSrcFile, param)

        _Update()
    End Sub

    Private _FetchFile As FetchFile

    Private Sub BtnPath_Click(sender As Object, e As EventArgs) Handles BtnPath.Click
        Dim dlg As OpenFileDialog = New OpenFileDialog()
        dlg.Title = "取り込むファイルを選択してください"
        dlg.AddExtension = True
        dlg.Filter = "データファイル(*.xlsx;*.csv)|*.xlsx;*.csv"
        ' The dialog opens on the folder and file name currently held by _FetchFile.
        dlg.InitialDirectory = Path.GetDirectoryName(_FetchFile.Path)
        dlg.FileName = Path.GetFileName(_FetchFile.Path)
        If dlg.ShowDialog() = DialogResult.OK Then
            Try
                ' Any other file type does nothing. A failure anywhere below shows a message
                ' before Set is reached, so _FetchFile keeps its earlier values.
                Select Case DataSrcFile.GetFileType(dlg.FileName)
                    Case DataSrcFile.EFileType.XLSX
                        _LoadXlsx(dlg.FileName)
                    Case DataSrcFile.EFileType.CSV
                        _LoadCsv(dlg.FileName)
                End Select
            Catch ex As Exception
                MessageBox.Show(dlg.FileName & "の読み込みに失敗しました" & vbCrLf & ex.Message, "確認")
            End Try
        End If
        dlg = Nothing
    End Sub
    Private Sub _LoadXlsx(path As String)
        Dim find As Boolean = False

        Dim data As List(Of List(Of Object))
        Dim sheetName As String
        ' FileShare.ReadWrite allows reading a workbook that another program still has open for
        ' writing.
        Using fs As New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Dim excel As New NPOI.XSSF.UserModel.XSSFWorkbook(fs)

            '利用するシートの選択
            Dim frm As FmSetupFileSheet = New FmSetupFileSheet(excel, _FetchFile.SheetName)
            frm.ShowDialog()
            Dim sheet As NPOI.XSSF.UserModel.XSSFSheet = frm.SelectedSheet
            frm.Dispose()
            ' Cancelling sheet selection returns quietly, without the column-name message.
            If sheet Is Nothing Then
                Return
            End If

            'シートの読み込み
            data = Fetch.ReadXlsxSheet(sheet, 50)
            sheetName = sheet.SheetName
        End Using
        ' The position dialog needs at least one row holding at least one cell.
        If data.Count > 0 AndAlso data(0).Count > 0 Then
            Dim frmPos As FmSetupFilePos = New FmSetupFilePos(data, _FetchFile.PosCol, _FetchFile.PosRow)
            frmPos.ShowDialog()
            frmPos.Dispose()
            ' A Nothing result means the position dialog was cancelled.
            If frmPos.Result Is Nothing Then
                Return
            End If

            '結果を反映
            _FetchFile.Set(path, sheetName, frmPos.Result.PosCol, frmPos.Result.PosRow)
            _Update()

            find = True
        End If

        If find = False Then
            MessageBox.Show("列名を取得できません")
        End If
    End Sub
    Private Sub _LoadCsv(path As String)
        Dim find As Boolean = False

        Dim data As List(Of List(Of Object))
        ' CSV text is decoded as Shift-JIS.
        Using excel As New StreamReader(path, Encoding.GetEncoding("shift-jis"))
            data = Fetch.ReadCsv(excel)
        End Using
        If data.Count > 0 Then
            Dim cols As Hashtable = New Hashtable()
            Dim fcols As Fetch.Cols = New Fetch.Cols()
            ' Header cells are normalized, and Nothing or duplicate symbols are skipped. The file
            ' counts as usable if at least one distinct symbol remains.
            For i As Integer = 0 To data(0).Count - 1
                Dim symbol As String = Fetch.NormalizeSymbol(data(0)(i))
                If symbol IsNot Nothing AndAlso cols.ContainsKey(symbol) = False Then
                    cols.Add(symbol, i)
                    fcols.AddCol(symbol)
                End If
            Next
            If cols.Count > 0 Then
                ' A CSV has no sheet, so the sheet is stored as Nothing and the position as (0,
                ' 0).
                _FetchFile.Set(path, Nothing, 0, 0)
                _Update()

                find = True
            End If
        End If

        If find = False Then
            MessageBox.Show("列名を取得できません")
        End If
    End Sub

    Private Sub BtnReset_Click(sender As Object, e As EventArgs) Handles BtnReset.Click
        _FetchFile.Reset()

        _Update()
    End Sub

    Protected Overrides Sub _FillParam(param As Hashtable)
        Dim p As Hashtable = _FetchFile.GetParam()
        If p IsNot Nothing Then
            ' Hashtable.Add throws if "file" is already present in param.
            param.Add("file", p)
        End If
    End Sub
    Private Sub _Update()
        LblPath.Text = _FetchFile.Path
        Dim typ As DataSrcFile.EFileType = DataSrcFile.GetFileType(_FetchFile.Path)
        ' Sheet name and position are shown only for xlsx files and cleared otherwise.
        If typ = DataSrcFile.EFileType.XLSX Then
            LblSheetName.Text = _FetchFile.SheetName
            LblPos.Text = "(" & _FetchFile.PosCol & ", " & _FetchFile.PosRow & ")"
        Else
            LblSheetName.Text = Nothing
            LblPos.Text = Nothing
        End If

        ' Reset is enabled only while FetchFile reports a change.
        BtnReset.Enabled = _FetchFile.Modified()
    End Sub
End Class
