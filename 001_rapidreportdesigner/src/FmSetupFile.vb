''' <summary>
''' Lets the user choose an .xlsx or .csv data file as one step of a setup sequence. It records the
''' file's path, sheet, header origin and column list into the shared Setup object. BtnPath_Click
''' sends the chosen file to _LoadXlsx or _LoadCsv according to its type. Each loader writes
''' Setup.DataSrc and Runner.Instance.Cols only after it has found at least one column name, then
''' calls _Update to refresh the labels. Setup.Step starts as CANCEL, and Back or Next change it to
''' BACK or COLS before closing, so the caller can read which way the user left. Closing while the
''' step is still CANCEL asks Runner.ClosingConfirm, and the form stays open if that returns False.
''' </summary>
Public Class FmSetupFile
    Public Setup As SetupFile

    Public Sub New()
        ' この呼び出しはデザイナーで必要です。
        InitializeComponent()
    End Sub

    Public Sub New(runner As Runner, setup As SetupFile)
        ' この呼び出しはデザイナーで必要です。
        InitializeComponent()

        Me.Setup = setup
        ' Any close other than Back or Next keeps this CANCEL value, which is what makes
        ' FmSetupFile_FormClosing ask for confirmation.
        Me.Setup.Step = SetupFile.EStep.CANCEL

        Me.Text = runner.GetTitle()

        _Update()
    End Sub

    Private Sub BtnPath_Click(sender As Object, e As EventArgs) Handles BtnPath.Click
        '***************************************************
        ' ファイルを選択
        '***************************************************
        Dim dialog As New OpenFileDialog
        dialog.Title = "取り込むファイルを選択してください"
        dialog.AddExtension = True
        dialog.Filter = "データファイル(*.xlsx;*.csv)|*.xlsx;*.csv"
        ' The dialog opens in the last-used data folder.
        dialog.InitialDirectory = Me.Setup.Runner.Controller.Env.DataFileDirectory

        If (dialog.ShowDialog() = DialogResult.OK) Then
            Try
                ' The folder is remembered before loading, so it is kept even if the load below
                ' throws.
                Me.Setup.Runner.Controller.Env.DataFileDirectory = IO.Path.GetDirectoryName(dialog.FileName)

                Dim type = DataSrcFile.GetFileType(dialog.FileName)

                ' A file type other than XLSX or CSV matches no case, so nothing is loaded and no
                ' message is shown.
                Select Case type
                    Case DataSrcFile.EFileType.XLSX
                        _LoadXlsx(dialog.FileName)
                    Case DataSrcFile.EFileType.CSV
                        _LoadCsv(dialog.FileName)
                End Select

            Catch ex As Exception
                ' Reports any exception from opening or parsing either format.
                MessageBox.Show(dialog.FileName + "の読み込みに失敗しました" + vbCrLf + ex.Message, "確認")
            End Try
        End If

        dialog = Nothing
    End Sub

    Private Sub _LoadXlsx(path As String)
        Dim success = False
        Dim data As List(Of List(Of Object))
        Dim sheetName As String
        '***************************************************
        ' Excelシートを選択
        '***************************************************
        Using file = New IO.FileStream(path, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
            ' The stream is opened with FileShare.ReadWrite, so reading is not blocked by another
            ' process that holds the file open for writing.
            Dim book = New NPOI.XSSF.UserModel.XSSFWorkbook(file)
            Dim form = New FmSetupFileSheet(book)

            form.ShowDialog()

            Dim sheet = form.SelectedSheet
            form.Dispose()

            ' With no sheet selected, Return leaves the sub before the success check, so the
            ' "列名を取得できません" message is not shown.
            If (sheet Is Nothing) Then
                Return
            End If
            '***************************************************
            ' データを読み込み
            '***************************************************
            data = Fetch.ReadXlsxSheet(sheet, 50)
            ' The sheet name is taken while still inside the Using block that owns the workbook
            ' stream.
            sheetName = sheet.SheetName
        End Using

        ' At least one row with at least one cell is required, because FmSetupFilePos sizes its
        ' table from data(0).
        If (data.Count > 0 AndAlso data(0).Count > 0) Then
            '***************************************************
            ' 基点をユーザーに確認
            '***************************************************
            Dim form = New FmSetupFilePos(data)

            form.ShowDialog()

            Dim result As FmSetupFilePos.ResultClass = form.Result
            form.Dispose()

            ' A Nothing result comes from leaving FmSetupFilePos without a successful Next. Return
            ' keeps Setup unchanged and shows no error.
            If (result Is Nothing) Then
                Return
            End If

            Me.Setup.DataSrc.Path = path
            Me.Setup.DataSrc.SheetName = sheetName

            ' These are the focused record index and field key from FmSetupFilePos. For example,
            ' choosing the third cell of the second row gives PosRow 1 and PosCol 2.
            Me.Setup.DataSrc.PosRow = result.PosRow
            Me.Setup.DataSrc.PosCol = result.PosCol

            Me.Setup.Runner.Instance.Cols = result.Cols

            _Update()

            success = True
        End If

        If (success = False) Then
            MessageBox.Show("列名を取得できません")
        End If
    End Sub

    Private Sub _LoadCsv(path As String)
        Dim success = False
        Dim data As List(Of List(Of Object))
        '***************************************************
        ' データを読み込み
        '***************************************************
        Using reader = New IO.StreamReader(path, System.Text.Encoding.GetEncoding("shift-jis"))
            ' The CSV is always decoded as Shift_JIS, whatever encoding the file actually uses.
            data = Fetch.ReadCsv(reader)
        End Using

        ' Unlike XLSX, there is no position dialog here: the header is always the first row,
        ' starting at the first column.
        If (data.Count > 0) Then
            Dim colsMap = New Hashtable()
            Dim cols = New Fetch.Cols()
            '***************************************************
            ' 列見出しを取得
            '***************************************************
            For i = 0 To data(0).Count - 1
                ' Names that normalise to Nothing are skipped, and for duplicates only the first
                ' occurrence is kept. For example, headers A, A, B give the columns A and B.
                Dim colname = Fetch.NormalizeSymbol(data(0)(i))

                If (colname IsNot Nothing AndAlso
                    colsMap.ContainsKey(colname) = False) Then
                    colsMap.Add(colname, i)
                    cols.AddCol(colname)
                End If
            Next

            If (colsMap.Count > 0) Then
                Me.Setup.DataSrc.Path = path
                ' For a CSV, the sheet name is set to Nothing and the origin to (0,0). _Update
                ' clears the sheet and position labels for non-XLSX paths.
                Me.Setup.DataSrc.SheetName = Nothing
                Me.Setup.DataSrc.PosRow = 0
                Me.Setup.DataSrc.PosCol = 0
                Me.Setup.Runner.Instance.Cols = cols

                _Update()

                success = True
            End If
        End If

        If (success = False) Then
            MessageBox.Show("列名を取得できません")
        End If
    End Sub

    Private Sub _Update()
        Me.LblPath.Text = Me.Setup.DataSrc.Path

        ' When Path is Nothing, the sheet and position labels are left as they are.
        If (Me.Setup.DataSrc.Path IsNot Nothing) Then
            Dim type = DataSrcFile.GetFileType(Me.Setup.DataSrc.Path)

            If (type = DataSrcFile.EFileType.XLSX) Then
                Me.LblSheetName.Text = Me.Setup.DataSrc.SheetName
                ' The position is shown as (column, row).
                Me.LblPos.Text = "(" & Me.Setup.DataSrc.PosCol & ", " & Me.Setup.DataSrc.PosRow & ")"
            Else
                Me.LblSheetName.Text = Nothing
                Me.LblPos.Text = Nothing
            End If
        End If
    End Sub

    Private Sub BtnBack_Click(sender As Object, e As EventArgs) Handles BtnBack.Click
        '***************************************************
        ' ステップを戻します
        '***************************************************
        Me.Setup.Step = SetupFile.EStep.BACK
        Me.Close()
    End Sub

    Private Sub BtnNext_Click(sender As Object, e As EventArgs) Handles BtnNext.Click
        '***************************************************
        ' ファイルが選択されているか
        '***************************************************
        If (Me.Setup.DataSrc.Path Is Nothing) Then
            MessageBox.Show("ファイルが選択されていません")
            Me.BtnPath.Select()
            Return
        End If
        '***************************************************
        ' ステップを進めます
        '***************************************************
        Me.Setup.Step = SetupFile.EStep.COLS
        Me.Close()
    End Sub

    Private Sub FmSetupFile_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Back and Next set Step before calling Close, so only other closes reach the
        ' confirmation.
        If (Me.Setup.Step = SetupFile.EStep.CANCEL) Then
            e.Cancel = (Runner.ClosingConfirm() = False)
        End If
    End Sub
End Class
