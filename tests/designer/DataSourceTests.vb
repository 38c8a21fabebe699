Imports System.Reflection
Imports System.Windows.Forms
Imports rapidreport.designer
Imports teltarix.table
Imports Xunit

''' <summary>
''' Each data source is set up through the program's own dialogs, driven by Robot, from the
''' runner's first screen (FmSetupSelect) until FmDesigner opens with the columns of a real source.
''' The database jobs read TEST_PG_ODBC / TEST_MY_ODBC (tests/sampledb/start.sh prints them).
''' </summary>
Public Class DataSourceTests

    ''' <summary>
    ''' Drives modal dialogs from a timer: each step waits for its form type on top, then acts on it
    ''' through BeginInvoke so that the dialog it opens runs its own loop. Message boxes are closed and
    ''' their text kept; the designer's save prompt is answered No.
    ''' </summary>
    Friend Class Robot
        Implements IDisposable
        ''' <summary>
        ''' Each step is a predicate over the top form. It returns True once it has scheduled its
        ''' action, and only then is it dequeued. Only the head is tried, so steps run strictly in
        ''' order and a step that never matches blocks the rest.
        ''' </summary>
        Private ReadOnly _Steps As New Queue(Of Func(Of Form, Boolean))
        ''' <summary>
        ''' A Windows Forms timer ticks on the UI thread inside whatever message loop is running,
        ''' including a modal dialog's loop. That is how it keeps driving while ShowDialog blocks
        ''' the test.
        ''' </summary>
        Private WithEvents _Timer As New Timer() With {.Interval = 100}
        ''' <summary>
        ''' The 60-second limit counts from when the robot is created.
        ''' </summary>
        Private ReadOnly _Start As DateTime = DateTime.Now
        Public ReadOnly Messages As New List(Of String)
        ''' <summary>
        ''' Exceptions from actions are collected here because they run through BeginInvoke, where
        ''' throwing would not reach the test.
        ''' </summary>
        Public ReadOnly Errors As New List(Of String)
        Public TimedOut As Boolean = False
        ''' <summary>The columns seen when the designer opened its wizard (EndAtDesigner).</summary>
        Public DesignerCols As String = Nothing

        ''' <summary>
        ''' Every step ran, without an exception, before the time limit; with noMessages, no message
        ''' box came up either.
        ''' </summary>
        Public Sub AssertDone(Optional noMessages As Boolean = True)
            ' Errors are checked first so that a failing step shows its exception rather than a
            ' later symptom.
            Assert.Empty(Errors)
            If noMessages Then Assert.Empty(Messages)
            Assert.False(TimedOut, "timed out; messages: " & String.Join(" / ", Messages))
            ' A step still queued means the program finished before the dialog it waits for
            ' appeared.
            Assert.Equal(0, _Steps.Count)
        End Sub

        Public Sub New()
            _Timer.Start()
        End Sub

        ''' <summary>
        ''' The action runs later through BeginInvoke, so the tick returns first. A dialog the
        ''' action opens then runs its own modal loop, in which the timer keeps ticking.
        ''' </summary>
        Public Sub [On](Of T As Form)(action As Action(Of T))
            _Steps.Enqueue(Function(f As Form)
                               ' A form of another type leaves the step queued, and the next tick
                               ' tries again.
                               If Not TypeOf f Is T Then Return False
                               f.BeginInvoke(New MethodInvoker(Sub()
                                                                   Try
                                                                       action(CType(f, T))
                                                                   Catch ex As Exception
                                                                       Errors.Add(ex.ToString())
                                                                   End Try
                                                               End Sub))
                               Return True
                           End Function)
        End Sub

        Private Sub _Timer_Tick(sender As Object, e As EventArgs) Handles _Timer.Tick
            ' The last open form is taken as the top one. An invisible form, still loading or
            ' already closing, is skipped for this tick.
            If Application.OpenForms.Count = 0 Then Return
            Dim top As Form = Application.OpenForms(Application.OpenForms.Count - 1)
            If Not top.Visible Then Return
            ' Past the limit, each tick disposes the current top form. The modal stack unwinds one
            ' form per tick until Run returns.
            If (DateTime.Now - _Start).TotalSeconds > 60 Then
                TimedOut = True
                top.BeginInvoke(New MethodInvoker(AddressOf top.Dispose))
                Return
            End If
            If top.GetType().Name = "MessageBoxForm" Then
                ' The message box type is not public, so it is recognised by type name and its
                ' text is read from a private field. Boxes are handled before steps and never use
                ' one up.
                Dim text = CStr(top.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(top))
                If text = "現在の設定内容を保存しますか？" Then
                    ' Mono's box keeps its buttons in order Yes, No, Cancel.
                    Dim no = CType(top.GetType().GetField("buttons", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(top), Button())(1)
                    ' The button is clicked through BeginInvoke, so the box closes after the tick
                    ' ends.
                    top.BeginInvoke(New MethodInvoker(AddressOf no.PerformClick))
                Else
                    Messages.Add(text)
                    top.BeginInvoke(New MethodInvoker(AddressOf top.Close))
                End If
                Return
            End If
            ' The head step is dequeued only when it accepted the top form.
            If _Steps.Count > 0 AndAlso _Steps.Peek()(top) Then _Steps.Dequeue()
        End Sub

        ''' <summary>Mono's open/save dialog: the file name typed in and accepted.</summary>
        Public Sub OnFileDialog(path As String)
            _Steps.Enqueue(Function(f As Form)
                               If f.GetType().Name <> "DialogForm" Then Return False
                               f.BeginInvoke(New MethodInvoker(Sub()
                                                                   ' The file name box is the first control whose type
                                                                   ' is exactly ComboBox and whose text has no "*". The
                                                                   ' filter box, which shows a pattern, is passed over.
                                                                   f.Controls.OfType(Of ComboBox)().First(Function(c) c.GetType() Is GetType(ComboBox) AndAlso Not c.Text.Contains("*")).Text = path
                                                                   CType(f.AcceptButton, Button).PerformClick()
                                                               End Sub))
                               Return True
                           End Function)
        End Sub

        ''' <summary>FmSetupSelect: the data source button that starts the setup.</summary>
        Public Sub StartAt(button As String)
            ' Controls.Find searches nested controls too, and the first match is clicked.
            [On](Of FmSetupSelect)(Sub(f) CType(f.Controls.Find(button, True)(0), Button).PerformClick())
        End Sub

        ''' <summary>
        ''' The designer step: FmDesigner opens the wizard from its load; the columns are taken there,
        ''' then the wizard is left and the designer closed without saving, which ends the run.
        ''' </summary>
        Public Sub EndAtDesigner(runner As Runner)
            ' Columns are read only while FmDesigner is open, because the wizard can also appear
            ' before the designer. The wizard is closed either way, and then FmDesigner is closed.
            ' Its save prompt is answered by the tick.
            [On](Of FmWizardStart)(Sub(f)
                                       If Application.OpenForms.OfType(Of FmDesigner)().Any() Then
                                           DesignerCols = ColNames(runner)
                                       End If
                                       f.Close()
                                   End Sub)
            [On](Of FmDesigner)(Sub(f) f.Close())
        End Sub

        ''' <summary>
        ''' Stopping the timer keeps it from driving forms in later tests.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            _Timer.Stop()
            _Timer.Dispose()
        End Sub
    End Class

    ''' <summary>
    ''' Finds a control by name anywhere in the form and casts it. A missing name throws an index
    ''' error.
    ''' </summary>
    Private Shared Function C(Of T As Control)(f As Form, name As String) As T
        Return CType(f.Controls.Find(name, True)(0), T)
    End Function

    Private Shared Sub Click(f As Form, name As String)
        C(Of Button)(f, name).PerformClick()
    End Sub

    ''' <summary>
    ''' Clicks the button field button in the grid named tableName, on the record whose key field holds
    ''' value (the last record when key is Nothing), through the grid's own button-click event.
    ''' </summary>
    Private Shared Sub ClickField(f As Form, tableName As String, key As String, value As Object, button As String)
        Dim tbl = C(Of UTable)(f, tableName)
        Dim rec = If(key Is Nothing, tbl.Content.Records(tbl.Content.Records.Count - 1), FindRecord(tbl, key, value))
        ' raiseFieldButtonClick is not public, so it is invoked by reflection. The form's own
        ' handler then runs as if the button had been clicked.
        GetType(UTable).GetMethod("raiseFieldButtonClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(tbl, {rec.Fields(button)})
    End Sub

    Private Shared Function FindRecord(table As UTable, key As String, value As Object) As UTable.CRecord
        For Each rec As UTable.CRecord In table.Content.Records
            ' Object.Equals compares values, so a boxed string equal to value matches. If nothing
            ' matches, the exception names the key and the value.
            If Object.Equals(rec.Fields(key).Value, value) Then Return rec
        Next
        Throw New Exception(key & "=" & CStr(value) & " not found")
    End Function

    Private Shared Function NewRunner() As Runner
        ' The framework and an empty style are set up first, because the program's forms rely on
        ' them.
        teltarix.common.MFramework.InitializeFramework()
        teltarix.common.Style.MStyle.Load(New Hashtable())
        ' The environment gets an empty list of assemblies and an empty list of hashtables, so
        ' nothing extra is loaded.
        Dim env As New Environment(New Environment.StartupLogClass(), New List(Of Assembly), New List(Of Hashtable), Nothing, Nothing)
        Dim runner As New Runner(New Controller(env), New ExecuteOptions())
        ' NewInstance gives the runner a fresh instance, whose data sources and columns the tests
        ' read afterwards.
        runner.NewInstance()
        Return runner
    End Function

    Private Shared Function ColNames(runner As Runner) As String
        ' Column names are joined with commas in their order, for example "品名,数量".
        Return String.Join(",", runner.Instance.Cols.Select(Function(col) col.Name))
    End Function

    Private Shared Function Odbc(name As String) As String
        Dim s As String = System.Environment.GetEnvironmentVariable(name)
        ' Fails with a message that says where to get the value when the variable is unset or
        ' empty.
        Assert.False(String.IsNullOrEmpty(s), name & " is not set (tests/sampledb/start.sh prints it)")
        Return s
    End Function

    ' PostgreSQL through ODBC, query builder with a join and an order.
    <Fact>
    Public Sub PostgresQueryBuilderJoinAndOrderReachesDesign()
        Dim runner = NewRunner()
        ' A saved query that no longer fits the schema is reported and replaced by a new one.
        Dim saved As New Query(Query.EDBType.POSTGRES) With {.TableName = "orders"}
        saved.ColNames.Add("gone")
        runner.Instance.DataSrcDB.Query = saved
        Dim invalid As String = Nothing
        Dim designerCols As String = Nothing, orderFits As Boolean = False
        Using robot As New Robot()
            ' Steps are queued in the order the dialogs appear. FmQueryBuilder appears three
            ' times: after the columns, after the join, and after the order.
            robot.StartAt("BtnDataBase")
            robot.On(Of FmSetupDBSelect)(Sub(f)
                                              C(Of ComboBox)(f, "CmbConStringOdbc").Text = Odbc("TEST_PG_ODBC")
                                              Click(f, "BtnQueryBuilder")
                                          End Sub)
            robot.On(Of FmQueryBuilderDBType)(Sub(f)
                                                   C(Of RadioButton)(f, "RadPostgres").Checked = True
                                                   Click(f, "BtnSelect")
                                               End Sub)
            robot.On(Of FmQueryBuilderInvalid)(Sub(f)
                                                    invalid = C(Of TextBox)(f, "TxtErrors").Text
                                                    Click(f, "BtnNewQuery")
                                                End Sub)
            ' Picks the orders row in the table list by its table_name and clicks its select
            ' button.
            robot.On(Of FmQueryBuilderTable)(Sub(f) ClickField(f, "TblTableName", "table_name", "orders", "btn_select"))
            robot.On(Of FmQueryBuilderCols)(Sub(f) Click(f, "BtnOk"))
            ' With no key, the last record of the builder's grid is used for the add-join button.
            robot.On(Of FmQueryBuilder)(Sub(f) ClickField(f, "TblSqlBuilder", Nothing, Nothing, "btn_addjoin"))
            robot.On(Of FmQueryBuilderJoinTable)(Sub(f) ClickField(f, "TblTableName", "table_name", "customers", "btn_select"))
            robot.On(Of FmQueryBuilderJoinCond)(Sub(f)
                                                    Dim col = C(Of ComboBox)(f, "CmbCol"), ref = C(Of ComboBox)(f, "CmbRef")
                                                    ' The join condition is customers.id =
                                                    ' orders.customer_id, and the inner join radio is
                                                    ' set before Next.
                                                    col.SelectedIndex = col.FindStringExact("id")
                                                    ref.SelectedIndex = ref.FindStringExact("orders.customer_id")
                                                    Click(f, "BtnAdd")
                                                    C(Of RadioButton)(f, "RdoInner").Checked = True
                                                    Click(f, "BtnNext")
                                                End Sub)
            robot.On(Of FmQueryBuilderJoinCols)(Sub(f)
                                                    ' The alias c prefixes the joined columns, which
                                                    ' gives c_name and c_city.
                                                    C(Of TextBox)(f, "TxtAlias").Text = "c"
                                                    Click(f, "BtnOk")
                                                End Sub)
            robot.On(Of FmQueryBuilder)(Sub(f) Click(f, "BtnOrder"))
            robot.On(Of FmQueryBuilderOrder)(Sub(f)
                                                 ' Once shown, the tables end above the buttons (the form is scaled after its Resize set them).
                                                 orderFits = C(Of Control)(f, "TblOrderCols").Bottom < C(Of Control)(f, "BtnOk").Top
                                                 ' qty becomes the first order column, so record 0 of
                                                 ' TblOrderCols is qty and its direction is set to
                                                 ' desc.
                                                 ClickField(f, "TblBaseCols", "col_name", "qty", "btn_select")
                                                 C(Of UTable)(f, "TblOrderCols").Content.Records(0).Fields("cmb_direction").Value = "desc"
                                                 Click(f, "BtnOk")
                                             End Sub)
            ' This last FmQueryBuilder step confirms the whole query, which leads on to the column
            ' setup.
            robot.On(Of FmQueryBuilder)(Sub(f) Click(f, "BtnOK"))
            robot.On(Of FmSetupDBCols)(Sub(f) Click(f, "BtnNext"))
            robot.EndAtDesigner(runner)
            runner.Step = Runner.EStep.SETUP_SELECT
            ' Run stays inside the program's form loops, which the robot drives, and returns once
            ' the designer has closed.
            runner.Run()
            designerCols = robot.DesignerCols
            robot.AssertDone()
        End Using
        Assert.Equal("列 orders.gone が見つかりません。", invalid.Trim())
        Assert.True(orderFits)
        ' The join adds only the aliased customer name and city to the six order columns.
        Assert.Equal("id,customer_id,item,qty,price,order_date,c_name,c_city", designerCols)
        Dim src = runner.Instance.DataSrcDB
        Dim sql = src.Query.CreateQuery(runner, src.GetDataProvider(), Nothing)
        ' PRIMARY__ is the alias the query gives its base table.
        Assert.Contains("inner join ""customers"" ""c"" on ""PRIMARY__"".""customer_id"" = ""c"".""id""", sql)
        Dim dt = src.GetDataProvider().GetDataTable(sql)
        Assert.Equal("鈴木工業", dt.Rows(0)("c_name"))
        ' Ordered by qty descending, row 0 holds the largest quantity in the sample data, 250.
        Assert.Equal(250, CInt(dt.Rows(0)("qty")))
    End Sub

    ' MariaDB through ODBC with the string builder, a typed query saved to and loaded from
    ' a Shift_JIS .sql file; a column gets a caption.
    <Fact>
    Public Sub MariaDbTypedQueryReachesDesign()
        Dim runner = NewRunner()
        ' The alias 品名 is non-ASCII, so saving and loading the file must keep it intact in
        ' Shift_JIS.
        Const sql As String = "select o.item 品名, c.name, o.order_date from orders o join customers c on c.id = o.customer_id order by o.id"
        Dim sqlPath = IO.Path.Combine(IO.Path.GetTempPath(), "datasource-test.sql")
        ' Deleting any earlier file means ReadAllText later sees only what this run saved. Delete
        ' does not throw when the file is missing.
        IO.File.Delete(sqlPath)
        Dim designerCols As String = Nothing, shownName As String = Nothing
        Using robot As New Robot()
            robot.StartAt("BtnDataBase")
            ' The string goes through the builder, which puts the right database in.
            robot.On(Of FmSetupDBSelect)(Sub(f)
                                              ' The database name is swapped for one that does not
                                              ' exist. The query can then work only if the builder
                                              ' dialog really puts sample back in.
                                              C(Of ComboBox)(f, "CmbConStringOdbc").Text = Odbc("TEST_MY_ODBC").Replace("Database=sample", "Database=nosuch")
                                              Click(f, "BtnConStringOdbc")
                                          End Sub)
            robot.On(Of FmConStringOdbc)(Sub(f)
                                              C(Of TextBox)(f, "TxtDatabase").Text = "sample"
                                              Click(f, "BtnOk")
                                          End Sub)
            ' FmSetupDBSelect comes back after the builder closes. The connection name is typed in
            ' then and shown later on the query editor's label.
            robot.On(Of FmSetupDBSelect)(Sub(f)
                                              C(Of TextBox)(f, "TxtConName").Text = "MY"
                                              Click(f, "BtnQueryEdit")
                                          End Sub)
            ' Saved to a .sql file and loaded back from it.
            robot.On(Of FmSetupDBQueryEdit)(Sub(f)
                                                 shownName = C(Of Label)(f, "LblProviderInfo").Text
                                                 C(Of TextBox)(f, "TxtQuery").Text = sql
                                                 Click(f, "BtnSave")
                                             End Sub)
            ' Each save or load opens the file dialog, and this step fills in the same path.
            robot.OnFileDialog(sqlPath)
            robot.On(Of FmSetupDBQueryEdit)(Sub(f)
                                                 ' The text box is cleared before loading, so the
                                                 ' later asserts prove the query came from the file.
                                                 C(Of TextBox)(f, "TxtQuery").Text = ""
                                                 Click(f, "BtnLoad")
                                             End Sub)
            robot.OnFileDialog(sqlPath)
            ' The third time FmSetupDBQueryEdit appears, it only moves on to the columns.
            robot.On(Of FmSetupDBQueryEdit)(Sub(f) Click(f, "BtnNext"))
            robot.On(Of FmSetupDBCols)(Sub(f)
                                            ' The caption goes to the column named name and is
                                            ' checked on the instance afterwards.
                                            FindRecord(C(Of UTable)(f, "TblCols"), "name", "name").Fields("caption").Value = "得意先"
                                            Click(f, "BtnNext")
                                        End Sub)
            robot.EndAtDesigner(runner)
            runner.Step = Runner.EStep.SETUP_SELECT
            runner.Run()
            designerCols = robot.DesignerCols
            ' Messages are allowed here because the save shows exactly one box, which is checked
            ' next.
            robot.AssertDone(False)
            Assert.Equal({sqlPath & "を保存しました"}, robot.Messages.ToArray())
        End Using
        Assert.Equal(sql, IO.File.ReadAllText(sqlPath, Text.Encoding.GetEncoding("shift_jis")))
        Assert.Equal("品名,name,order_date", designerCols)
        Assert.Equal("MY", shownName)
        Assert.Equal("MY", runner.Instance.DataSrcDB.ConName)
        Assert.Equal("得意先", runner.Instance.Cols.GetByName("name").Caption)
        ' order_date comes from the source with a date type, so the column is typed DATE.
        Assert.Equal(Fetch.EType.DATE, runner.Instance.Cols.GetByName("order_date").Type)
        ' The typed query is also kept in the environment's recent queries.
        Assert.Contains(sql, runner.Controller.Env.RecentQueries.Cast(Of String))
        Dim dt = runner.Instance.DataSrcDB.GetDataProvider().GetDataTable(sql)
        Assert.Equal("ボルト", dt.Rows(0)("品名"))
    End Sub

    ' SQLGapMySql reads the MariaDB schema; the query builder validates a saved query against it.
    <Fact>
    Public Sub MySqlSchemaValidatesSavedQuery()
        ' Only the MariaDB server is needed here; no dialog is involved.
        Dim schema = New SQLGapMySql().GetDbSchema(New DataProviderOdbc(Odbc("TEST_MY_ODBC")))
        Assert.Equal({"customers", "orders"}, schema.Tables.Select(Function(t) t.Name).OrderBy(Function(n) n).ToArray())
        Dim q As New Query(Query.EDBType.MYSQL) With {.TableName = "orders"}
        q.ColNames.Add("item")
        Dim join As New Query.JoinTable() With {.TableName = "customers", .Alias = "c"}
        ' In each JoinCol, the first argument is the joined table's column and the third is the
        ' base table's column. name against customer_id does not match in type, and nothere does
        ' not exist.
        join.JoinCols.Add(New Query.JoinCol("name", Nothing, "customer_id"))
        join.JoinCols.Add(New Query.JoinCol("id", Nothing, "nothere"))
        q.JoinTables.Add(join)
        q.ColNames.Add("gone")
        ' The base columns are validated before the joins: gone was added last but is reported
        ' first. The join columns follow in the order they were added.
        Assert.Equal({"列 orders.gone が見つかりません。", "列 customers.name と、列 orders.customer_id の型が一致していません。", "列 orders.nothere が見つかりません。"}, q.Validate(schema).ToArray())
    End Sub

    ' Without a server: the SQL that Query builds for Oracle and SQL Server, and their literals.
    <Fact>
    Public Sub OracleAndSqlServerQueryText()
        Dim q As New Query(Query.EDBType.SQLSERVER) With {.TableName = "orders"}
        q.ColNames.Add("id")
        Dim join As New Query.JoinTable() With {.TableName = "customers", .Alias = "c"}
        join.ColNames.Add("name")
        join.JoinCols.Add(New Query.JoinCol("id", Nothing, "customer_id"))
        q.JoinTables.Add(join)
        q.OrderCols.Add(New Query.OrderCol("c", "name", True))
        ' Removing CR and turning LF into "|" flattens the lines. The join appears as a left join
        ' because no inner join was chosen, and the joined column is written under the alias
        ' c_name.
        Assert.Equal("select|[PRIMARY__].[id]|,[c].[name] [c_name]|from [orders] [PRIMARY__]|left join [customers] [c] on [PRIMARY__].[customer_id] = [c].[id]|order by|[c].[name] desc|",
                     q.CreateQuery(Nothing, Nothing, Nothing).Replace(vbCr, "").Replace(vbLf, "|"))
        ' GetDesc followed by the constructor rebuilds the same query, and changing DbType changes
        ' only the quoting.
        q = New Query(q.GetDesc()) With {.DbType = Query.EDBType.ORACLE}
        Assert.Equal("select|""PRIMARY__"".""id""|,""c"".""name"" ""c_name""|from ""orders"" ""PRIMARY__""|left join ""customers"" ""c"" on ""PRIMARY__"".""customer_id"" = ""c"".""id""|order by|""c"".""name"" desc|",
                     q.CreateQuery(Nothing, Nothing, Nothing).Replace(vbCr, "").Replace(vbLf, "|"))
        ' The date literal drops 13:05, while the datetime literal keeps it with hh24.
        Dim d As New Date(2024, 4, 1, 13, 5, 0)
        Assert.Equal("to_date('2024/04/01','yyyy/mm/dd')", SQLGap.GetInstance(Query.EDBType.ORACLE).ToLiteral(Fetch.EType.DATE, d))
        Assert.Equal("to_date('2024/04/01 13:05:00','yyyy/mm/dd hh24:mi:ss')", New SQLGapOracle().ToDateTimeLiteral(d))
        Assert.Equal("'2024/04/01'", SQLGap.GetInstance(Query.EDBType.SQLSERVER).ToLiteral(Fetch.EType.DATE, d))
        ' A quote inside a string literal is doubled.
        Assert.Equal("'O''Brien'", SQLGap.GetInstance(Query.EDBType.SQLSERVER).ToLiteral(Fetch.EType.STRING, "O'Brien"))
        ' Removing a joined table removes the tables joined to it, and the ones joined to those.
        Dim o2 As New Query.JoinTable() With {.TableName = "orders", .Alias = "o2"}
        ' o2 joins to c, and c2 joins to o2. Removing c, the first joined table, therefore has to
        ' remove both of them.
        o2.JoinCols.Add(New Query.JoinCol("customer_id", "c", "id"))
        Dim c2 As New Query.JoinTable() With {.TableName = "customers", .Alias = "c2"}
        c2.JoinCols.Add(New Query.JoinCol("id", "o2", "customer_id"))
        q.JoinTables.AddRange({o2, c2})
        q.RemoveTable(q.JoinTables(0))
        Assert.Empty(q.JoinTables)
    End Sub

    ' A wrong connection string is refused with the program's message and setup stays open.
    <Fact>
    Public Sub WrongConnectionStringIsRefused()
        Dim runner = NewRunner()
        Using robot As New Robot()
            robot.On(Of FmSetupDBSelect)(Sub(f)
                                              ' Port 1 makes the connection fail. The error box is
                                              ' recorded, and FmSetupDBSelect stays open for the
                                              ' next step.
                                              C(Of ComboBox)(f, "CmbConStringOdbc").Text = "Driver={PostgreSQL Unicode};Server=127.0.0.1;Port=1;Database=none;Uid=postgres;"
                                              Click(f, "BtnQueryBuilder")
                                          End Sub)
            robot.On(Of FmSetupDBSelect)(Sub(f) Click(f, "BtnBack"))
            ' SetupDB is run directly, with no StartAt. Back returns the runner to SETUP_SELECT,
            ' which is checked below.
            Call New SetupDB(runner).Run()
            robot.AssertDone(False)
            Assert.StartsWith("エラーが発生しました", Assert.Single(robot.Messages))
        End Using
        Assert.Equal(Runner.EStep.SETUP_SELECT, runner.Step)
    End Sub

    ' A protected connection keeps only a digest of the password, and the password is asked
    ' for again before the connection string can be seen.
    <Fact>
    Public Sub ProtectedConnectionAsksForPassword()
        Dim runner = NewRunner()
        Dim shown As New List(Of String)
        Using robot As New Robot()
            robot.On(Of FmSetupDBSelect)(Sub(f)
                                              C(Of ComboBox)(f, "CmbConStringOdbc").Text = Odbc("TEST_PG_ODBC")
                                              C(Of CheckBox)(f, "ChkProtect").Checked = True
                                              Click(f, "BtnQueryEdit")
                                          End Sub)
            robot.On(Of FmPassword)(Sub(f)
                                        ' The first OK with a different confirmation raises a
                                        ' modal mismatch box. Click waits inside that box until
                                        ' the tick closes it, and the matching confirmation then
                                        ' goes through.
                                        C(Of TextBox)(f, "TxtPassword").Text = "秘密pw"
                                        C(Of TextBox)(f, "TxtPasswordConfirm").Text = "x"
                                        Click(f, "BtnOk")
                                        C(Of TextBox)(f, "TxtPasswordConfirm").Text = "秘密pw"
                                        Click(f, "BtnOk")
                                    End Sub)
            robot.On(Of FmSetupDBQueryEdit)(Sub(f) Click(f, "BtnBack"))
            robot.On(Of FmSetupDBSelect)(Sub(f)
                                              ' While protected, the box shows only a placeholder,
                                              ' and the description holds the encrypted string.
                                              shown.Add(C(Of ComboBox)(f, "CmbConStringOdbc").Text)
                                              shown.Add(runner.Instance.DataSrcDB.GetDesc()("constring"))
                                              ' Unchecking the box asks for the password; the
                                              ' wrong one is refused with a message, and then the
                                              ' right one is accepted.
                                              C(Of CheckBox)(f, "ChkProtect").Checked = False
                                          End Sub)
            robot.On(Of FmPasswordConfirm)(Sub(f)
                                               C(Of TextBox)(f, "TxtPassword").Text = "違う"
                                               Click(f, "BtnOk")
                                               C(Of TextBox)(f, "TxtPassword").Text = "秘密pw"
                                               Click(f, "BtnOk")
                                           End Sub)
            robot.On(Of FmSetupDBSelect)(Sub(f)
                                              shown.Add(C(Of ComboBox)(f, "CmbConStringOdbc").Text)
                                              Click(f, "BtnBack")
                                          End Sub)
            Call New SetupDB(runner).Run()
            robot.AssertDone(False)
            Assert.Equal({"パスワードが一致しません", "パスワードが正しくありません"}, robot.Messages.ToArray())
        End Using
        Assert.Equal(Runner.EStep.SETUP_SELECT, runner.Step)
        ' The first value read is the placeholder, not the connection string.
        Assert.Equal("[パスワードで保護されています]", shown(0))
        ' Saved encrypted while protected; the real string is shown only after the password.
        Assert.NotEqual(Odbc("TEST_PG_ODBC"), shown(1))
        ' The stored string decrypts back to the real connection string.
        Assert.Equal(Odbc("TEST_PG_ODBC"), CryptUtil.DecryptConString(shown(1)))
        Assert.Equal(Odbc("TEST_PG_ODBC"), shown(2))
        ' The typed password is not kept on the data source afterwards.
        Assert.Null(runner.Instance.DataSrcDB.Password)
    End Sub

    ' A Shift_JIS CSV gives its heading row as columns.
    <Fact>
    Public Sub ShiftJisCsvReachesDesign()
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "datasource-test.csv")
        ' The quoted heading "単価" loses its quotes in the column name, as the assert below shows.
        IO.File.WriteAllText(path, "品名,数量,""単価""" & vbCrLf & "りんご,3,100" & vbCrLf, Text.Encoding.GetEncoding("shift_jis"))
        Dim runner = NewRunner()
        Dim designerCols As String = Nothing
        Using robot As New Robot()
            robot.StartAt("BtnFile")
            robot.On(Of FmSetupFile)(Sub(f) Click(f, "BtnPath"))
            robot.OnFileDialog(path)
            robot.On(Of FmSetupFile)(Sub(f) Click(f, "BtnNext"))
            robot.On(Of FmSetupFileCols)(Sub(f) Click(f, "BtnNext"))
            robot.EndAtDesigner(runner)
            runner.Step = Runner.EStep.SETUP_SELECT
            ' The robot drives the program from the first screen until the designer closes, then
            ' Run returns.
            runner.Run()
            designerCols = robot.DesignerCols
            robot.AssertDone()
        End Using
        Assert.Equal("品名,数量,単価", designerCols)
        ' The chosen file's path is kept on the file data source.
        Assert.Equal(path, runner.Instance.DataSrcFile.Path)
    End Sub

    ' An XLSX sheet is chosen, then the heading cell; the columns start there.
    <Fact>
    Public Sub XlsxSheetAndHeadingCellReachDesign()
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "datasource-test.xlsx")
        Using book As New NPOI.XSSF.UserModel.XSSFWorkbook()
            ' The first sheet is a decoy. On the second, row 0 holds a title and the headings
            ' start at row 1, column 1.
            book.CreateSheet("表紙").CreateRow(0).CreateCell(0).SetCellValue("見出しではない")
            Dim sheet = book.CreateSheet("明細")
            sheet.CreateRow(0).CreateCell(0).SetCellValue("明細一覧")
            Dim row = sheet.CreateRow(1)
            row.CreateCell(1).SetCellValue("品名")
            row.CreateCell(2).SetCellValue("数量")
            row = sheet.CreateRow(2)
            row.CreateCell(1).SetCellValue("みかん")
            row.CreateCell(2).SetCellValue(5)
            Using fs As New IO.FileStream(path, IO.FileMode.Create)
                book.Write(fs)
            End Using
        End Using
        Dim runner = NewRunner()
        Dim designerCols As String = Nothing
        Using robot As New Robot()
            robot.StartAt("BtnFile")
            robot.On(Of FmSetupFile)(Sub(f) Click(f, "BtnPath"))
            robot.OnFileDialog(path)
            robot.On(Of FmSetupFileSheet)(Sub(f)
                                              ' The heading row is not on the first sheet, so the
                                              ' sheet is chosen by its name.
                                              C(Of ListBox)(f, "LstSheets").SelectedItem = "明細"
                                              Click(f, "BtnSelect")
                                          End Sub)
            robot.On(Of FmSetupFilePos)(Sub(f)
                                            ' Focusing record 1, field 1, which are zero-based,
                                            ' picks the heading cell. PosRow and PosCol are both 1
                                            ' below.
                                            C(Of UTable)(f, "TblData").Content.Records(1).Fields(1).Focus()
                                            Click(f, "BtnNext")
                                        End Sub)
            ' FmSetupFile comes back after the position is chosen, and Next moves on to the
            ' columns.
            robot.On(Of FmSetupFile)(Sub(f) Click(f, "BtnNext"))
            robot.On(Of FmSetupFileCols)(Sub(f) Click(f, "BtnNext"))
            robot.EndAtDesigner(runner)
            runner.Step = Runner.EStep.SETUP_SELECT
            runner.Run()
            designerCols = robot.DesignerCols
            robot.AssertDone()
        End Using
        Assert.Equal("品名,数量", designerCols)
        With runner.Instance.DataSrcFile
            Assert.Equal(("明細", 1, 1), (.SheetName, .PosRow, .PosCol))
        End With
    End Sub

    ' From the runner's start: typed-in columns (a blank name is skipped, none at all is
    ' refused) take the program on to the designer.
    <Fact>
    Public Sub TypedInColumnsReachDesignerFromStart()
        Dim runner = NewRunner()
        Dim cols As String = Nothing
        Using robot As New Robot()
            robot.StartAt("BtnEdit")
            robot.On(Of FmSetupEditCols)(Sub(f)
                                             ' UDataTableBase provides AddRecord, which returns
                                             ' the new record.
                                             Dim tbl = C(Of UDataTableBase)(f, "TblCols")
                                             ' With only one blank record, the first Next is
                                             ' refused with a message, and the form stays open.
                                             tbl.AddRecord()
                                             Click(f, "BtnNext")
                                             ' Spaces around the name are trimmed, so " 氏名 "
                                             ' becomes 氏名.
                                             tbl.Content.Records(0).Fields("name").Value = " 氏名 "
                                             tbl.AddRecord().Fields("name").Value = "住所"
                                             ' The trailing blank record is skipped, so only two
                                             ' columns reach the designer.
                                             tbl.AddRecord()
                                             Click(f, "BtnNext")
                                         End Sub)
            robot.EndAtDesigner(runner)
            runner.Step = Runner.EStep.SETUP_SELECT
            runner.Run()
            cols = robot.DesignerCols
            robot.AssertDone(False)
            Assert.Equal({"列が入力されていません"}, robot.Messages.ToArray())
        End Using
        Assert.Equal("氏名,住所", cols)
    End Sub

End Class
