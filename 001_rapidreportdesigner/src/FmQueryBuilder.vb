' Shows a query being designed as a two-level table: one row per table (the primary table first,
' then each join table, then a fixed "add join" row), with that table's selected columns as child
' rows. Each table row keeps an _ITableEdit object in its "edit" field; its drop-down menu runs
' the QueryBuilder setup steps. Those steps change the query, and the QueryBuilder events
' (PrimaryTableUpdated, TableUpdated, TableRemoved, OrderUpdated) make the form rebuild, replace,
' remove or relabel rows. The Back and Next buttons set QueryBuilder.Result before closing, and
' any close that leaves Result at CANCEL asks for confirmation first.
Imports ns = teltarix.common.Style
Imports teltarix.table

Public Class FmQueryBuilder
    Inherits teltarix.common.UForm

    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below receive the query-change events. Only the
    ''' editing constructor assigns it, and every handler and the Load event read it.
    ''' </summary>
    Public WithEvents QueryBuilder As QueryBuilder

    '--------------------------------------------------------------------
    '
    ' 新規追加
    '
    '--------------------------------------------------------------------
    Sub New()
        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
    End Sub

    '--------------------------------------------------------------------
    '
    ' 編集
    '
    '--------------------------------------------------------------------
    Sub New(queryBuilder As QueryBuilder)
        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。

        ' 変数の設定.
        Me.QueryBuilder = queryBuilder

        ' ステータスバーの設定.
        Me.LblProviderInfo.Text = Me.QueryBuilder.SetupDB.Runner.Instance.DataSrcDB.GetConName()
    End Sub

    '-----------------------------------------------------------------------
    ' フォーム読込
    '-----------------------------------------------------------------------
    Private Sub FmQueryBuilder_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' An existing query already names a primary table, so its rows are built directly. The
        ' RenderBlock scope groups all record changes into one render.
        If Me.QueryBuilder.Query.TableName IsNot Nothing Then
            '----------------------------------------------------------------
            ' データ編成

            Using Me.TblSqlBuilder.RenderBlock()
                ' 主テーブルの読込み
                Me._LoadPrimaryTable()

                ' 結合テーブルの読込み
                For Each table As Query.JoinTable In Me.QueryBuilder.Query.JoinTables
                    ' Each join table goes in just before the trailing "add join" row, in the
                    ' order of Query.JoinTables.
                    Me._LoadTable(table)
                Next

            End Using
        Else
            '----------------------------------------------------------------
            ' 新規

            Dim setup As QueryBuilder.SetupPrimaryTable
            ' New query: the primary table is chosen first. Load itself builds no rows in this
            ' branch, so rows appear only if the setup raises PrimaryTableUpdated.
            setup = New QueryBuilder.SetupPrimaryTable(Me.QueryBuilder, QueryBuilder.SetupPrimaryTable.EStep.TABLE)

            ' テーブル設定
            setup.Run()

            ' A still-empty TableName after the setup is treated as a cancel. Result is set to
            ' BACK before Close so that FormClosing skips the exit confirmation.
            If Me.QueryBuilder.Query.TableName Is Nothing Then
                ' キャンセルされた.
                Me.QueryBuilder.Result = QueryBuilder.EResult.BACK
                Me.Close()
                Exit Sub
            End If

        End If
    End Sub

    '-----------------------------------------------------------------------
    '
    ' テーブルの初期化
    '
    '-----------------------------------------------------------------------
    Private Sub _InitTable()
        '--------------------------------------------------------------------
        ' 主テーブル情報レコードプロバイダの作成

        Dim tblProvider As New UInputTable.InputRecordProvider

        ' Each CLayoutBuilder.Next() takes the next cell slot of a row. The three slots here line
        ' up with the three column widths set at the end of this method.
        Dim tblLay As New CLayoutBuilder

        ' The first slot shows the control that expands or collapses the table row's child column
        ' rows.
        tblProvider.AddField("_",
                             New CNarrowChildFieldProvider,
                             tblLay.Next())
        tblProvider.AddField("display",
                             New CCaptionFieldProvider("テーブル名/列名"),
                             tblLay.Next())
        tblProvider.AddField("btn_edit",
                             New CButtonFieldProvider("編集",
                                                      "",
                                                      Global.rapidreport.designer.My.Resources.Resources.dropdown_button),
                             tblLay.Next())
        ' "edit" gets no layout slot. It only carries the row's _ITableEdit object, which the
        ' button handler, _Remove and SqlBuilder_OrderUpdated read back.
        tblProvider.AddField("edit", New CFieldProvider)

        tblProvider.Setting = ns.MStyle.GetTableSetting("_sqlbuilder_tables")

        '--------------------------------------------------------------------
        ' 主テーブル列情報レコードプロバイダの作成

        Dim colProvider As New UInputTable.InputRecordProvider

        Dim colLay As New CLayoutBuilder

        colProvider.AddField("_",
                             New CNarrowTreeFieldProvider,
                             colLay.Next())
        ' Next(1, 2) gives the column caption a larger cell than the single slots, so it lines up
        ' under the table row's caption and button cells.
        colProvider.AddField("display",
                             New CCaptionFieldProvider,
                             colLay.Next(1, 2))
        ' "col_name" is also unlaid. It keeps the raw column name so the display text can be
        ' rebuilt when sort conditions change.
        colProvider.AddField("col_name", New CFieldProvider)

        colProvider.Setting = ns.MStyle.GetTableSetting("_sqlbuilder_cols")

        '--------------------------------------------------------------------
        ' プロバイダのlink

        tblProvider.SetChildRecordProvider(colProvider)


        '--------------------------------------------------------------------
        ' 結合テーブル追加レコードプロバイダの作成

        Me._AddJoinRecordProvider = New UInputTable.InputRecordProvider

        Dim addJoinLay As New CLayoutBuilder

        ' The "add join" row uses its own provider with no "edit" field. _Remove and
        ' SqlBuilder_OrderUpdated tell it apart from table rows by that missing key.
        Me._AddJoinRecordProvider.AddField("_",
                                           New CCaptionFieldProvider("(新規結合テーブル)"),
                                           addJoinLay.Next(1, 2)).Setting.HorizontalAlignment = UTable.EHAlign.RIGHT
        Me._AddJoinRecordProvider.AddField("btn_addjoin",
                                           New CButtonFieldProvider("", "追加"),
                                           addJoinLay.Next())


        '--------------------------------------------------------------------
        ' テーブルに設定.

        Me.TblSqlBuilder.Content.SetRecordProvider(tblProvider)

        Me.TblSqlBuilder.CreateCaption(UTable.EHAlign.NOSPEC, {tblProvider})

        ' Widths of the three columns: expander, caption, and edit button.
        Me.TblSqlBuilder.Cols.SetSize(30, 340, 50)

        Me.TblSqlBuilder.HeaderContent.Setting = ns.MStyle.GetTableSetting("_table_header")

        Me.TblSqlBuilder.HeaderContent.BorderSetting = ns.MStyle.GetTableBorderSetting("_table_header_border")

    End Sub

    '-----------------------------------------------------------------------
    ' テーブルのフィールドがクリックされた.
    '-----------------------------------------------------------------------
    Private Sub TblSqlBuilder_FieldButtonClick(field As UTable.CField) Handles TblSqlBuilder.FieldButtonClick
        ' Field keys are those given to AddField in _InitTable: "btn_edit" belongs to table rows
        ' and "btn_addjoin" to the "add join" row.
        Select Case field.Key
            Case "btn_edit"
                ' 編集メニュー表示.
                With Me.TblSqlBuilder.RenderCache.FindField(field).Rect
                    ' The menu opens at the top-left corner of the clicked button's rendered
                    ' rectangle, converted to screen coordinates. Its items come from the same
                    ' record's "edit" object, which is either the primary or a join-table variant.
                    CType(field.Record.Fields("edit").Value, _ITableEdit).CreateMenu(Me.TblSqlBuilder.PointToScreen(.Location))
                End With
            Case "btn_addjoin"
                ' This form of the constructor passes no existing join table, so the setup adds a
                ' new join rather than editing one.
                Dim setup As QueryBuilder.SetupJoinTable
                setup = New QueryBuilder.SetupJoinTable(Me.QueryBuilder,
                                                        QueryBuilder.SetupJoinTable.EStep.TABLE)

                ' テーブル設定
                setup.Run()

        End Select
    End Sub

    '-----------------------------------------------------------------------
    ' [ソート条件]クリック
    '-----------------------------------------------------------------------
    Private Sub BtnOrder_Click(sender As Object, e As EventArgs) Handles BtnOrder.Click
        ' ソート条件設定を開く.
        Dim setup As New QueryBuilder.SetupOrder(Me.QueryBuilder)
        setup.Run()
    End Sub

    '-----------------------------------------------------------------------
    ' [戻る]クリック
    '-----------------------------------------------------------------------
    Private Sub BtnBack_Click(sender As Object, e As EventArgs) Handles BtnBack.Click
        ' 戻る.
        Me.QueryBuilder.Result = QueryBuilder.EResult.BACK
        ' Result is set before Close, so FormClosing sees BACK and does not ask for confirmation.
        Me.Close()
    End Sub

    '-----------------------------------------------------------------------
    ' [次へ]クリック
    '-----------------------------------------------------------------------
    Private Sub BtnOk_Click(sender As Object, e As EventArgs) Handles BtnOK.Click
        ' 続行OK.
        Me.QueryBuilder.Result = QueryBuilder.EResult.OK
        ' As with Back, setting OK first skips the closing confirmation.
        Me.Close()
    End Sub

    '-----------------------------------------------------------------------
    ' 主テーブルが更新されました.
    '-----------------------------------------------------------------------
    Private Sub SqlBuilder_PrimaryTableUpdated() Handles QueryBuilder.PrimaryTableUpdated
        ' A new primary table clears every row, so the join-table rows are rebuilt as well, not
        ' just the primary row.
        Using Me.TblSqlBuilder.RenderBlock()
            Me._LoadPrimaryTable()
            For Each table As Query.JoinTable In Me.QueryBuilder.Query.JoinTables
                Me._LoadTable(table)
            Next
        End Using
    End Sub

    '-----------------------------------------------------------------------
    ' 主テーブル読込み
    '-----------------------------------------------------------------------
    Private Sub _LoadPrimaryTable()
        ' The record providers are created lazily on the first load and reused after that.
        If Me.TblSqlBuilder.Content.RecordProvider Is Nothing Then
            Me._InitTable()
        End If
        ' Clearing also drops the "add join" row, which is added again at the end of this method.
        Me.TblSqlBuilder.Content.ClearRecord()

        ' The primary row is always the first record. Its "edit" object returns Nothing from
        ' Table(), which is how other methods recognise it.
        Dim rec1 As UTable.CRecord = Me.TblSqlBuilder.Content.AddRecord()
        rec1.Fields("display").Value = Me.QueryBuilder.Query.TableName
        rec1.Fields("edit").Value = New _PrimaryTableEdit(Me.QueryBuilder)
        For Each val As String In Me.QueryBuilder.Query.ColNames
            Dim rec As UTable.CRecord = rec1.Child.AddRecord()
            rec.Fields("display").Value = Me._GetDisplay(val)
            rec.Fields("col_name").Value = val
        Next
        ' The focus goes to the primary row's edit button, so a fresh load starts there.
        rec1.Fields("btn_edit").Focus()

        ' The "add join" row is added last, and join rows are later inserted just before it (see
        ' _UpdateTable).
        Me.TblSqlBuilder.Content.AddRecord(Me._AddJoinRecordProvider).Setting = ns.MStyle.GetTableSetting("_sqlbuilder_addjoin")
    End Sub

    '-----------------------------------------------------------------------
    ' テーブル読込み
    '-----------------------------------------------------------------------
    Private Sub _LoadTable(table As Query.JoinTable)
        ' No original table and no focus: the row is simply inserted before the "add join" row.
        Me._UpdateTable(Nothing, table, False)
    End Sub

    '-----------------------------------------------------------------------
    ' テーブルが更新されました.
    '-----------------------------------------------------------------------
    Private Sub SqlBuilder_TableUpdated(tableOrg As Query.JoinTable, table As Query.JoinTable) Handles QueryBuilder.TableUpdated
        Using Me.TblSqlBuilder.RenderBlock()
            ' Raised after a join-table setup. tableOrg identifies the row to replace, and the new
            ' row takes the focus.
            Me._UpdateTable(tableOrg, table, True)
        End Using
    End Sub

    '-----------------------------------------------------------------------
    ' テーブル更新
    '-----------------------------------------------------------------------
    Private Sub _UpdateTable(tableOrg As Query.JoinTable, table As Query.JoinTable, focus As Boolean)
        Dim indexBefore As Integer
        ' New table: the index is Count - 1, the position of the trailing "add join" row. For
        ' example, records [primary, add-join] give index 1 and the result [primary, new,
        ' add-join]. Update: the old row's index is reused so the table keeps its position.
        If tableOrg Is Nothing Then
            ' 新規.
            indexBefore = Me.TblSqlBuilder.Content.Records.Count - 1
        Else
            ' 更新.
            indexBefore = Me._Remove(tableOrg)
        End If

        ' InsertRecord at that index pushes the "add join" row, or the rows after the replaced
        ' one, down by one.
        Dim rec1 As UTable.CRecord = Me.TblSqlBuilder.Content.InsertRecord(indexBefore)
        ' Join rows are captioned "alias(table)", for example "t1(orders)".
        rec1.Fields("display").Value = table.Alias & "(" & table.TableName & ")"
        rec1.Fields("edit").Value = New _TableEdit(Me.QueryBuilder, table)
        For Each val As String In table.ColNames
            Dim rec As UTable.CRecord = rec1.Child.AddRecord()
            rec.Fields("display").Value = Me._GetDisplay(table.Alias, val)
            rec.Fields("col_name").Value = val
        Next
        If focus Then
            rec1.Fields("btn_edit").Focus()
        End If
    End Sub

    '-----------------------------------------------------------------------
    ' テーブル削除
    '
    ' 戻り値: 削除行位置
    '-----------------------------------------------------------------------
    Private Function _Remove(table As Query.JoinTable) As Integer
        ' -1 is returned when no row holds the given table.
        Dim ret As Integer = -1
        Dim removePos As List(Of teltarix.table.UTable.CRecord) = New List(Of teltarix.table.UTable.CRecord)

        For iRec As Integer = 0 To Me.TblSqlBuilder.Content.Records.Count - 1
            Dim rec As teltarix.table.UTable.CRecord = Me.TblSqlBuilder.Content.Records(iRec)
            ' Skips the "add join" row, which has no "edit" field.
            If Not rec.Fields.ContainsKey("edit") Then
                Continue For
            End If

            Dim tableCur As Query.JoinTable = DirectCast(rec.Fields("edit").Value, _ITableEdit).Table
            ' Skips the primary row, whose Table() is Nothing.
            If tableCur Is Nothing Then
                Continue For
            End If

            ' The match compares by reference to the JoinTable object, and only the first matching
            ' row is removed and indexed.
            If ret < 0 Then
                If tableCur Is table Then
                    removePos.Add(rec)
                    ret = iRec
                End If
            Else
                ' Rows after the match are also removed when their table is no longer in
                ' Query.JoinTables. Rows before the match are not checked.
                If Me.QueryBuilder.Query.JoinTables.Contains(tableCur) Then
                Else
                    removePos.Add(rec)
                End If
            End If
        Next

        ' Removal happens after the scan, so the loop indexes stay valid while iterating, and the
        ' returned index is the row's position before removal.
        For Each rec As teltarix.table.UTable.CRecord In removePos
            Me.TblSqlBuilder.Content.RemoveRecord(rec)
        Next

        ' Because the removed row came out at this index, inserting at the same index puts a
        ' replacement back in its old place.
        Return ret
    End Function

    '-----------------------------------------------------------------------
    ' テーブルが削除されました.
    '-----------------------------------------------------------------------
    Private Sub SqlBuilder_TableRemoved(table As Query.JoinTable) Handles QueryBuilder.TableRemoved
        Using Me.TblSqlBuilder.RenderBlock()
            ' The returned index is not needed here.
            Me._Remove(table)
        End Using
    End Sub

    '-----------------------------------------------------------------------
    ' ソート条件が更新されました.
    '-----------------------------------------------------------------------
    Private Sub SqlBuilder_OrderUpdated() Handles QueryBuilder.OrderUpdated
        ' Sort conditions show up as a suffix on each column's caption, so every column caption is
        ' rebuilt from its stored "col_name".
        For Each rec As UTable.CRecord In Me.TblSqlBuilder.Content.Records
            If Not rec.Fields.ContainsKey("edit") Then
                Continue For
            End If

            ' Rows without "edit" were skipped above, so this value is one of the _ITableEdit
            ' classes below.
            Dim tableEdit As _ITableEdit = rec.Fields("edit").Value

            For Each rec2 As UTable.CRecord In rec.Child.Records
                Dim col_name As String = rec2.Fields("col_name").Value
                ' Primary-table columns are captioned by name only. Join columns are prefixed with
                ' their alias, matching how they were first built.
                If tableEdit.Table Is Nothing Then
                    rec2.Fields("display").Value = Me._GetDisplay(col_name)
                Else
                    rec2.Fields("display").Value = Me._GetDisplay(tableEdit.Table.Alias, col_name)
                End If
            Next
        Next
    End Sub

    '-----------------------------------------------------------------------
    ' 行タイトル取得
    '-----------------------------------------------------------------------
    Private Function _GetDisplay(colName As String) As String
        ' The caption is the column name followed by whatever suffix Query.GetOrderDisplay returns
        ' for that column.
        Return colName & Me.QueryBuilder.Query.GetOrderDisplay(colName)
    End Function
    Private Function _GetDisplay([alias] As String, colName As String) As String
        ' For example, alias "t1" and column "id" give "t1_id" followed by that column's order
        ' suffix.
        Return [alias] & "_" & colName & Me.QueryBuilder.Query.GetOrderDisplay([alias], colName)
    End Function

    '-----------------------------------------------------------------------
    ' [X]クリック&実行中の場合
    '-----------------------------------------------------------------------
    Private Sub FmQueryBuilder_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Only a close that leaves Result at CANCEL, such as the window's close box, asks
        ' Runner.ClosingConfirm. If the answer is negative, e.Cancel keeps the form open.
        If Me.QueryBuilder.Result = QueryBuilder.EResult.CANCEL Then
            ' 終了確認.
            e.Cancel = Not Runner.ClosingConfirm()
        End If
    End Sub

    '-----------------------------------------------------------------------
    ' このフォーム固有
    '-----------------------------------------------------------------------
    Private Interface _ITableEdit
        ''' <summary>
        ''' Nothing means the primary table, and a JoinTable means a join row. Row lookup and
        ''' caption rebuilding depend on this distinction.
        ''' </summary>
        Function Table() As Query.JoinTable
        Sub CreateMenu(ByVal location As Point)
    End Interface

    ''' <summary>
    ''' Edit object for the primary row: its menu only changes the table or its columns, and has no
    ''' delete item.
    ''' </summary>
    Private Class _PrimaryTableEdit
        Implements _ITableEdit

        Private _SqlBuilder As QueryBuilder
        Public Function Table() As Query.JoinTable Implements _ITableEdit.Table
            ' Always Nothing; this is how the primary row is told apart from join rows.
            Return Nothing
        End Function

        Public Sub New(sqlBuilder As QueryBuilder)
            Me._SqlBuilder = sqlBuilder
        End Sub
        Public Sub CreateMenu(location As Point) Implements _ITableEdit.CreateMenu
            ' The menu and its items are fields, so each click reuses them and their click
            ' handlers.
            If Me._Menu Is Nothing Then
                Me._Menu = New ContextMenuStrip
                Me._Menu.Items.Add(Me._ItmUpdateTable)
                Me._Menu.Items.Add(Me._ItmUpdateCols)
            End If
            Me._Menu.Show(location)
        End Sub
        Private _Menu As ContextMenuStrip

        Private WithEvents _ItmUpdateTable As ToolStripMenuItem = New ToolStripMenuItem("テーブル変更")
        ''' <summary>
        ''' Reruns the primary-table setup at the table-selection step. Any row refresh comes from
        ''' the QueryBuilder events it raises.
        ''' </summary>
        Private Sub _ItmUpdateTable_Click(sender As Object, e As EventArgs) Handles _ItmUpdateTable.Click
            ' テーブル設定
            Dim setup As QueryBuilder.SetupPrimaryTable
            setup = New QueryBuilder.SetupPrimaryTable(Me._SqlBuilder, QueryBuilder.SetupPrimaryTable.EStep.TABLE)
            setup.Run()
        End Sub
        Private WithEvents _ItmUpdateCols As ToolStripMenuItem = New ToolStripMenuItem("列設定")
        Private Sub _ItmUpdateCols_Click(sender As Object, e As EventArgs) Handles _ItmUpdateCols.Click
            ' 列設定
            Dim setup As QueryBuilder.SetupPrimaryTable
            ' Same setup, started at the column-selection step.
            setup = New QueryBuilder.SetupPrimaryTable(Me._SqlBuilder, QueryBuilder.SetupPrimaryTable.EStep.COL)
            setup.Run()
        End Sub
    End Class

    ''' <summary>
    ''' Edit object for one join-table row, holding that JoinTable. The same object is what _Remove
    ''' compares by reference.
    ''' </summary>
    Public Class _TableEdit
        Implements _ITableEdit

        Private _QueryBuilder As QueryBuilder
        Private _Table As Query.JoinTable
        Public Sub New(sqlBuilder As QueryBuilder, joinTable As Query.JoinTable)
            Me._QueryBuilder = sqlBuilder
            Me._Table = joinTable
        End Sub
        Public Sub CreateMenu(location As Point) Implements _ITableEdit.CreateMenu
            If Me._Menu Is Nothing Then
                Me._Menu = New ContextMenuStrip
                Me._Menu.Items.Add(Me._ItmUpdateTable)
                Me._Menu.Items.Add(Me._ItmUpdateCols)
                Me._Menu.Items.Add(Me._ItmRemoveTable)
            End If
            Me._Menu.Show(location)
        End Sub
        Private _Menu As ContextMenuStrip

        ''' <summary>
        ''' Returns the held JoinTable, which is never Nothing for rows built by _UpdateTable with a
        ''' table.
        ''' </summary>
        Public Function Table() As Query.JoinTable Implements _ITableEdit.Table
            Return Me._Table
        End Function

        Private WithEvents _ItmUpdateTable As ToolStripMenuItem = New ToolStripMenuItem("テーブル変更")
        ''' <summary>
        ''' Passes the held table so the setup edits this join instead of adding a new one.
        ''' </summary>
        Private Sub _ItmUpdateTable_Click(sender As Object, e As EventArgs) Handles _ItmUpdateTable.Click
            ' テーブル設定
            Dim setup As QueryBuilder.SetupJoinTable
            setup = New QueryBuilder.SetupJoinTable(Me._QueryBuilder,
                                                    Me.Table,
                                                    QueryBuilder.SetupJoinTable.EStep.TABLE)
            setup.Run()
        End Sub
        Private WithEvents _ItmUpdateCols As ToolStripMenuItem = New ToolStripMenuItem("列設定")
        Private Sub _ItmUpdateCols_Click(sender As Object, e As EventArgs) Handles _ItmUpdateCols.Click
            ' 列設定
            Dim setup As QueryBuilder.SetupJoinTable
            setup = New QueryBuilder.SetupJoinTable(Me._QueryBuilder,
                                                    Me.Table,
                                                    QueryBuilder.SetupJoinTable.EStep.COL)
            setup.Run()
        End Sub
        Private WithEvents _ItmRemoveTable As ToolStripMenuItem = New ToolStripMenuItem("削除")
        ''' <summary>
        ''' Delete has no confirmation: the table is removed from the query straight away.
        ''' </summary>
        Private Sub _ItmRemoveTable_Click(sender As Object, e As EventArgs) Handles _ItmRemoveTable.Click
            ' The query is changed before the event is raised, so handlers see JoinTables without
            ' this table.
            Me._QueryBuilder.Query.RemoveTable(Me.Table)
            ' The form's TableRemoved handler then removes this row through _Remove.
            Me._QueryBuilder.RaiseTableRemoved(Me.Table)
        End Sub
    End Class

    ''' <summary>
    ''' Set once in _InitTable and reused for the "add join" row on every primary-table reload.
    ''' </summary>
    Private _AddJoinRecordProvider As UInputTable.InputRecordProvider

End Class
