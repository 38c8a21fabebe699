''' <summary>
'''データテーブルダイアログのクラス
''' </summary>
Public Class FmDataTable
    Inherits teltarix.common.UForm
    ''' コンストラクタ
    Public Sub New()

        ' Windows フォーム デザイナで必要です。
        InitializeComponent()
    End Sub

    ''' コンストラクタ
    ''' <param name="runner">実行環境</param>
    '''<param name="baseDataCompound">参照元データ</param>
    '''<param name="dataCompound">適用後データ</param>
    Public Sub New(runner As Runner, baseDataCompound As DataCompound, dataCompound As DataCompound)

        ' Windows フォーム デザイナで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        Me.Runner = runner
        ' The caller keeps its own references to both compounds; this form only reads them. It
        ' builds a new compound in Result instead of changing either one.
        Me.BaseDataCompound = baseDataCompound
        Me.DataCompound = dataCompound
    End Sub

    ''' <summary>
    ''' 実行環境
    ''' </summary>
    Public Runner As Runner

    ''' <summary>
    ''' 参照元データ
    ''' </summary>
    Public BaseDataCompound As DataCompound


    ''' <summary>
    ''' 適用後データ
    ''' </summary>
    Public DataCompound As DataCompound

    ''' <summary>
    ''' 結果
    ''' </summary>
    Public Result As ResultClass = Nothing

    ''' 結果クラス
    Public Class ResultClass
        ''' <summary>
        ''' This is set only by a successful OK. If Result stays Nothing after the form closes, the
        ''' dialog was cancelled or closed.
        ''' </summary>
        Public DataCompound As DataCompound
    End Class

    ''' <summary>
    ''' フォーム初期化イベント
    ''' </summary>
    ''' <param name="sender">送信元フォーム</param>
    ''' <param name="cancel">キャンセルフラグ</param>
    Private Sub FmDataTable_SafeInit(sender As teltarix.common.UForm, ByRef cancel As Boolean) Handles Me.SafeInit
        '入力テーブル行データプロバイダ作成
        Dim ip As New UInputTable.InputRecordProvider()
        ' sb.Next() is called once per field, in field order, so the select column comes before
        ' the data columns.
        Dim sb As New teltarix.table.CLayoutBuilder()

        '選択列
        ip.AddField(teltarix.common.SCM.MSCM.Bool(Nothing).CaptionIs("選択").KeyIs("_chk_select"), sb.Next())

        'データ列
        For Each col In Runner.Instance.Cols
            ' Each data field is keyed by col.Name and shows col.Caption as its header. SafeLoad
            ' and both exports look fields up by the same col.Name.
            ip.AddField(col.Name, New teltarix.table.CFieldProvider(col.Caption), sb.Next())
        Next
        sb = Nothing

        '選択可能を設定
        TblData.Setting.UserRangeSelectable = True

        'データプロバイダ設定
        TblData.Content.SetRecordProvider(ip)

        'タイトル行作成
        TblData.CreateCaption()

        'サイズ設定
        TblData.Cols(0).Size = 50

    End Sub


    ''' <summary>
    ''' フォームロードイベント
    ''' </summary>
    ''' <param name="sender">送信元フォーム</param>
    Private Sub FmDataTable_SafeLoad(sender As teltarix.common.UForm) Handles Me.SafeLoad
        ' The ticked rows are based on the current compound, but the table lists every row of
        ' BaseDataCompound.
        Dim selectedIndexes As List(Of Integer) = Nothing
        ' If the current compound is already a filter over the base, only its rows start ticked.
        ' Otherwise every row starts ticked.
        If TypeOf DataCompound.DataSource Is FilterDataSource Then
            selectedIndexes = DirectCast(DataCompound.DataSource, FilterDataSource).Indexes
        End If
        ' selectedPos walks through selectedIndexes alongside rowIdx. Rows match only if the list
        ' is ascending. For example, with indexes {1,3} and 4 rows: row 1 matches and selectedPos
        ' becomes 1, then row 3 matches and selectedPos becomes 2.
        Dim selectedPos = 0
        For rowIdx = 0 To BaseDataCompound.DataSource.Size - 1

            'レコードを追加
            Dim rec = TblData.Content.AddRecord()

            ' Table record N always corresponds to source row N, because exactly one record is
            ' added per source row, in order.
            If selectedIndexes IsNot Nothing Then
                If selectedPos < selectedIndexes.Count AndAlso selectedIndexes(selectedPos) = rowIdx Then
                    '選択されている場合
                    rec.Fields("_chk_select").Value = True
                    selectedPos += 1
                End If
            Else
                rec.Fields("_chk_select").Value = True
            End If

            For Each col In Runner.Instance.Cols
                'フィールドに値設定
                rec.Fields(col.Name).Value = _ValueToText(BaseDataCompound.DataSource.Get(rowIdx, col.Name))
            Next
        Next

        ' The "select all" box is set from the rows ticked above.
        _UpdateCheckAll()
    End Sub

    ''' <summary>
    ''' While this is True, ChkAll_CheckedChanged ignores the change. This stops _UpdateCheckAll
    ''' from pushing the box's value back onto every row.
    ''' </summary>
    Private _ChkAllSkip As Boolean = False

    ''' <summary>
    ''' 全選択チェックボックスの状態が変わった時の処理
    ''' </summary>
    ''' <param name="sender">送信元オブジェクト</param>
    ''' <param name="e">イベント引数</param>
    Private Sub ChkAll_CheckedChanged(sender As Object, e As EventArgs) Handles ChkAll.CheckedChanged
        If Not _ChkAllSkip Then
            ' All rows are rewritten inside one RenderBlock scope. Using closes that scope even if
            ' a field assignment throws.
            Using TblData.RenderBlock()
                For Each rec In TblData.Content.Records
                    rec.Fields("_chk_select").Value = ChkAll.Checked
                Next
            End Using
        End If
    End Sub

    ''' <summary>
    ''' データ変更時の処理
    ''' </summary>
    ''' <param name="content">コンテント</param>
    ''' <param name="key">キー</param>
    Private Sub TblData_ContentValidated(content As teltarix.table.UTable.CContent, key As Object) Handles TblData.ContentValidated
        ' This runs after each edit, including ticking or unticking a single row, so the "select
        ' all" box follows the rows.
        _UpdateCheckAll()
    End Sub

    ''' <summary>
    ''' OKボタンクリック時のハンドラ
    ''' </summary>
    ''' <param name="sender">送信元オブジェクト</param>
    ''' <param name="e">イベント引数</param>
    Private Sub BtnOK_Click(sender As Object, e As EventArgs) Handles BtnOK.Click
        ' Nothing means no row is ticked and a message has already been shown. The dialog stays
        ' open.
        Dim ds = _GetDataSource()

        If ds IsNot Nothing Then
            Result = New ResultClass()
            ' The result reuses the base compound's GlobalScope with either the whole base source
            ' or a filter of the ticked rows.
            Result.DataCompound = New DataCompound(ds, BaseDataCompound.GlobalScope)
            Close()
        End If

    End Sub

    ''' <summary>
    ''' キャンセルボタンクリック時のハンドラ
    ''' </summary>
    ''' <param name="sender">送信元オブジェクト</param>
    ''' <param name="e">イベント引数</param>
    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click
        ' Result stays Nothing, which tells the caller nothing was applied.
        Close()
    End Sub

    ''' <summary>
    ''' データをファイルに保存クリック時のハンドラ
    ''' </summary>
    ''' <param name="sender">送信元オブジェクト</param>
    ''' <param name="e">イベント引数</param>
    Private Sub BtnExportData_Click(sender As Object, e As EventArgs) Handles BtnExportData.Click
        ' Here the result only stops the export when no row is ticked. The file contents come from
        ' the rows now ticked.
        Dim ds = _GetDataSource()
        If ds Is Nothing Then Exit Sub

        ' The dialog is created per click. The last successful export folder is used as the
        ' starting folder.
        Dim dialog = New SaveFileDialog()
        dialog.AddExtension = True
        dialog.Filter = "CSVファイル(*.csv)|*.csv|RapidReportデザイン用データファイル(*.rrdt)|*.rrdt"
        dialog.InitialDirectory = Runner.Controller.Env.ExportDirectory

        If dialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Try
                Try
                    Me.Cursor = Cursors.WaitCursor
                    ' The export format is chosen by extension, compared in lower case, so ".CSV"
                    ' also selects CSV. Any other extension throws and lands in the failure
                    ' message below.
                    Select Case IO.Path.GetExtension(dialog.FileName).ToLower()
                        Case ".csv"
                            _ExportCsv(dialog.FileName)
                        Case ".rrdt"
                            _ExportRrdt(dialog.FileName)
                        Case Else
                            Throw New Exception
                    End Select
                    ' The folder is remembered only after a successful write.
                    Runner.Controller.Env.ExportDirectory = IO.Path.GetDirectoryName(dialog.FileName)
                Finally
                    ' The cursor is restored before either message box appears, whether the write
                    ' succeeded or threw.
                    Me.Cursor = Cursors.Default
                End Try
                MessageBox.Show(dialog.FileName & "を保存しました", "確認")
            Catch ex As Exception
                MessageBox.Show(dialog.FileName & "の保存に失敗しました", "確認")
            End Try
        End If
        dialog = Nothing
    End Sub

    ''' <summary>
    '''  全選択チェックボックスを状態を更新
    ''' </summary>
    Private Sub _UpdateCheckAll()
        Try
            _ChkAllSkip = True
            Dim allchecked As Boolean = True
            For Each rec In TblData.Content.Records

                ' The scan stops at the first unticked row. An empty table leaves allchecked True.
                If Not rec.Fields("_chk_select").Value Then
                    allchecked = False
                    Exit For
                End If

            Next
            ' Setting Checked raises CheckedChanged, which is ignored because _ChkAllSkip is True.
            ' Finally clears the flag even if reading a field throws.
            ChkAll.Checked = allchecked
        Finally
            _ChkAllSkip = False
        End Try
    End Sub

    ''' <summary>
    ''' 値をテキストに変換する
    ''' </summary>
    ''' <param name="v">変換元の値</param>
    ''' <returns>変換後の値</returns>
    Private Shared Function _ValueToText(v As Object) As String
        If v Is Nothing Then
            Return Nothing
        ElseIf TypeOf v Is Date Then
            Dim dt = CDate(v)
            ' A value at exactly 00:00:00 prints as an unpadded year/month/day only. Otherwise the
            ' time is appended unpadded, so 9:05:07 prints as 9:5:7.
            If dt.Hour = 0 And dt.Minute = 0 And dt.Second = 0 Then
                Return dt.ToString("yyyy/M/d")
            Else
                Return dt.ToString("yyyy/M/d H:m:s")
            End If
        ElseIf TypeOf v Is Boolean Then
            ' IIf returns the Integer 1 or 0, which becomes the text "1" or "0" on return.
            Return IIf(CBool(v), 1, 0)
        Else
            Return v.ToString
        End If
    End Function

    ''' <summary>
    ''' CSV出力値規定処理
    ''' </summary>
    ''' <param name="v">変換元の値</param>
    ''' <returns>変換後の値</returns>
    Private Function _ToCsvValue(v As Object) As String
        Dim value = _ValueToText(v)
        If value Is Nothing Then
            Return ""
        Else
            ' A Nothing value becomes an empty unquoted field. Otherwise the value is wrapped in
            ' quotes, CR characters are dropped, and inner quotes are doubled: He said "hi"
            ' becomes "He said ""hi""". LF characters are kept.
            Return """" & value.Replace(vbCr, "").Replace("""", """""") & """"
        End If
    End Function

    ''' <summary>
    ''' JSON出力値規定処理
    ''' </summary>
    ''' <param name="v">変換元の値</param>
    ''' <returns>変換後の値</returns>
    Private Function _ToJsonValue(v As Object) As String
        If v Is Nothing Then
            Return Nothing
        ElseIf TypeOf v Is Date Then
            ' Unlike _ValueToText, dates here always include the time part, even at midnight.
            Return CDate(v).ToString("yyyy/M/d H:m:s")
        ElseIf TypeOf v Is Boolean Then
            Return IIf(CBool(v), "1", "0")
        ElseIf TypeOf v Is String Then
            If IsNumeric(v) Then
                ' A string that IsNumeric accepts, such as "123", is written as '123. Non-numeric
                ' strings pass through unchanged.
                Return "'" & v
            Else
                Return v
            End If
        Else
            Return v.ToString
        End If

    End Function

    ''' <summary>
    ''' データ範囲選択
    ''' </summary>
    ''' <returns>データソース</returns>
    Private Function _GetDataSource() As jp.co.teltarix.report.data.IReportDataSource
        Dim ds = BaseDataCompound.DataSource
        ' With "select all" ticked, the unfiltered base source is returned as is, so no index list
        ' is built.
        If Not ChkAll.Checked Then
            Dim selectedIndexes As New List(Of Integer)

            ' The indexes are collected in ascending row order, matching the ascending walk that
            ' SafeLoad uses.
            For rowIdx = 0 To TblData.Content.Records.Count - 1
                '行が選択されている場合
                If CBool(TblData.Content.Records(rowIdx).Fields("_chk_select").Value) Then
                    selectedIndexes.Add(rowIdx)
                End If
            Next

            If selectedIndexes.Count = 0 Then
                'データが１行も選択されていない場合
                MessageBox.Show("データが１行も選択されていません。")
                Return Nothing
            End If

            ' The filter is always built over BaseDataCompound, never over the current compound's
            ' source.
            ds = New FilterDataSource(BaseDataCompound.DataSource, selectedIndexes)
        End If

        Return ds
    End Function

    ''' <summary>
    ''' CSVファイル出力
    ''' </summary>
    ''' <param name="path">ファイルパス</param>
    Private Sub _ExportCsv(path As String)
        ' The file is overwritten (append is False) and encoded as Shift_JIS. The header row uses
        ' col.Name, not the caption.
        Using sw As New IO.StreamWriter(path, False, System.Text.Encoding.GetEncoding("Shift_JIS"))

            'ヘッダー出力
            For Each col In Runner.Instance.Cols
                ' Every value, including the last in a row, is followed by a comma. Each row ends
                ' with CRLF.
                sw.Write(_ToCsvValue(col.Name) & ",")
            Next

            sw.Write(vbCrLf)


            ' The row selection is read again here, from the boxes ticked when the write starts.
            Dim ds = _GetDataSource()
            For rowIdx = 0 To ds.Size - 1
                For Each col In Runner.Instance.Cols

                    'セルの値を書き込む
                    sw.Write(_ToCsvValue(ds.Get(rowIdx, col.Name)) & ",")
                Next
                sw.Write(vbCrLf)
            Next

        End Using

    End Sub

    ''' <summary>
    ''' RRDTファイル出力
    ''' </summary>
    ''' <param name="path">ファイルパス</param>
    Private Sub _ExportRrdt(path As String)
        ' The tree written is {global: [], page: [], data: {"[root]": {cols: names, data: rows}}}.
        ' Each row is a list of values in column order.
        Dim exportData As New Hashtable
        exportData.Add("global", New ArrayList)
        exportData.Add("page", New ArrayList)
        Dim dts As New Hashtable
        Dim v1 As New Hashtable
        Dim data1 As New ArrayList
        Dim data2 As New ArrayList


        '項目名設定
        For Each col In Runner.Instance.Cols
            data1.Add(col.Name)

        Next

        'データ項目設定
        Dim ds = _GetDataSource()
        For rowIndex = 0 To ds.Size - 1
            Dim line As New ArrayList()
            For Each col In Runner.Instance.Cols
                ' Row values go through _ToJsonValue, so a Nothing cell stays Nothing in the list
                ' rather than becoming text.
                line.Add(_ToJsonValue(ds.Get(rowIndex, col.Name)))
            Next
            data2.Add(line)
        Next

        v1.Add("cols", data1)
        v1.Add("data", data2)
        dts.Add("[root]", v1)
        exportData.Add("data", dts)

        teltarix.common.Json.MJson.WriteTree(exportData, path, False, True)

    End Sub


End Class
