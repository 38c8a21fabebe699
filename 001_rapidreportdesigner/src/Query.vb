Imports System.Text
Imports System.Collections
Imports System.Collections.Generic
Imports jp.co.teltarix.report
Imports jp.co.teltarix.report.data

''' <summary>
''' Describes a query made in the query builder: a primary table aliased PRIMARY__, joined tables
''' each with ON conditions and selected columns, and sort columns. CreateQuery renders it as SQL
''' through the SQLGap for DbType. GetDesc and the Hashtable constructor convert it to and from a
''' stored form, and Validate checks it against a DbSchema.
''' </summary>
Public Class Query
    '-- 元テーブルのデフォルトエイリアス
    Public Const PRIMARY_ALIAS As String = "PRIMARY__"

    '-- データベース種別
    Public Enum EDBType
        '-- MySQL
        MYSQL
        '-- PostgreSql
        POSTGRES
        '-- Oracle
        ORACLE
        'SQL Server
        SQLSERVER
    End Enum

    '-- 結合種別
    Public Enum EJoinType
        '-- アウター結合
        OUTER
        'インナー結合
        INNER
    End Enum

    ''' <summary>
    ''' One equality in a join's ON clause, between a column of the joined table and a column of a
    ''' table already in the query. A RefAlias of Nothing means the primary table.
    ''' </summary>
    Public Class JoinCol
        '-- 結合テーブル側の結合に使われる列名
        Public ColName As String
        '-- 既結合テーブルエイリアス
        Public RefAlias As String
        '-- 既結合テーブル側の結合に使われる列名
        Public RefColName As String

        '-----------------------------------------------------------------------------
        ' 機能     : コンストラクタ
        ' 戻り値   : なし
        ' 引き数   : ARG1 - 結合テーブル側の結合に使われる列名
        ' 　       : ARG2 - 既結合テーブルエイリアス
        ' 　       : ARG3 - 既結合テーブル側の結合に使われる列名
        ' 機能説明 : 
        ' 備考     : 
        '-----------------------------------------------------------------------------
        Public Sub New(ByVal colName As String, ByVal refAlias As String, ByVal refColName As String)
            Me.ColName = colName
            Me.RefAlias = refAlias
            Me.RefColName = refColName
        End Sub

        '-----------------------------------------------------------------------------
        ' 機能     : コンストラクタ
        ' 戻り値   : なし
        ' 引き数   : ARG1 - プロパティHash
        ' 機能説明 : 
        ' 備考     : 
        '-----------------------------------------------------------------------------
        Public Sub New(ByVal desc As Hashtable)
            ' A missing key gives Nothing, so a missing ref_alias points the condition at the
            ' primary table.
            Me.ColName = desc("col_name")
            Me.RefAlias = desc("ref_alias")
            Me.RefColName = desc("ref_col_name")
        End Sub

        '-----------------------------------------------------------------------------
        ' 機能     : 既結合テーブル指定を比較する
        ' 戻り値   : True:等しい、False:等しくない
        ' 引き数   : ARG1 - エイリアス
        ' 　       : ARG2 - 列名
        ' 機能説明 : 
        ' 備考     : 
        '-----------------------------------------------------------------------------
        Public Function RefEq(ByVal [alias] As String, ByVal colName As String) As Boolean
            ' Aliases are compared through QueryBuilder.IsAliasEq, while the column name must
            ' match exactly, including case.
            If Not QueryBuilder.IsAliasEq([alias], Me.RefAlias) Then
                Return False
            End If
            Return Me.RefColName.Equals(colName)
        End Function

        '-----------------------------------------------------------------------------
        ' 機能     : プロパティ情報を取得する
        ' 戻り値   : プロパティHashtable
        ' 引き数   : なし
        ' 機能説明 : 
        ' 備考     : 
        '-----------------------------------------------------------------------------
        Public Function GetDesc() As Hashtable
            ' Keys match the Hashtable constructor, so the desc loads back unchanged.
            Dim desc As Hashtable = New Hashtable()
            desc("col_name") = Me.ColName
            desc("ref_alias") = Me.RefAlias
            desc("ref_col_name") = Me.RefColName
            Return desc
        End Function
    End Class

    ''' <summary>
    ''' A table joined into the query, with its own alias, join kind, ON conditions and the columns
    ''' it adds to the select list.
    ''' </summary>
    Public Class JoinTable
        '-- テーブル名
        Public TableName As String = Nothing
        '-- エイリアス
        Public [Alias] As String = Nothing
        '-- 結合種別
        Public JoinType As EJoinType = EJoinType.OUTER
        '-- 結合条件
        Public JoinCols As List(Of JoinCol) = New List(Of JoinCol)
        '-- 取得列
        Public ColNames As List(Of String) = New List(Of String)

        '-----------------------------------------------------------------------------
        ' 機能     : コンストラクタ
        ' 戻り値   : なし
        ' 引き数   : なし
        ' 機能説明 : 
        ' 備考     : 
        '-----------------------------------------------------------------------------
        Public Sub New()
        End Sub

        '-----------------------------------------------------------------------------
        ' 機能     : コンストラクタ
        ' 戻り値   : なし
        ' 引き数   : ARG1 - 結合テーブル
        ' 機能説明 : 
        ' 備考     : 
        '-----------------------------------------------------------------------------
        Public Sub New(ByVal table As JoinTable)
            ' JoinCols and ColNames are assigned, not copied. The new table therefore shares both
            ' lists with table, and a change to one shows in the other.
            Me.TableName = table.TableName
            Me.[Alias] = table.[Alias]
            Me.JoinType = table.JoinType
            Me.JoinCols = table.JoinCols
            Me.ColNames = table.ColNames
        End Sub

        '-----------------------------------------------------------------------------
        ' 機能     : コンストラクタ
        ' 戻り値   : なし
        ' 引き数   : ARG1 - プロパティHash
        ' 機能説明 : 
        ' 備考     : 
        '-----------------------------------------------------------------------------
        Public Sub New(ByVal desc As Hashtable)
            Me.TableName = desc("table_name")
            Me.[Alias] = desc("alias")
            ' Only "inner" gives INNER; any other value, including a missing one, gives OUTER.
            If desc("join_type") = "inner" Then
                Me.JoinType = EJoinType.INNER
            Else
                Me.JoinType = EJoinType.OUTER
            End If
            Me.JoinCols = New List(Of JoinCol)
            Me.ColNames = New List(Of String)
            ' join_cols and col_names must both be present, and each join_cols entry is a JoinCol
            ' desc Hashtable.
            For Each jcDesc As Hashtable In desc("join_cols")
                Me.JoinCols.Add(New JoinCol(jcDesc))
            Next
            For Each colName As String In desc("col_names")
                Me.ColNames.Add(colName)
            Next
        End Sub

        '-----------------------------------------------------------------------------
        ' 機能     : 指定エイリアスの結合に使われているかどうかを返す
        ' 戻り値   : True:使われている、False:使われていない
        ' 引き数   : ARG1 - 結合テーブルのエイリアス
        ' 機能説明 : 
        ' 備考     : 
        '-----------------------------------------------------------------------------
        Public Function IsJoinIn(ByVal [alias] As String) As Boolean
            ' True when any ON condition refers to the alias. RemoveTable uses this to find the
            ' tables that depend on the one being removed.
            For Each joinCol As JoinCol In Me.JoinCols
                If QueryBuilder.IsAliasEq([alias], joinCol.RefAlias) Then
                    Return True
                End If
            Next
            Return False
        End Function

        '-----------------------------------------------------------------------------
        ' 機能     : 指定列名の結合用データを検索する
        ' 戻り値   : 結合データ
        ' 引き数   : ARG1 - 列名
        ' 機能説明 : 
        ' 備考     : 
        '-----------------------------------------------------------------------------
        Public Function FindJoinCol(ByVal colName As String) As JoinCol
            ' Returns the first condition on the joined table's column colName, or Nothing.
            For Each joinCol As JoinCol In Me.JoinCols
                If joinCol.ColName.Equals(colName) Then
                    Return joinCol
                End If
            Next
            Return Nothing
        End Function

        '-----------------------------------------------------------------------------
        ' 機能     : プロパティ情報を取得する
        ' 戻り値   : プロパティHashtable
        ' 引き数   : なし
        ' 機能説明 : 
        ' 備考     : 
        '-----------------------------------------------------------------------------
        Public Function GetDesc() As Hashtable
            ' join_type is written as "inner" or "outer", the strings the constructor reads.
            Dim desc As Hashtable = New Hashtable()
            desc("table_name") = Me.TableName
            desc("alias") = Me.Alias
            Select Case Me.JoinType
                Case EJoinType.INNER
                    desc("join_type") = "inner"
                Case Else
                    desc("join_type") = "outer"
            End Select

            Dim jcList As ArrayList = New ArrayList()
            For Each col As JoinCol In Me.JoinCols
                jcList.Add(col.GetDesc())
            Next
            desc("join_cols") = jcList

            Dim colList As ArrayList = New ArrayList()
            For Each colName As String In Me.ColNames
                colList.Add(colName)
            Next
            desc("col_names") = colList
            ' The lists are copied into new ArrayLists, so the desc does not share them with this
            ' table.
            Return desc
        End Function
    End Class

    ''' <summary>
    ''' A sort key. Alias Nothing means a column of the primary table, and the key's position in
    ''' OrderCols is its sort priority.
    ''' </summary>
    Public Class OrderCol
        '-- テーブルエイリアス
        Public [Alias] As String
        '-- 列名
        Public ColName As String
        '-- 降順
        Public Desc As Boolean

        '-----------------------------------------------------------------------------
        ' 機能     : コンストラクタ
        ' 戻り値   : なし
        ' 引き数   : ARG1 - エイリアス
        ' 　       : ARG2 - 列名
        ' 　       : ARG3 - 降順
        ' 機能説明 : 
        ' 備考     : 
        '-----------------------------------------------------------------------------
        Public Sub New(ByVal [alias] As String, ByVal colName As String, ByVal desc As Boolean)
            Me.[Alias] = [alias]
            Me.ColName = colName
            Me.Desc = desc
        End Sub

        '-----------------------------------------------------------------------------
        ' 機能     : コンストラクタ
        ' 戻り値   : なし
        ' 引き数   : ARG1 - プロパティHash
        ' 機能説明 : 
        ' 備考     : 
        '-----------------------------------------------------------------------------
        Public Sub New(ByVal desc As Hashtable)
            Me.[Alias] = desc("alias")
            Me.ColName = desc("col_name")
            ' A missing "desc" entry converts to False, i.e. ascending.
            Me.Desc = desc("desc")
        End Sub

        '-----------------------------------------------------------------------------
        ' 機能     : プロパティ情報を取得する
        ' 戻り値   : プロパティHashtable
        ' 引き数   : なし
        ' 機能説明 : 
        ' 備考     : 
        '-----------------------------------------------------------------------------
        Public Function GetDesc() As Hashtable
            Dim desc As Hashtable = New Hashtable()
            desc("alias") = Me.Alias
            desc("col_name") = Me.ColName
            desc("desc") = Me.Desc
            ' desc is stored as a Boolean, which the constructor reads back.
            Return desc
        End Function
    End Class

    '-- データベース種別
    Public DbType As EDBType
    '-- 元テーブル
    Public TableName As String = Nothing
    '-- 取得列
    Public ColNames As List(Of String) = New List(Of String)
    '-- 結合テーブル
    Public JoinTables As List(Of JoinTable) = New List(Of JoinTable)
    '-- ソート
    Public OrderCols As List(Of OrderCol) = New List(Of OrderCol)

    '-----------------------------------------------------------------------------
    ' 機能     : コンストラクタ
    ' 戻り値   : なし
    ' 引き数   : ARG1 - データベース種別
    ' 機能説明 : 
    ' 備考     : 
    '-----------------------------------------------------------------------------
    Public Sub New(ByVal dbtype As EDBType)
        ' Sets only the database kind; the table name and all lists start empty.
        Me.DbType = dbtype
    End Sub

    '-----------------------------------------------------------------------------
    ' 機能     : コンストラクタ
    ' 戻り値   : なし
    ' 引き数   : ARG1 - プロパティHash
    ' 機能説明 : 
    ' 備考     : 
    '-----------------------------------------------------------------------------
    Public Sub New(ByVal desc As Hashtable)
        ' An unknown or missing db_type falls back to MYSQL. col_names, tables and order_cols must
        ' all be present.
        Me.New(_StrToDbType(desc("db_type")))
        Me.TableName = desc("table_name")
        For Each colName As String In desc("col_names")
            Me.ColNames.Add(colName)
        Next
        ' Each tables entry becomes a JoinTable in stored order, which is also the order in which
        ' CreateQuery writes the joins.
        For Each tDesc As Hashtable In desc("tables")
            Me.JoinTables.Add(New JoinTable(tDesc))
        Next

        ' Stored order is kept, and it gives the sort priority.
        For Each orderDesc As Hashtable In desc("order_cols")
            Me.OrderCols.Add(New OrderCol(orderDesc))
        Next
    End Sub

    '-----------------------------------------------------------------------------
    ' 機能     : 結合テーブルを削除する
    ' 戻り値   : なし
    ' 引き数   : ARG1 - 結合テーブル
    ' 機能説明 : 結合テーブルを結合している化テーブルを含めて削除する
    ' 備考     : 
    '-----------------------------------------------------------------------------
    Public Sub RemoveTable(ByVal table As JoinTable)
        ' table must be in JoinTables, since IndexOf otherwise returns -1 and RemoveAt(-1) throws.
        Me.JoinTables.RemoveAt(Me.JoinTables.IndexOf(table))
        ' Removal cascades: every table whose ON conditions refer to the removed alias is removed
        ' the same way. FindAll returns a separate list, so removing from JoinTables inside the
        ' loop is allowed. The Contains check skips a child already removed deeper in the
        ' recursion. For example, with A joined on the primary table, B on A and C on B, removing
        ' A removes B and then C.
        For Each child As JoinTable In Me.JoinTables.FindAll(Function(t As JoinTable)
                                                                  Return t.IsJoinIn(table.Alias)
                                                              End Function)
            If Me.JoinTables.Contains(child) Then
                Me.RemoveTable(child)
            End If
        Next
    End Sub

    '-----------------------------------------------------------------------------
    ' 機能     : クエリ文字列を組み立てる
    ' 戻り値   : クエリ文字列
    ' 引き数   : ARG1 - Runner
    ' 　       : ARG2 - DBプロバイダ
    ' 　       : ARG3 - 条件
    ' 機能説明 : 
    ' 備考     : 
    '-----------------------------------------------------------------------------
    Public Function CreateQuery(ByVal runner As Runner, _
                                ByVal dataProvider As DataProvider, _
                                ByVal conditions As Conditions _
                                ) As String
        ' The SQLGap for DbType produces every quoted name and column reference written below.
        Dim gap As SQLGap = SQLGap.GetInstance(Me.DbType)
        Dim sb As StringBuilder = New StringBuilder()
        sb.AppendLine("select")
        ' Primary-table columns come first, and each one after the first is prefixed by a comma.
        For i As Integer = 0 To Me.ColNames.Count - 1
            If i > 0 Then
                sb.Append(",")
            End If
            sb.AppendLine(gap.GetAliasColRef(Query.PRIMARY_ALIAS, Me.ColNames(i)))
        Next
        For Each table As JoinTable In Me.JoinTables
            For Each colName As String In table.ColNames
                ' Joined-table columns follow, each with a column alias that
                ' gap.GetQuotedAliasColName builds from the table alias and the column name.
                sb.AppendLine("," + gap.GetAliasColRef(table.Alias, colName) _
                              + " " + gap.GetQuotedAliasColName(table.Alias, colName))
            Next
        Next

        ' The primary table always gets the alias PRIMARY__, which every primary-column reference
        ' in this query relies on.
        sb.AppendLine("from " + gap.SymbolQuote(Me.TableName) _
                      + " " + gap.SymbolQuote(Query.PRIMARY_ALIAS))
        For Each table As JoinTable In Me.JoinTables
            ' INNER gives an inner join; OUTER, or any other value, gives a left join.
            Select Case table.JoinType
                Case EJoinType.INNER
                    sb.Append("inner")
                Case Else
                    sb.Append("left")
            End Select
            sb.Append(" join " + gap.SymbolQuote(table.TableName) _
              + " " + gap.SymbolQuote(table.Alias) + " on ")
            For i As Integer = 0 To table.JoinCols.Count - 1
                If i > 0 Then
                    sb.Append(" and ")
                End If
                Dim joinCol As JoinCol = table.JoinCols(i)
                ' A RefAlias of Nothing refers to the primary table. Conditions are joined with
                ' and, giving schematically "left join T C on PRIMARY__.cust_id = C.id and ...",
                ' with quoting as the gap writes it.
                If joinCol.RefAlias Is Nothing Then
                    sb.Append(gap.GetAliasColRef(Query.PRIMARY_ALIAS, joinCol.RefColName))
                Else
                    sb.Append(gap.GetAliasColRef(joinCol.RefAlias, joinCol.RefColName))
                End If
                sb.Append(" = " + gap.GetAliasColRef(table.Alias, joinCol.ColName))
            Next
            sb.AppendLine()
        Next

        ' Without conditions no where clause is written. With them, a constant-true "where 1 = 1"
        ' comes first and conditions.SetSql writes the rest into the same builder.
        If conditions IsNot Nothing Then
            sb.AppendLine("where 1 = 1")
            conditions.SetSql(runner, gap, sb)
            sb.AppendLine()
        End If

        '-- order by句
        If Me.OrderCols.Count > 0 Then
            ' Sort columns keep their list order, and an Alias of Nothing refers to the primary
            ' table. Only Desc adds a keyword, so ascending relies on the default order.
            sb.AppendLine("order by")
            For i As Integer = 0 To Me.OrderCols.Count - 1
                If i > 0 Then
                    sb.Append(", ")
                End If
                Dim order As OrderCol = Me.OrderCols(i)
                If order.Alias Is Nothing Then
                    sb.Append(gap.GetAliasColRef(Query.PRIMARY_ALIAS, order.ColName))
                Else
                    sb.Append(gap.GetAliasColRef(order.Alias, order.ColName))
                End If
                If order.Desc Then
                    sb.Append(" desc")
                End If
                sb.AppendLine()
            Next
        End If
        ' The text is laid out line by line: select list, from and joins, then the optional where
        ' and the optional order by.
        Return sb.ToString()
    End Function

    '-----------------------------------------------------------------------------
    ' 機能     : エイリアス指定列のソート順を表示形式で返す
    ' 戻り値   : ソート順
    ' 引き数   : ARG1 - エイリアス
    ' 　       : ARG2 - 列名
    ' 機能説明 : 
    ' 備考     : 
    '-----------------------------------------------------------------------------
    Public Function GetOrderDisplay(ByVal [alias] As String, ByVal colName As String) As String
        ' Marker for a joined-table column: ▲ for ascending or ▼ for descending, plus the 1-based
        ' sort position. For example, the second OrderCol sorted descending gives " ▼2", and an
        ' unsorted column gives "". alias must not be Nothing, since Equals is called on it;
        ' primary columns use the other overload.
        For i As Integer = 0 To Me.OrderCols.Count - 1
            Dim order As OrderCol = Me.OrderCols(i)
            If [alias].Equals(order.Alias) AndAlso order.ColName.Equals(colName) Then
                If Not order.Desc Then
                    Return " ▲" + CStr(i + 1)
                Else
                    Return " ▼" + CStr(i + 1)
                End If
            End If
        Next
        Return ""
    End Function

    '-----------------------------------------------------------------------------
    ' 機能     : 元テーブル指定列のソート順を表示形式で返す
    ' 戻り値   : ソート順
    ' 引き数   : ARG1 - 列名
    ' 機能説明 : 
    ' 備考     : 
    '-----------------------------------------------------------------------------
    Public Function GetOrderDisplay(ByVal colName As String) As String
        ' Gives the same marker for a primary-table column, matched by an OrderCol whose Alias is
        ' Nothing.
        For i As Integer = 0 To Me.OrderCols.Count - 1
            Dim order As OrderCol = Me.OrderCols(i)
            If order.Alias Is Nothing AndAlso order.ColName.Equals(colName) Then
                If Not order.Desc Then
                    Return " ▲" + CStr(i + 1)
                Else
                    Return " ▼" + CStr(i + 1)
                End If
            End If
        Next
        Return ""
    End Function

    '-----------------------------------------------------------------------------
    ' 機能     : プロパティ情報を取得する
    ' 戻り値   : プロパティHashtable
    ' 引き数   : なし
    ' 機能説明 : 
    ' 備考     : 
    '-----------------------------------------------------------------------------
    Public Function GetDesc() As Hashtable
        ' db_type is written by _DbTypeToStr, the inverse of the _StrToDbType used when loading.
        Dim desc As Hashtable = New Hashtable()
        desc("db_type") = _DbTypeToStr(Me.DbType)
        desc("table_name") = Me.TableName

        Dim colList As ArrayList = New ArrayList()
        For Each colName As String In Me.ColNames
            colList.Add(colName)
        Next
        desc("col_names") = colList

        Dim tList As ArrayList = New ArrayList()
        For Each table As JoinTable In Me.JoinTables
            tList.Add(table.GetDesc())
        Next
        desc("tables") = tList

        Dim oList As ArrayList = New ArrayList()
        For Each order As OrderCol In Me.OrderCols
            oList.Add(order.GetDesc())
        Next
        desc("order_cols") = oList
        ' Keys match the Hashtable constructor: db_type, table_name, col_names, tables and
        ' order_cols.
        Return desc
    End Function

    '-----------------------------------------------------------------------------
    ' 機能     : クエリ発行用に指定エイリアスの列名を取得する
    ' 戻り値   : クエリ発行用列名
    ' 引き数   : ARG1 - テーブルのエイリアス
    ' 　       : ARG2 - 列名
    ' 機能説明 : 
    ' 備考     : 
    '-----------------------------------------------------------------------------
    Public Shared Function GetAliasColName(ByVal [alias] As String, ByVal colName As String) As String
        ' A Nothing alias returns the bare column. Otherwise alias and column are joined by an
        ' underscore, e.g. ("C", "id") gives "C_id".
        If [alias] Is Nothing Then
            Return colName
        End If

        Return [alias] + "_" + colName
    End Function

    '-----------------------------------------------------------------------------
    ' 機能     : エイリアスのスキーマを検索する
    ' 戻り値   : スキーマ
    ' 引き数   : ARG1 - テーブル定義
    ' 　       : ARG2 - テーブルのエイリアス
    ' 機能説明 : 
    ' 備考     : 
    '-----------------------------------------------------------------------------
    Public Function FindTableSchema(ByVal dbSchema As DbSchema, ByVal [alias] As String) As DbSchema.TableSchema
        ' Alias Nothing means the primary table. Otherwise the first JoinTable whose alias matches
        ' exactly (plain Equals, not IsAliasEq) decides. Nothing comes back when the alias is
        ' unknown or its table is not in the schema.
        If [alias] Is Nothing Then
            If dbSchema.TableMap.ContainsKey(Me.TableName) Then
                Return dbSchema.TableMap(Me.TableName)
            Else
                Return Nothing
            End If
        Else
            For Each table As JoinTable In Me.JoinTables
                If table.Alias.Equals([alias]) Then
                    If dbSchema.TableMap.ContainsKey(table.TableName) Then
                        Return dbSchema.TableMap(table.TableName)
                    Else
                        Return Nothing
                    End If
                End If
            Next
        End If
        Return Nothing
    End Function

    '-----------------------------------------------------------------------------
    ' 機能     : クエリ定義を検証する
    ' 戻り値   : 検証エラー
    ' 引き数   : スキーマ
    ' 機能説明 : 
    ' 備考     : 
    '-----------------------------------------------------------------------------
    Public Function Validate(ByVal dbSchema As DbSchema) As List(Of String)
        ' Collects every problem found instead of stopping at the first, so an empty list means
        ' none were found. Primary-table checks are skipped while TableName is Nothing.
        Dim errors As List(Of String) = New List(Of String)
        If Me.TableName IsNot Nothing Then
            If Not dbSchema.TableMap.ContainsKey(Me.TableName) Then
                errors.Add("テーブル " + Me.TableName + " が見つかりません。")
            Else
                Dim table As DbSchema.TableSchema = dbSchema.TableMap(Me.TableName)
                For Each colName As String In Me.ColNames
                    If Not table.ColMap.ContainsKey(colName) Then
                        errors.Add("列 " + Me.TableName + "." + colName + " が見つかりません。")
                    End If
                Next
            End If
        End If

        For Each joinTable As JoinTable In Me.JoinTables
            ' A joined table that is missing from the schema gets one message, and its column and
            ' join checks are skipped.
            If Not dbSchema.TableMap.ContainsKey(joinTable.TableName) Then
                errors.Add("テーブル " + joinTable.TableName + " が見つかりません。")
                Continue For
            End If
            ' From here, table is the joined table's schema, used for both its selected columns
            ' and its side of each ON condition.
            Dim table As DbSchema.TableSchema = dbSchema.TableMap(joinTable.TableName)
            For Each colName As String In joinTable.ColNames
                If Not table.ColMap.ContainsKey(colName) Then
                    errors.Add("列 " + table.Name + "." + colName + " が見つかりません。")
                End If
            Next
            For Each joinCol As JoinCol In joinTable.JoinCols
                ' The referenced side is looked up by alias. When it cannot be resolved, the
                ' condition is skipped without a message.
                Dim refTable As DbSchema.TableSchema = Me.FindTableSchema(dbSchema, joinCol.RefAlias)
                If refTable Is Nothing Then
                    Continue For
                End If

                '-- 列存在チェック
                If Not refTable.ColMap.ContainsKey(joinCol.RefColName) Then
                    ' For each condition only the first failing check is reported, in this order:
                    ' referenced column, joined column, type match.
                    errors.Add("列 " + refTable.Name + "." + joinCol.RefColName + " が見つかりません。")
                    Continue For
                End If
                If Not table.ColMap.ContainsKey(joinCol.ColName) Then
                    errors.Add("列 " + table.Name + "." + joinCol.ColName + " が見つかりません。")
                    Continue For
                End If

                '-- 列の型が一致しているかどうか
                If Not table.ColMap(joinCol.ColName).TypeName.Equals(refTable.ColMap(joinCol.RefColName).TypeName) Then
                    ' Types are compared as TypeName strings, so for example INT against BIGINT is
                    ' reported as a mismatch.
                    errors.Add("列 " + table.Name + "." + joinCol.ColName + " と、列 " + refTable.Name + "." + joinCol.RefColName + " の型が一致していません。")
                    Continue For
                End If
            Next
        Next
        Return errors
    End Function

    '-----------------------------------------------------------------------------
    ' 機能     : 文字列からデータベース種別を取得する
    ' 戻り値   : データベース種別
    ' 引き数   : ARG1 - 種別を表す文字列
    ' 機能説明 : 
    ' 備考     : 
    '-----------------------------------------------------------------------------
    Private Shared Function _StrToDbType(ByVal strDbType As String) As EDBType
        ' Anything other than the three names, including Nothing, maps to MYSQL.
        Select Case strDbType
            Case "postgres"
                Return EDBType.POSTGRES
            Case "oracle"
                Return EDBType.ORACLE
            Case "sqlserver"
                Return EDBType.SQLSERVER
            Case Else
                Return EDBType.MYSQL
        End Select
    End Function

    '-----------------------------------------------------------------------------
    ' 機能     : データベース種別を文字列にして返す
    ' 戻り値   : 種別を表す文字列
    ' 引き数   : ARG1 - データベース種別
    ' 機能説明 : 
    ' 備考     : 
    '-----------------------------------------------------------------------------
    Private Shared Function _DbTypeToStr(ByVal dbType As EDBType) As String
        ' Inverse of _StrToDbType, so each database kind survives a GetDesc followed by a reload.
        Select Case dbType
            Case EDBType.POSTGRES
                Return "postgres"
            Case EDBType.ORACLE
                Return "oracle"
            Case EDBType.SQLSERVER
                Return "sqlserver"
            Case Else
                Return "mysql"
        End Select
    End Function
End Class
