Imports jp.co.teltarix.report.data
Imports jp.co.teltarix.report


''' <summary>
''' Settings for a database data source: a provider, a connection string, and a query that is either
''' built from a Query object (BUILD) or given as raw text (EDIT). Load and GetDesc read and write
''' the same Hashtable keys, and GetDataSource chooses the build or edit path by Mode.
''' </summary>
Public Class DataSrcDB
    '-- 実行モード種別
    Public Enum EMode
        '-- クエリビルダモード
        BUILD
        '-- クエリ編集モード
        EDIT
    End Enum

    '-- 実行モード
    Public Mode As EMode = EMode.BUILD
    '-- プロバイダ種別
    Public ProviderType As DataProvider.EType = DataProvider.EType.ODBC
    '-- 接続文字列
    Public ConString As String = Nothing
    '-- クエリ文字列
    Public QueryString As String = Nothing
    '-- 接続名
    Public ConName As String = Nothing
    '-- パスワード
    Public Password As String = Nothing
    '-- クエリビルダ (QueryBuilderモード用)
    Public Query As Query = Nothing

    '-----------------------------------------------------------------------------
    ' 機能     : プロパティを読み込む
    ' 戻り値   : なし
    ' 引き数   : ARG1 - 設定Hashtable
    ' 機能説明 : 
    ' 備考     : 
    '-----------------------------------------------------------------------------
    Public Sub Load(ByVal desc As Hashtable)
        ' Only whether a password is present matters here: it decides if the stored constring goes
        ' through CryptUtil.DecryptConString. GetDesc tests the same condition before
        ' EncryptConString, so a desc written by GetDesc loads back the same way.
        Me.Password = desc("password")
        If Me.Password IsNot Nothing Then
            Me.ConString = CryptUtil.DecryptConString(desc("constring"))
        Else
            ' Without a password the connection string is read and written as it stands.
            Me.ConString = desc("constring")
        End If
        ' A provider other than "odbc" or "ole", or a missing one, leaves ProviderType unchanged,
        ' which is ODBC on a new instance.
        Select Case desc("provider")
            Case "odbc"
                Me.ProviderType = DataProvider.EType.ODBC
            Case "ole"
                Me.ProviderType = DataProvider.EType.OLE
        End Select
        Me.ConName = desc("con_name")

        ' Each branch clears the other mode's field, so after loading only Query (build) or only
        ' QueryString (edit) is set. Any other mode value leaves Mode, Query and QueryString as
        ' they were.
        Select Case desc("mode")
            Case "build"
                '-- ビルダモード
                Me.Mode = EMode.BUILD
                ' The nested value must be a Hashtable in the layout that Query.GetDesc writes.
                Me.Query = New Query(CType(desc("query"), Hashtable))
                Me.QueryString = Nothing
            Case "edit"
                '-- 編集モード
                Me.Mode = EMode.EDIT
                Me.QueryString = desc("querystring")
                Me.Query = Nothing
        End Select
    End Sub

    '-----------------------------------------------------------------------------
    ' 機能     : プロパティ情報を取得する
    ' 戻り値   : プロパティHashtable
    ' 引き数   : なし
    ' 機能説明 : 
    ' 備考     : 
    '-----------------------------------------------------------------------------
    Public Function GetDesc() As Hashtable
        ' Writes the keys Load reads. The mode decides whether the query is stored as a nested
        ' Query desc or as plain text.
        Dim desc As Hashtable = New Hashtable()
        desc("password") = Me.Password
        If Me.Password IsNot Nothing Then
            desc("constring") = CryptUtil.EncryptConString(Me.ConString)
        Else
            desc("constring") = Me.ConString
        End If
        Select Case Me.ProviderType
            Case DataProvider.EType.ODBC
                desc("provider") = "odbc"
            Case DataProvider.EType.OLE
                desc("provider") = "ole"
        End Select
        desc("con_name") = Me.ConName

        Select Case Me.Mode
            Case EMode.BUILD
                '-- ビルダモード
                desc("mode") = "build"
                ' Needs Query to be set, which Load ensures for build mode.
                desc("query") = Me.Query.GetDesc()
            Case EMode.EDIT
                '-- 編集モード
                desc("mode") = "edit"
                desc("querystring") = Me.QueryString
        End Select

        Return desc
    End Function

    '-----------------------------------------------------------------------------
    ' 機能     : プロバイダを取得する
    ' 戻り値   : プロバイダ
    ' 引き数   : なし
    ' 機能説明 : 
    ' 備考     : 
    '-----------------------------------------------------------------------------
    Public Function GetDataProvider() As DataProvider
        ' Obtained from the current ProviderType and ConString on every call, so a change to
        ' either field applies to the next query.
        Return DataProvider.GetInstance(Me.ProviderType, Me.ConString)
    End Function

    '-----------------------------------------------------------------------------
    ' 機能     : 接続名を取得する
    ' 戻り値   : 接続名
    '-----------------------------------------------------------------------------
    Public Function GetConName() As String
        ' A non-empty ConName wins. Otherwise the name comes from the provider's GetInfo, which is
        ' told whether a password is set.
        If Not String.IsNullOrEmpty(Me.ConName) Then
            Return Me.ConName
        Else
            Return Me.GetDataProvider().GetInfo(Me.Password IsNot Nothing)
        End If
    End Function

    '-----------------------------------------------------------------------------
    ' 機能     : クエリ文字列を取得する
    ' 戻り値   : クエリ文字列
    ' 引き数   : ARG1 - Runner
    ' 　       : ARG2 - 条件
    ' 機能説明 : 
    ' 備考     : 
    '-----------------------------------------------------------------------------
    Public Function GetQuery(ByVal runner As Runner, ByVal conditions As Conditions) As String
        ' Only usable in build mode, since Load leaves Query as Nothing in edit mode.
        Return Me.Query.CreateQuery(runner, Me.GetDataProvider(), conditions)
    End Function

    '-----------------------------------------------------------------------------
    ' 機能     : データソースを生成する
    ' 戻り値   : データソース
    ' 引き数   : ARG1 - Runner
    ' 　       : ARG2 - パラメータ
    ' 　       : ARG3 - 実行メソッド用Runnerメソッド
    ' 機能説明 : 
    ' 備考     : 
    '-----------------------------------------------------------------------------
    Public Function GetDataSource(ByVal runner As Runner, ByVal param As Hashtable, ByVal runnerMethod As RunnerMethod) As IReportDataSource
        ' Any mode other than BUILD takes the edit path, which does not use runnerMethod.
        Select Case Me.Mode
            Case EMode.BUILD
                Return Me._GetDataSource_Build(runner, param, runnerMethod)
            Case Else
                Return Me._GetDataSource_Edit(runner, param)
        End Select
    End Function

    Private Function _GetDataSource_Build(ByVal runner As Runner, ByVal param As Hashtable, ByVal runnerMethod As RunnerMethod) As IReportDataSource
        Try
            '------------
            '-- 条件を生成する
            Dim conditions As Conditions = New Conditions()
            ' Conditions are loaded first because both the condition text handed to the runner
            ' method and the generated SQL come from them. Any exception in this method is
            ' rethrown as RunnerException with a fixed message.
            conditions.Load(param, runner)

            '-- 実行メソッド用Runnerに条件を設定
            runnerMethod.Instance.Cond = conditions.GetText(runner)

            '-- データソース生成
            Dim provider As DataProvider = Me.GetDataProvider()
            ' The same provider instance is passed to CreateQuery and then runs the resulting
            ' text. The returned table is wrapped as the report data source.
            Return New ReportDataSource(provider.GetDataTable(Me.Query.CreateQuery(runner, provider, conditions)))
        Catch e As Exception
            Throw New RunnerException("クエリの発行に失敗しました")
        End Try
    End Function

    Private Function _GetDataSource_Edit(ByVal runner As Runner, ByVal param As Hashtable) As IReportDataSource
        Try
            ' The stored QueryString is the default, and param("db_edit")("query_string")
            ' overrides it. For example, db_edit = {query_string: "select 1"} runs that text
            ' instead. When present, param("db_edit") must be a Hashtable.
            Dim queryText As String = Me.QueryString
            If param IsNot Nothing AndAlso param.ContainsKey("db_edit") Then
                Dim dbEditParam As Hashtable = param("db_edit")
                If dbEditParam.ContainsKey("query_string") Then
                    '-- パラメータでクエリ文字列が指定されている場合、その内容を採用する
                    queryText = dbEditParam("query_string")
                End If
            End If

            '-- データソース生成
            Return New ReportDataSource(Me.GetDataProvider().GetDataTable(queryText))
        Catch e As Exception
            Throw New RunnerException("クエリの発行に失敗しました")
        End Try
    End Function
End Class
