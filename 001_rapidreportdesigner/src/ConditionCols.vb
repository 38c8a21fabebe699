' Builds the list of columns that can be used as extraction conditions in the condition settings,
' backed by the report runner's query and fetch-column definitions. Setup first walks the base
' query's column names, then each join table's columns, and adds only those that have a matching
' fetch column. Each entry goes into the list and into Map, keyed by its fetch column name. The
' nested Col type turns a column's fetch type into the input schemas used when a condition value
' is edited.
Imports teltarix.report
Imports teltarix.table
Imports teltarix.common
Imports teltarix.common.SCM

''' <summary>
''' 条件設定に表示する抽出対象列一覧クラスです。
''' </summary>
Public Class ConditionCols
    Inherits List(Of Col)

    ''' <summary>
    ''' 抽出対象列一覧マッピングオブジェクト
    ''' </summary>
    Public Map As New Dictionary(Of String, Col)

    ''' <summary>
    ''' runnerよりセットアップします。
    ''' </summary>
    ''' <param name="runner">レポート定義</param>
    Public Sub Setup(ByVal runner As Runner)

        ' 元テーブルの列一覧を追加します。
        Dim n As String
        Dim q As Fetch.Col
        ' Base-table columns are looked up by their plain name and stored with no alias, which
        ' sets them apart from join-table columns.
        For Each n In runner.Instance.DataSrcDB.Query.ColNames
            q = runner.Instance.Cols.GetByName(n)
            ' Names with no fetch column definition are skipped, so the list only holds columns
            ' that can actually be fetched.
            If q IsNot Nothing Then AddCol(Nothing, n, q)
        Next

        ' データソース定義を取得する
        runner.Instance.DataSrcDB.GetDataProvider()

        ' 結合テーブルの列一覧を追加します。
        Dim j As Query.JoinTable
        ' This loop runs after GetDataProvider has been called on the same data source.
        For Each j In runner.Instance.DataSrcDB.Query.JoinTables

            ' 列を追加する
            For Each c As String In j.ColNames
                ' Join-table columns are looked up by the name Query.GetAliasColName builds from
                ' the alias and column, while ColName keeps the unqualified name.
                Dim q2 As Fetch.Col = runner.Instance.Cols.GetByName(Query.GetAliasColName(j.Alias, c))
                If q2 IsNot Nothing Then AddCol(j.Alias, c, q2)
            Next
        Next

    End Sub


    Public Sub AddCol(ByVal [alias] As String, ByVal colName As String, ByVal fetchCol As Fetch.Col)
        Dim ec As New Col([alias], colName, fetchCol)
        Me.Add(ec)
        ' Dictionary.Add throws ArgumentException on a duplicate key, so two columns whose fetch
        ' columns share a name make Setup fail partway through.
        Me.Map.Add(ec.FetchCol.Name, ec)
    End Sub

    ''' <summary>
    ''' 抽出対象列クラスです。
    ''' </summary>
    Public Class Col

#Region "変数"

        ''' <summary>
        ''' 列の所属エイリアス名
        ''' </summary>
        Public [Alias] As String

        ''' <summary>
        ''' 列名
        ''' </summary>
        Public ColName As String

        ''' <summary>
        ''' 列定義
        ''' </summary>
        Public FetchCol As Fetch.Col

#End Region

#Region "コンストラクタ"

        ''' <summary>
        ''' コンストラクタ
        ''' </summary>
        ''' <param name="alias">列が所属しているエイリアス</param>
        ''' <param name="colName">列名</param>
        ''' <param name="fetchCol">取得列定義オブジェクト</param>
        Public Sub New(ByVal [alias] As String, ByVal colName As String, ByVal fetchCol As Fetch.Col)
            Me.Alias = [alias]
            Me.ColName = colName
            Me.FetchCol = fetchCol
        End Sub

#End Region

#Region "インターフェイス"

        ''' <summary>
        ''' 値編集時のスキーマを取得します。
        ''' </summary>
        ''' <returns>リストのスキーマ</returns>
        Public Function GetSchema() As CInputSchema
            ' Only string, number and date columns get an editor schema; any other type returns
            ' Nothing, which callers must handle.
            Select Case Me.FetchCol.Type
                Case Fetch.EType.STRING
                    Return MSCM.String(100, ImeMode.NoControl, False, Nothing)
                Case Fetch.EType.NUMBER
                    Return MSCM.Number(20, 5, False, False, False).TrimFracIs(True)
                Case Fetch.EType.DATE
                    Return MSCM.Date()
                Case Else
                    Return Nothing
            End Select
        End Function

        ''' <summary>
        ''' 値編集時の時間スキーマを取得します。時間入力を扱わない場合はnullを返します。
        ''' </summary>
        ''' <returns>リストのスキーマ</returns>
        Public Function GetTimeSchema() As CInputSchema
            ' Only date columns also get a date-time schema, so a date condition can be entered
            ' with a time part.
            Select Case Me.FetchCol.Type
                Case Fetch.EType.DATE
                    Return MSCM.DateTime()
                Case Else
                    Return Nothing
            End Select
        End Function

#End Region

    End Class

End Class
