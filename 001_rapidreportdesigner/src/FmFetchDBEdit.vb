Imports teltarix.common

''' <summary>
''' データベースから取得するクエリを実行前に編集する画面。
''' 設定ファイルのクエリと異なる場合だけ "db_edit" キーでパラメータに渡す。
''' </summary>
Public Class FmFetchDBEdit
    Inherits FmFetch

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub New(ByVal runner As Runner, ByVal param As Hashtable)
        MyBase.New(runner, param)
        InitializeComponent()

        '帳票名設定
        LblCaption.Text = runner.Instance.ReportDesc("caption")

        Dim query As String = runner.Instance.DataSrcDB.QueryString
        ' A query saved by an earlier run under "db_edit" replaces the setup file's query. Without
        ' one, the original is shown.
        If param IsNot Nothing AndAlso param.ContainsKey("db_edit") Then
            Dim dbEditParam As Hashtable = param("db_edit")
            If dbEditParam.ContainsKey("query_string") Then
                query = dbEditParam("query_string")
            End If
        End If
        TxtQuery.Text = query

        _Update()
    End Sub

    ''' <summary>
    ''' 設定ファイルのクエリ
    ''' </summary>
    Private Function _OriginalQuery() As String
        Return Runner.Instance.DataSrcDB.QueryString
    End Function

    Private Function _Modified() As Boolean
        ' A Nothing original compares as "". So when the setup file has no query, an empty box
        ' counts as unchanged.
        Return Not String.Equals(TxtQuery.Text, If(_OriginalQuery(), ""))
    End Function

    Private Sub _Update()
        BtnReset.Enabled = _Modified()
    End Sub

    Private Sub TxtQuery_TextChanged(sender As Object, e As EventArgs) Handles TxtQuery.TextChanged
        ' Runner is Nothing when the parameterless constructor is used, and _OriginalQuery reads
        ' through Runner.
        If Runner IsNot Nothing Then _Update()
    End Sub

    Private Sub BtnReset_Click(sender As Object, e As EventArgs) Handles BtnReset.Click
        ' If the original query is Nothing, the box is emptied. Either way _Modified then returns
        ' False, which disables the button.
        TxtQuery.Text = _OriginalQuery()
        _Update()
    End Sub

    '-------------------------------------------------
    ' データの取得
    ' 内容：編集されたクエリをパラメータに設定する
    '-------------------------------------------------
    Protected Overrides Sub _FillParam(ByVal param As Hashtable)
        ' An unchanged query is not stored, so later edits of the setup file take effect.
        If _Modified() Then
            ' The edited text is stored whole, including any blank lines or spaces the user left.
            Dim p As New Hashtable
            p.Add("query_string", TxtQuery.Text)
            param.Add("db_edit", p)
        End If
    End Sub

End Class
