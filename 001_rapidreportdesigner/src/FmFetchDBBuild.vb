Imports teltarix.common
Imports teltarix.table

''' <summary>
''' データベースから抽出条件を指定してデータを取得する画面。
''' 条件は "db_build" キーでパラメータに渡す。
''' </summary>
Public Class FmFetchDBBuild
    Inherits FmFetch

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub New(ByVal runner As Runner, ByVal param As Hashtable)
        ' The base constructor sets Runner before this InitializeComponent, so Runner is already
        ' set when the controls are created.
        MyBase.New(runner, param)
        InitializeComponent()

        '帳票名設定
        LblCaption.Text = runner.Instance.ReportDesc("caption")
        ' The saved parameters are held until SafeInit, where the condition table is set up and
        ' can take them.
        _InitialParam = param
    End Sub

    ''' <summary>
    ''' 前回保存されたパラメータ（無ければ Nothing）
    ''' </summary>
    Private _InitialParam As Hashtable = Nothing

    Private Sub FmFetchDBBuild_SafeInit(ByVal sender As UForm, ByRef cancel As Boolean) Handles Me.SafeInit
        TblCond.ConditionCols.Setup(Runner)
        TblCond.Setup()

        ' The conditions saved with the last run are shown again.
        Dim conditions As New Conditions
        If _InitialParam IsNot Nothing Then
            conditions.Load(_InitialParam, Runner)
        End If
        TblCond.LoadInitialConditions(conditions)
        ' The saved parameters are dropped after this first load, so they are loaded only once.
        _InitialParam = Nothing
    End Sub

    '-------------------------------------------------
    ' データの取得
    ' 内容：入力された条件をパラメータに設定する
    '-------------------------------------------------
    Protected Overrides Sub _FillParam(ByVal param As Hashtable)
        ' Ending the cell edit first commits a value still being typed, so GetConditions sees it.
        If TblCond.Editor IsNot Nothing Then TblCond.LeaveEdit()
        param.Add("db_build", TblCond.GetConditions().GetParam())
    End Sub

End Class
