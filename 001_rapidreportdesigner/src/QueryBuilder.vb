''' <summary>
''' Drives a query-builder wizard. Run asks for the database type and loads the schema through
''' SQLGap. It then makes sure the data source holds a Query of that type, offers to discard a query
''' that fails validation, and opens the main builder form. SetupPrimaryTable, SetupJoinTable and
''' SetupOrder each keep a working copy of one part of the query. Each loops, showing one dialog per
''' step until a dialog sets COMMIT or CANCEL. Only COMMIT writes the copy into Query and raises the
''' matching event for listeners.
''' </summary>
Public Class QueryBuilder

    Public SetupDB As SetupDB
    Sub New(setupDB As SetupDB)
        Me.SetupDB = setupDB
        Me.Result = EResult.CANCEL
        DbSchema = Nothing

    End Sub

    Public Enum EResult
        OK
        BACK
        CANCEL
    End Enum
    Public Result As EResult
    Public DbSchema As DbSchema

    Public Sub Run()
        ' Every early exit below sets BACK; nothing in Run sets OK.
        Me.Result = EResult.CANCEL
        Dim dbType As Query.EDBType
        Dim fm As New FmQueryBuilderDBType(Me)
        fm.ShowDialog()
        ' A Nothing result means the type dialog was dismissed without a choice.
        If Not fm.Result Is Nothing Then
            dbType = fm.Result.DbType
        Else
            Me.Result = EResult.BACK
            Exit Sub
        End If

        ' The schema is read with the dialect-specific SQLGap instance; a Nothing result counts as
        ' failure, and DbSchema stays Nothing.
        DbSchema = SQLGap.GetInstance(dbType).GetDbSchema(SetupDB.DataSrc.GetDataProvider)
        If DbSchema Is Nothing Then
            MessageBox.Show("スキーマ情報の取得に失敗しました。", "確認")
            Me.Result = EResult.BACK
            Exit Sub
        End If

        ' An existing query is kept and only retargeted, so its earlier settings survive a change
        ' of database type.
        If SetupDB.DataSrc.Query Is Nothing Then
            SetupDB.DataSrc.Query = New Query(dbType)
        Else
            SetupDB.DataSrc.Query.DbType = dbType
        End If

        ' Any message from validation against the new schema opens the dialog. BACK aborts,
        ' NEWQUERY replaces the query with an empty one, and any other result keeps it as it is.
        Dim msg As List(Of String) = SetupDB.DataSrc.Query.Validate(DbSchema)
        If msg.Count > 0 Then
            Dim fm3 As New FmQueryBuilderInvalid(msg)
            fm3.ShowDialog()
            Select Case fm3.Result
                Case FmQueryBuilderInvalid.EResult.BACK
                    Me.Result = EResult.BACK
                    Exit Sub
                Case FmQueryBuilderInvalid.EResult.NEWQUERY
                    SetupDB.DataSrc.Query = New Query(dbType)
                Case Else
            End Select
        End If
        ' Set again after the branch, so whichever Query object is now current carries the chosen
        ' type.
        SetupDB.DataSrc.Query.DbType = dbType


        Dim fm2 As New FmQueryBuilder(Me)
        fm2.ShowDialog()
    End Sub

    Public Class SetupPrimaryTable

        Public Enum EStep
            TABLE
            COL
            COMMIT
            CANCEL
        End Enum
        Public [Step] As EStep

        Public QueryBuilder As QueryBuilder
        Sub New(queryBuilder As QueryBuilder, [step] As EStep)
            Me.QueryBuilder = queryBuilder
            Me.Step = [step]
            ' The column list is copied into a new list, so the dialogs edit it without touching
            ' Query until commit. When no table is set, ColNames stays Nothing.
            TableName = Me.QueryBuilder.Query.TableName
            If Not TableName Is Nothing Then
                ColNames = New List(Of String)(Me.QueryBuilder.Query.ColNames)
            End If

        End Sub



        Public TableName As String
        Public ColNames As List(Of String) = Nothing

        ''' <summary>
        ''' Each dialog must change Step before it closes, or the same dialog opens again on the
        ''' next pass.
        ''' </summary>
        Public Sub Run()
            Do
                Select Case [Step]
                    Case EStep.COMMIT
                        _Commit()
                        Exit Sub
                    Case EStep.CANCEL
                        Exit Sub
                    Case EStep.TABLE
                        Dim fm As New FmQueryBuilderTable(Me)
                        fm.ShowDialog()
                    Case EStep.COL
                        Dim fm As New FmQueryBuilderCols(Me)
                        fm.ShowDialog()
                End Select
            Loop
        End Sub

        ''' <summary>
        ''' The working ColNames list object itself, not a copy, is stored in Query.
        ''' </summary>
        Private Sub _Commit()
            Me.QueryBuilder.Query.TableName = TableName
            Me.QueryBuilder.Query.ColNames = ColNames
            Me.QueryBuilder.RaisePrimaryTableUpdated()
        End Sub

    End Class


    Public Class SetupJoinTable
        Public Enum EStep
            TABLE
            COND
            COL
            COMMIT
            CANCEL
        End Enum
        Public [Step] As EStep
        Public QueryBuilder As QueryBuilder
        Sub New(queryBuilder As QueryBuilder, [step] As EStep)
            Me.New(queryBuilder, Nothing, [step])
        End Sub
        ''' <summary>
        ''' TableOrg is the join being edited, or Nothing for a new one. Table is a separate
        ''' JoinTable that the dialogs edit, while TableOrg stays in Query.JoinTables until commit.
        ''' </summary>
        Sub New(queryBuilder As QueryBuilder, tableOrg As Query.JoinTable, [step] As EStep)
            Me.QueryBuilder = queryBuilder
            Me.Step = [step]
            Me.TableOrg = tableOrg
            If Me.TableOrg Is Nothing Then
                Table = New Query.JoinTable
            Else
                Table = New Query.JoinTable(Me.TableOrg)
            End If
        End Sub

        Public TableOrg As Query.JoinTable
        Public Table As Query.JoinTable

        Public Sub Run()
            Do
                Select Case [Step]
                    Case EStep.COMMIT
                        _Commit()
                        Exit Sub
                    Case EStep.CANCEL
                        Exit Sub
                    Case EStep.TABLE
                        Dim fm As New FmQueryBuilderJoinTable(Me)
                        fm.ShowDialog()
                    Case EStep.COND
                        Dim fm As New FmQueryBuilderJoinCond(Me)
                        fm.ShowDialog()
                    Case EStep.COL
                        Dim fm As New FmQueryBuilderJoinCols(Me)
                        fm.ShowDialog()
                End Select
            Loop
        End Sub

        Private Sub _Commit()
            ' An edited join replaces TableOrg at its own index. Later joins are kept, with their
            ' references re-pointed, when the table name is unchanged; otherwise later joins that
            ' depend on TableOrg are removed. A new join is simply appended.
            If Not TableOrg Is Nothing Then
                Dim idx = Me.QueryBuilder.Query.JoinTables.IndexOf(TableOrg)
                Me.QueryBuilder.Query.JoinTables(idx) = Table
                ' 変更後のテーブルが変更前のテーブルと同一であるなら、その後のテーブルのJOIN設定を維持する
                ' 異なるなら、その後のテーブルのJOINを削除する
                If TableOrg.TableName.Equals(Table.TableName) Then
                    ' 維持する場合はAliasだけは更新する
                    _ResetJoinTablesAlias(idx + 1, Table)
                Else
                    ' 削除する
                    _RemoveJoinTables(idx + 1)
                End If
            Else
                Me.QueryBuilder.Query.JoinTables.Add(Table)
            End If
            ' tableOrg is Nothing when a join was added, and non-Nothing when one was replaced.
            Me.QueryBuilder.RaiseTableUpdated(TableOrg, Table)

        End Sub

        ''' <summary>
        ''' Scans every join after index i, redirecting each join column that referenced TableOrg's
        ''' alias. If table.FindJoinCol returns a join column for the referenced column name, the
        ''' reference follows that column's RefAlias and RefColName. Otherwise it only takes the new
        ''' alias, so "t2".id might become "t2_2".id.
        ''' </summary>
        Private Sub _ResetJoinTablesAlias(i As Integer, table As Query.JoinTable)
            While i < Me.QueryBuilder.Query.JoinTables.Count
                Dim t = Me.QueryBuilder.Query.JoinTables.Item(i)
                For Each joinCol In t.JoinCols
                    If TableOrg.Alias.Equals(joinCol.RefAlias) Then
                        Dim table2 = table.FindJoinCol(joinCol.RefColName)
                        If Not table2 Is Nothing Then
                            joinCol.RefAlias = table2.RefAlias
                            joinCol.RefColName = table2.RefColName
                        Else
                            joinCol.RefAlias = table.Alias
                        End If
                    End If
                Next
                i += 1
            End While
        End Sub
        ''' <summary>
        ''' Dependents are collected first and removed in one RemoveAll, so indexes do not shift
        ''' during the scan.
        ''' </summary>
        Private Sub _RemoveJoinTables(i As Integer)
            Dim list As New List(Of Query.JoinTable)
            _RemoveJoinTables_Aux(list, i, TableOrg)
            Me.QueryBuilder.Query.JoinTables.RemoveAll(Function(t) list.Contains(t))
        End Sub
        ''' <summary>
        ''' Collects, from index i onward, each join referencing table's alias, then recurses to
        ''' collect joins referencing that one. For example, if t2 refers to t1, t3 to t2 and t4 to
        ''' t0, changing t1 removes t2 and t3 but keeps t4. The Contains check stops a join from
        ''' being added twice.
        ''' </summary>
        Private Sub _RemoveJoinTables_Aux(l As List(Of Query.JoinTable), i As Integer, table As Query.JoinTable)
            While i < Me.QueryBuilder.Query.JoinTables.Count
                Dim t = Me.QueryBuilder.Query.JoinTables.Item(i)
                For Each joinCol In t.JoinCols
                    If table.Alias.Equals(joinCol.RefAlias) AndAlso Not l.Contains(t) Then
                        l.Add(t)
                        _RemoveJoinTables_Aux(l, i + 1, t)
                        Exit For
                    End If
                Next
                i += 1
            End While
        End Sub

        ''' <summary>
        ''' Returns the first join column of the working Table whose ColName matches, or Nothing.
        ''' </summary>
        Function FindJoinCol(colName As String) As Query.JoinCol
            For Each joinCol In Table.JoinCols
                If joinCol.ColName.Equals(colName) Then
                    Return joinCol
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' TableOrg is skipped by reference, so an edited join's own alias does not count as taken.
        ''' </summary>
        Function IsAliasExist([alias] As String) As Boolean
            For Each t In QueryBuilder.Query.JoinTables
                If Not t Is TableOrg AndAlso t.Alias.Equals([alias]) Then
                    Return True
                End If
            Next
            Return False

        End Function

        ''' <summary>
        ''' Appends _2, _3 and so on until the alias is free: if "orders" and "orders_2" exist, the
        ''' result is "orders_3".
        ''' </summary>
        Function GetAlias([alias] As String) As String
            If Not IsAliasExist([alias]) Then
                Return [alias]
            End If

            Dim i As Integer = 2
            Do
                Dim s = [alias] & "_" & i
                If Not IsAliasExist(s) Then
                    Return s
                End If
                i += 1
            Loop
        End Function
    End Class

    Public Class SetupOrder
        Public Enum EStep
            COL
            COMMIT
            CANCEL
        End Enum
        Public [Step] As EStep
        Public QueryBuilder As QueryBuilder
        Sub New(sqlBuilder As QueryBuilder)
            Me.QueryBuilder = sqlBuilder
            Me.Step = EStep.COL
            ' Works on a copy, and _Commit stores another new list, so the working list and Query
            ' never share one object.
            OrderCols = New List(Of Query.OrderCol)(Me.QueryBuilder.Query.OrderCols)
        End Sub

        Public OrderCols As List(Of Query.OrderCol)
        Public Sub Run()
            Do
                Select Case [Step]
                    Case EStep.COL
                        Dim fm As New FmQueryBuilderOrder(Me)
                        fm.ShowDialog()
                    Case EStep.COMMIT
                        _Commit()
                        Exit Sub
                    Case EStep.CANCEL
                        Exit Sub
                End Select
            Loop
        End Sub
        Private Sub _Commit()
            Me.QueryBuilder.Query.OrderCols = New List(Of Query.OrderCol)(OrderCols)
            Me.QueryBuilder.RaiseOrderUpdated()
        End Sub
    End Class

    ''' <summary>
    ''' Reads the query through SetupDB.Runner.Instance.DataSrcDB, not SetupDB.DataSrc as Run does;
    ''' every Setup class reaches the query through this.
    ''' </summary>
    Function Query() As Query
        Return SetupDB.Runner.Instance.DataSrcDB.Query
    End Function

    ''' <summary>
    ''' Two Nothing aliases are equal, while Nothing against a value is unequal in either order.
    ''' </summary>
    Shared Function IsAliasEq(alias1 As String, alias2 As String) As Boolean
        Dim ret As Boolean
        If alias1 Is Nothing Then
            ret = alias2 Is Nothing
        Else
            ret = alias1.Equals(alias2)
        End If
        Return ret
    End Function
    ''' <summary>
    ''' Needs DbSchema, which only Run loads.
    ''' </summary>
    Function FindTableSchema([alias] As String) As DbSchema.TableSchema
        Return Query.FindTableSchema(DbSchema, [alias])
    End Function

    '----------------------------------------
    '
    Event PrimaryTableUpdated()
    Sub RaisePrimaryTableUpdated()
        RaiseEvent PrimaryTableUpdated()
    End Sub


    '----------------------------------------
    '
    Event TableUpdated(tableOrg As Query.JoinTable, table As Query.JoinTable)
    Sub RaiseTableUpdated(tableOrg As Query.JoinTable, table As Query.JoinTable)
        RaiseEvent TableUpdated(tableOrg, table)

    End Sub
    Event TableRemoved(tableOrg As Query.JoinTable)
    Sub RaiseTableRemoved(tableOrg As Query.JoinTable)
        RaiseEvent TableRemoved(tableOrg)
    End Sub

    '----------------------------------------
    '
    Event OrderUpdated()
    Sub RaiseOrderUpdated()
        RaiseEvent OrderUpdated()
    End Sub

End Class
