''' <summary>
''' Shows sampled rows in a table and lets the user mark the header cell of the data by focusing it.
''' On each field entry the cells are restyled: cells above or to the left lose their style, the
''' rest of the focused row is styled as captions, and the cells below and to the right are styled
''' as data. Next takes the focused row's names from the focused column onward and returns them in
''' Result with the row and column indices. Back or any other close leaves Result as Nothing.
''' </summary>
Public Class FmSetupFilePos
    Public Data As List(Of List(Of Object))
    ''' <summary>
    ''' Stays Nothing unless BtnNext_Click finds at least one column name.
    ''' </summary>
    Public Result As ResultClass = Nothing
    Private _DefaultCol As Integer
    Private _DefaultRow As Integer

    Public Sub New()

        ' この呼び出しはデザイナーで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
    End Sub

    Public Sub New(data As List(Of List(Of Object)))
        ' Defaults the initial focus to the top-left cell.
        Me.New(data, 0, 0)
    End Sub

    Public Sub New(data As List(Of List(Of Object)), defaultCol As Integer, defaultRow As Integer)

        ' この呼び出しはデザイナーで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        Me.Data = data
        _DefaultCol = defaultCol
        _DefaultRow = defaultRow
    End Sub

    Private Sub FmSetupFileSheet_SafeInit(sender As teltarix.common.UForm, ByRef cancel As Boolean) Handles Me.SafeInit
        '***************************************************
        ' レイアウト生成クラス
        '***************************************************
        Dim builder = New teltarix.table.CLayoutBuilder()
        '***************************************************
        ' レイアウトを生成
        '***************************************************
        Dim rp = New UInputTable.InputRecordProvider()

        ' The field count comes from the first row only. Each field's key is its zero-based column
        ' index, which BtnNext_Click reads back with CInt(Key).
        For i = 0 To Me.Data(0).Count - 1
            '***************************************************
            ' フィールド名を付与
            '***************************************************
            rp.AddField(i, New teltarix.table.CFieldProvider(), builder.Next())
        Next

        builder = Nothing
        '***************************************************
        ' レイアウトをセット
        '***************************************************
        Me.TblData.Content.SetRecordProvider(rp)
        '***************************************************
        ' シートをセット
        '***************************************************
        For Each row In Me.Data
            ' Records are added in the order of Data, so a record's index is also its index into
            ' Data, which BtnNext_Click relies on.
            Dim r = Me.TblData.Content.AddRecord()

            For i = 0 To row.Count - 1
                r.Fields(i).Value = row(i)
            Next
        Next

        ' The default cell is focused only if that row and key exist; otherwise no cell is focused
        ' here.
        If (_DefaultRow < Me.TblData.Content.Records.Count) Then
            Dim r = Me.TblData.Content.Records(_DefaultRow)

            If (r.Fields.ContainsKey(_DefaultCol)) Then
                r.Fields(_DefaultCol).Focus()
            End If
        End If
    End Sub

    Private Sub TblData_FieldEnter([field] As teltarix.table.UTable.CField) Handles TblData.FieldEnter
        Using Me.TblData.RenderBlock()
            For i = 0 To Me.TblData.Content.Records.Count - 1
                Dim r = Me.TblData.Content.Records(i)

                For j = 0 To r.Fields.Count - 1
                    Dim f = r.Fields(j)

                    ' For example, entering the cell at row 2, key 1: rows 0 and 1 are cleared,
                    ' row 2 key 0 is cleared and keys 1 and above become captions, and later rows
                    ' get the data style from key 1 onward.
                    If (i < [field].Record.Index()) Then
                        '***************************************************
                        ' データ
                        '***************************************************
                        f.Setting = Nothing
                    ElseIf (i = [field].Record.Index()) Then
                        '***************************************************
                        ' 見出し
                        '***************************************************
                        If (f.Key < [field].Key) Then
                            f.Setting = Nothing
                        Else
                            f.Setting = teltarix.common.Style.MStyle.GetTableSetting("_datafile_caption")
                        End If
                    Else
                        '***************************************************
                        ' データ
                        '***************************************************
                        If (f.Key < [field].Key) Then
                            f.Setting = Nothing
                        Else
                            f.Setting = teltarix.common.Style.MStyle.GetTableSetting("_datafile_data")
                        End If
                    End If
                Next
            Next
        End Using
    End Sub

    Private Sub BtnBack_Click(sender As Object, e As EventArgs) Handles BtnBack.Click
        Me.Close()
    End Sub

    Private Sub BtnNext_Click(sender As Object, e As EventArgs) Handles BtnNext.Click
        '***************************************************
        ' 列を取得
        '***************************************************
        Dim colsMap = New Hashtable()
        Dim cols = New Fetch.Cols()
        ' Next cannot proceed until a cell has been focused.
        If (Me.TblData.FocusField Is Nothing) Then
            MessageBox.Show("有効なデータが含まれていません")
            Exit Sub
        End If
        Dim row_index = Me.TblData.FocusField.Record.Index()
        Dim col_index = CInt(Me.TblData.FocusField.Key)
        '***************************************************
        ' 列見出しを取得
        '***************************************************
        For i = col_index To Me.Data(row_index).Count - 1
            Dim colname = Fetch.NormalizeSymbol(Me.Data(row_index)(i))

            ' Nothing and repeated names are skipped, and the first index is kept. For example,
            ' with cells x, ID, Name, ID and focus on column 1 (names unchanged by
            ' NormalizeSymbol), Cols is ID, Name and ColsMap is ID→1, Name→2.
            If (colname IsNot Nothing AndAlso
                colsMap.Contains(colname) = False) Then
                colsMap.Add(colname, i)
                cols.AddCol(colname)
            End If
        Next

        If (colsMap.Count > 0) Then
            '***************************************************
            ' 戻り値を設定
            '***************************************************
            Me.Result = New ResultClass()
            Me.Result.PosRow = row_index
            Me.Result.PosCol = col_index
            Me.Result.ColsMap = colsMap
            Me.Result.Cols = cols

            ' The form closes only on success; otherwise it stays open for another choice.
            Me.Close()
        Else
            MessageBox.Show("有効なデータが含まれていません")
        End If
    End Sub

    ''' <summary>
    ''' Carries the chosen origin and columns back to FmSetupFile._LoadXlsx, which copies PosRow,
    ''' PosCol and Cols into Setup. ColsMap maps each name to its column index.
    ''' </summary>
    Class ResultClass
        Public PosRow As Integer
        Public PosCol As Integer
        Public ColsMap As Hashtable
        Public Cols As Fetch.Cols
    End Class
End Class
