Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Windows.Forms
Imports rapidreport.designer
Imports teltarix.table
Imports Xunit

''' <summary>
''' Fetch with conditions, typed rows, preview, print, PDF, Excel, console modes,
''' data table and extensions. The database test reads TEST_PG_ODBC (tests/sampledb/start.sh).
''' </summary>
Public Class FetchOutputTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own temporary folder under a fresh GUID, because xUnit builds a new
    ''' instance of the class for every test. The CSVs, reports, parameter files and outputs of one
    ''' test therefore never meet those of another.
    ''' </summary>
    Private ReadOnly _Dir As String = Path.Combine(Path.GetTempPath(), "fetchtests_" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        ' The folder must exist before Csv, CsvReport or any test writes into it.
        Directory.CreateDirectory(_Dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Removes the folder and everything in it. Any failure to delete is ignored, so leftover
        ' files never fail a test that has already passed.
        Try
            Directory.Delete(_Dir, True)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Every runner starts by initializing the framework and loading an empty style table. The
    ''' Environment it gets has no assemblies and no extra tables. With no options a default
    ''' ExecuteOptions is used; a test that passes ReportRunnerFilePath gets a runner that loads
    ''' that saved report when Run is called.
    ''' </summary>
    Private Shared Function NewRunner(Optional options As ExecuteOptions = Nothing) As Runner
        teltarix.common.MFramework.InitializeFramework()
        teltarix.common.Style.MStyle.Load(New Hashtable())
        Dim env As New Environment(New Environment.StartupLogClass(), New List(Of Assembly), New List(Of Hashtable), Nothing, Nothing)
        Dim runner As New Runner(New Controller(env), If(options, New ExecuteOptions()))
        ' NewInstance must run before callers touch runner.Instance, since every helper and test
        ' fills that instance directly.
        runner.NewInstance()
        Return runner
    End Function

    ''' <summary>A report of the wizard's kind: a title band with the runner method, then one band per record.</summary>
    Private Shared Function ReportDesc(title As String, ParamArray exps() As String) As Hashtable
        ' Field i is placed at x1 = i*120 and x2 = x1+110, so the three fields .id, .item and .qty
        ' sit at 0–110, 120–230 and 240–350.
        Dim els As New ArrayList
        For i As Integer = 0 To exps.Length - 1
            els.Add(New Hashtable From {{"type", "field"}, {"exp", exps(i)},
                {"layout", New Hashtable From {{"x1", i * 120}, {"y1", 0}, {"x2", i * 120 + 110}, {"y2", 20}}}})
        Next
        ' The head band is 30 high, is marked for every page, and holds a single text element
        ' spanning x 10 to 500. Tests that put #{...} in the title read the printed result of that
        ' expression.
        Dim head As New Hashtable From {{"size", New Hashtable From {{"initial", 30}}}, {"every_page", True},
            {"elements", New ArrayList From {New Hashtable From {{"type", "text"}, {"text", title},
                {"layout", New Hashtable From {{"x1", 10}, {"y1", 0}, {"x2", 500}, {"y2", 20}}}}}}}
        ' The body band is 20 high and holds the field elements. It sits inside a group flagged as
        ' detail, so it repeats once per record.
        Dim body As New Hashtable From {{"size", New Hashtable From {{"initial", 20}}}, {"elements", els}}
        Dim detail As New Hashtable From {{"group", New Hashtable From {{"detail", True}, {"contents", New ArrayList From {body}}}}}
        ' The root group's contents are (head, detail) in that order. Tests reach the detail group
        ' as contents(1) and the title text as contents(0).elements(0).
        Return New Hashtable From {{"caption", "受注"},
            {"paper", New Hashtable From {{"type", "a4"}, {"margin", New Hashtable From {{"top", 20}, {"left", 20}, {"bottom", 20}, {"right", 20}}}}},
            {"group", New Hashtable From {{"contents", New ArrayList From {head, detail}}}}}
    End Function

    Private Shared Sub SetCols(runner As Runner)
        ' Replaces any columns already present with id, item and qty in that order. This matches
        ' the header Csv writes and the columns PgOrders selects.
        runner.Instance.Cols = New Fetch.Cols()
        runner.Instance.Cols.AddCol("id", Fetch.EType.NUMBER)
        runner.Instance.Cols.AddCol("item", Fetch.EType.STRING)
        runner.Instance.Cols.AddCol("qty", Fetch.EType.NUMBER)
    End Sub

    ''' <summary>A runner on the orders of the PostgreSQL sample (TEST_PG_ODBC) through the query builder, by id.</summary>
    Private Shared Function PgOrders(ParamArray colNames() As String) As Runner
        ' The test fails at this point, with a hint in the message, when the connection string is
        ' missing. It never reaches the runner in that case.
        Dim con As String = System.Environment.GetEnvironmentVariable("TEST_PG_ODBC")
        Assert.False(String.IsNullOrEmpty(con), "TEST_PG_ODBC is not set (tests/sampledb/start.sh prints it)")
        Dim runner = NewRunner()
        With runner.Instance
            ' Build mode generates SQL from the Query object, not from a typed query string. Cols
            ' is still set by SetCols afterwards, so rows are read as id, item and qty even when
            ' fewer columns are selected.
            .DataSrcType = rapidreport.designer.Runner.EDataSrcType.DB
            .DataSrcDB.ConString = con
            .DataSrcDB.Mode = DataSrcDB.EMode.BUILD
            .DataSrcDB.Query = New Query(Query.EDBType.POSTGRES) With {.TableName = "orders"}
            ' The selected columns come from the caller. PgOrders() with no names leaves the list
            ' empty, as DbEditedQueryFetch does before it switches to edit mode.
            .DataSrcDB.Query.ColNames.AddRange(colNames)
            .DataSrcDB.Query.OrderCols.Add(New Query.OrderCol(Nothing, "id", False))
        End With
        SetCols(runner)
        Return runner
    End Function

    ''' <summary>The preview step: the ids it shows are taken, then it is closed.</summary>
    Private Shared Sub OnPreviewIds(robot As DataSourceTests.Robot, ids As List(Of Integer))
        ' Registers a handler for the next preview. It reads the id of every row the preview's
        ' data source holds, converts each to Integer into the caller's list, and closes the
        ' preview so the run returns to the fetch form.
        robot.On(Of FmPrintPreview)(Sub(f)
                                        For i As Integer = 0 To f.DataCompound.DataSource.Size - 1
                                            ids.Add(CInt(f.DataCompound.DataSource.Get(i, "id")))
                                        Next
                                        f.Close()
                                    End Sub)
    End Sub

    ''' <summary>Writes a Shift_JIS CSV of orders (header only when rows is empty).</summary>
    Private Function Csv(name As String, ParamArray rows() As String) As String
        ' Writes the header line, then each row followed by CRLF. With no rows only the header is
        ' written, which is how ConsoleReturnCodes builds a source with no data.
        Dim p As String = Path.Combine(_Dir, name)
        File.WriteAllText(p, "id,item,qty" & vbCrLf & String.Join("", rows.Select(Function(r) r & vbCrLf)), Encoding.GetEncoding("shift_jis"))
        Return p
    End Function

    ''' <summary>Saves a .rrrn reading a CSV, and returns its path.</summary>
    Private Function CsvReport(csvPath As String, title As String, Optional excelSheet As Boolean = False, Optional edit As Action(Of Hashtable) = Nothing) As String
        ' A file data source pointing at the CSV, with the three standard columns and a
        ' three-field report. excel_sheet is always written, False unless asked for.
        Dim runner = NewRunner()
        runner.Instance.DataSrcType = rapidreport.designer.Runner.EDataSrcType.FILE
        runner.Instance.DataSrcFile.Path = csvPath
        SetCols(runner)
        runner.Instance.ReportDesc = ReportDesc(title, ".id", ".item", ".qty")
        runner.Instance.ReportDesc("excel_sheet") = excelSheet
        ' The edit callback can reshape the report description before it is saved, as the Excel
        ' tests do to add bands or move elements.
        If edit IsNot Nothing Then edit(runner.Instance.ReportDesc)
        ' Every call saves to the same orders.rrrn. A second call in one test overwrites the first
        ' report, and ConsoleReturnCodes relies on exactly that.
        Dim p As String = Path.Combine(_Dir, "orders.rrrn")
        runner.Save(p)
        Return p
    End Function

    ' Runs the program's start with a command line; any window that opens is closed.
    Private Shared Function Main(ParamArray args() As String) As Integer
        ' The exit code comes back through the closure. Running inside WithFormCloser means any
        ' dialog the command line opens, such as the print dialog, is closed by the timer rather
        ' than blocking the test.
        Dim ret As Integer = -1
        TestUtil.WithFormCloser(Sub() ret = rapidreport.designer.Main.DesignerMain(New ReadOnlyCollection(Of String)(args)))
        Return ret
    End Function

    Private Shared Function PdfText(p As String) As String
        ' The PDF bytes are read as ASCII, so only ASCII content can be matched. Searches such as
        ' "(5/10)" or "(x)" look for PDF literal strings in parentheses.
        Return Encoding.ASCII.GetString(File.ReadAllBytes(p))
    End Function

    ' PostgreSQL fetch with two conditions joined by AND, shown in the preview.
    <Fact>
    Public Sub DbConditionsFetchIntoPreview()
        ' The report is saved first and its conditions are saved beside it with SaveParam. The
        ' second runner then loads both from the path.
        Dim rrrn As String = Path.Combine(_Dir, "db.rrrn")
        Dim setup = PgOrders("id", "item", "qty")
        ' The title evaluates runner.cond, the text of the conditions applied. The last assertions
        ' read that text back through the environment's runner method.
        setup.Instance.ReportDesc = ReportDesc("#{runner.cond}", ".id", ".item", ".qty")
        setup.Save(rrrn)
        ' qty >= 20 and item like '%ん%': りんご (102) and みかん (104).
        Dim conds As New Conditions
        ' LARGER_EQ takes one parameter, given as the decimal 20.
        conds.Add(New Conditions.Col(True, Nothing, "qty", setup.Instance.Cols.GetByName("qty"), Conditions.EMethod.LARGER_EQ, Conditions.EJoinType.AND))
        conds(0).Params.Add(20D)
        conds.Add(New Conditions.Col(True, Nothing, "item", setup.Instance.Cols.GetByName("item"), Conditions.EMethod.LIKE, Conditions.EJoinType.AND))
        ' The LIKE condition is given four parameter slots, with only the first filled.
        conds(1).Params.AddRange({"ん", Nothing, Nothing, Nothing})
        ' Conditions are stored under the key "db_build", the same key the run writes back and the
        ' final assertion reads.
        setup.SaveParam(New Hashtable From {{"db_build", conds.GetParam()}})

        Dim runner = NewRunner(New ExecuteOptions With {.ReportRunnerFilePath = rrrn})
        ' The -1 and False starting values show whether a handler never ran. Such a case fails the
        ' assertions instead of passing silently.
        Dim ids As New List(Of Object), pages As Integer = -1, condRows As Integer = -1, found As Boolean = False, multi As Boolean = False
        Dim colChoices As DataTable = Nothing, methodText As String = Nothing
        Using robot As New DataSourceTests.Robot()
            ' Handlers are registered in the order the forms are expected to appear: the fetch
            ' form, then the preview, then the fetch form again so it can be closed.
            robot.On(Of FmFetchDBBuild)(Sub(f)
                                            ' Two conditions were saved, yet the table is expected
                                            ' to hold three rows.
                                            condRows = f.TblCond.Content.Records.Count
                                            ' The column combo keeps its list after the form has loaded its tables.
                                            colChoices = CType(f.TblCond.Content.RecordProvider.FieldDescs("_cond_colname").Provider, teltarix.common.CInputFieldProviderBase).SelectTable
                                            ' The method column shows its caption, not the enum's number.
                                            Dim fld = f.TblCond.Content.Records(0).Fields("_cond_method")
                                            Dim mp = CType(fld.Desc.Provider, teltarix.common.CInputFieldProviderBase)
                                            ' The editor's provider formats the stored method
                                            ' value against its select table, which yields the
                                            ' caption checked below.
                                            methodText = mp.Provider().FormatValue(fld.Value, mp.SelectTable)
                                            f.BtnPreview.PerformClick()
                                        End Sub)
            robot.On(Of FmPrintPreview)(Sub(f)
                                            pages = f.PrintPreview.PageCount
                                            For i As Integer = 0 To f.DataCompound.DataSource.Size - 1
                                                ids.Add(f.DataCompound.DataSource.Get(i, "id"))
                                            Next
                                            ' A search also fills the search panel; multi-page view replaces the single page.
                                            f.PrintPreviewSearch.TxtSearch.Text = "みかん"
                                            found = f.PrintPreviewSearch.SearchNext() AndAlso f.PrintPreviewSearchPanel.LstResult.Items.Count = 1
                                            f.ChkMultiPage.Checked = True
                                            ' Ticking the multi-page box must show the multi-page
                                            ' view and hide the single-page one.
                                            multi = f.PrintPreviewMultiPage.Visible AndAlso Not f.PrintPreview.Visible
                                            f.Close()
                                        End Sub)
            robot.On(Of FmFetchDBBuild)(Sub(f) f.BtnClose.PerformClick())
            ' Run returns 0 once the fetch form is closed normally. A timeout means some expected
            ' form never appeared; its messages are joined into the failure text.
            Assert.Equal(0, runner.Run())
            Assert.False(robot.TimedOut, String.Join("/", robot.Messages))
        End Using
        Assert.Equal(3, condRows)
        ' The column list has three rows, matching the three columns SetCols defines.
        Assert.Equal(3, colChoices.Rows.Count)
        Assert.Equal("以上", methodText)
        ' Ids are converted to Integer and boxed before they are compared. This way the check does
        ' not depend on which numeric type the data source returns.
        Assert.Equal(New Object() {102, 104}, ids.Select(Function(v) CObj(CInt(v))).ToArray())
        Assert.Equal(1, pages)
        Assert.True(found)
        Assert.True(multi)
        Assert.Contains("を含む", runner.Controller.Env.GetRunnerMethod().Instance.Cond)
        ' The run saved the conditions again beside the .rrrn.
        Assert.Equal(2, DirectCast(runner.LoadParam()("db_build"), ArrayList).Count)
    End Sub

    ' A date range typed key by key into the condition table's date editors.
    <Fact>
    Public Sub TypedDateRangeFetchesTheOrdersInIt()
        Dim rrrn As String = Path.Combine(_Dir, "date.rrrn")
        ' The query selects id and order_date, and the columns are then replaced by id (number)
        ' and order_date (date). The condition's column must therefore be a date for the date
        ' editors to open.
        Dim setup = PgOrders("id", "order_date")
        With setup.Instance
            .Cols = New Fetch.Cols()
            .Cols.AddCol("id", Fetch.EType.NUMBER)
            .Cols.AddCol("order_date", Fetch.EType.DATE)
            .ReportDesc = ReportDesc("", ".id")
        End With
        setup.Save(rrrn)
        ' The BETWEEN condition is saved with no parameters. Both bounds come only from the keys
        ' typed below.
        Dim conds As New Conditions From {New Conditions.Col(True, Nothing, "order_date", setup.Instance.Cols.GetByName("order_date"), Conditions.EMethod.BETWEEN, Conditions.EJoinType.AND)}
        setup.SaveParam(New Hashtable From {{"db_build", conds.GetParam()}})

        Dim runner = NewRunner(New ExecuteOptions With {.ReportRunnerFilePath = rrrn})
        Dim ids As New List(Of Integer)
        Using robot As New DataSourceTests.Robot()
            robot.On(Of FmFetchDBBuild)(Sub(f)
                                            ' Pass 0 fills _cond_param_0 with the lower bound and
                                            ' pass 1 fills _cond_param_1 with the upper bound.
                                            For i As Integer = 0 To 1
                                                f.TblCond.FocusField = f.TblCond.Content.Records(0).Fields("_cond_param_" & i)
                                                ' StartEdit opens the editor on the focused field,
                                                ' and its control is the target for the simulated
                                                ' keys.
                                                Dim box = CType(f.TblCond.StartEdit(), Control)
                                                ' Indexing the array literal by i picks one
                                                ' eight-digit string, whose characters are then sent
                                                ' one by one.
                                                For Each ch In {"20240402", "20240405"}(i)
                                                    ' A key as the message loop hands it on: the key down first, then its character.
                                                    If Not box.PreProcessMessage(Message.Create(box.Handle, &H100, New IntPtr(AscW(ch)), IntPtr.Zero)) Then
                                                        ' 0x100 is WM_KEYDOWN and 0x102 is WM_CHAR. The
                                                        ' character is delivered only when PreProcessMessage
                                                        ' did not consume the key down, mirroring the
                                                        ' message loop. WndProc is protected, so it is
                                                        ' reached by reflection.
                                                        box.GetType().GetMethod("WndProc", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(box, {Message.Create(box.Handle, &H102, New IntPtr(AscW(ch)), IntPtr.Zero)})
                                                    End If
                                                Next
                                                ' Leaving with ENTER commits the typed value to the
                                                ' condition before the next bound or the preview.
                                                f.TblCond.LeaveEdit("ENTER")
                                            Next
                                            f.BtnPreview.PerformClick()
                                        End Sub)
            OnPreviewIds(robot, ids)
            robot.On(Of FmFetchDBBuild)(Sub(f) f.BtnClose.PerformClick())
            Assert.Equal(0, runner.Run())
            robot.AssertDone()
        End Using
        ' Both bounds are inclusive here: orders dated from the first to the second typed date
        ' give ids 102, 103 and 104.
        Assert.Equal({102, 103, 104}, ids)
    End Sub

    ' The WHERE clause from conditions joined by AND and OR.
    <Fact>
    Public Sub ConditionsJoinAndOrInWhereClause()
        Dim runner = NewRunner()
        SetCols(runner)
        Dim conds As New Conditions
        ' BETWEEN uses two parameters, 10 and 100, for the lower and upper bound.
        conds.Add(New Conditions.Col(True, Nothing, "qty", runner.Instance.Cols.GetByName("qty"), Conditions.EMethod.BETWEEN, Conditions.EJoinType.AND))
        conds(0).Params.AddRange({10D, 100D})
        conds.Add(New Conditions.Col(True, Nothing, "item", runner.Instance.Cols.GetByName("item"), Conditions.EMethod.EQ, Conditions.EJoinType.OR))
        conds(1).Params.AddRange({"a", Nothing})
        conds.Add(New Conditions.Col(True, Nothing, "id", runner.Instance.Cols.GetByName("id"), Conditions.EMethod.ISNULL, Conditions.EJoinType.AND))
        ' The first argument False turns this condition off. The expected SQL has no "is not
        ' null", so a disabled condition adds nothing.
        conds.Add(New Conditions.Col(False, Nothing, "id", runner.Instance.Cols.GetByName("id"), Conditions.EMethod.NOTNULL, Conditions.EJoinType.AND))
        ' Seeding with "where 1 = 1" lets every condition that SetSql appends begin with a
        ' connector.
        Dim sb As New StringBuilder("where 1 = 1")
        conds.SetSql(runner, SQLGap.GetInstance(Query.EDBType.POSTGRES), sb)
        ' Runs of whitespace collapse to single spaces, so the comparison ignores how SetSql
        ' breaks lines.
        Dim sql As String = System.Text.RegularExpressions.Regex.Replace(sb.ToString(), "\s+", " ")
        ' In this trace each column's join type links it to the next term. qty's AND links it to
        ' item; item's OR links item to id, and that OR pair is wrapped in parentheses. Columns
        ' are qualified with the alias PRIMARY__ and numbers are written unquoted.
        Assert.Equal("where 1 = 1 and ""PRIMARY__"".""qty"" between 10 and 100 and ( ""PRIMARY__"".""item"" = 'a' or ""PRIMARY__"".""id"" is null ) ", sql)
    End Sub

    ' "以外" and "含まない" with several values, on a joined column, run on PostgreSQL; "以外(時刻)" on MariaDB.
    <Fact>
    Public Sub NotEqualAndNotLikeWithSeveralValuesFetch()
        Dim runner = PgOrders("id", "item", "order_date")
        ' Inner join to customers under alias c. Its city column is selected alongside the primary
        ' table's columns.
        Dim join As New Query.JoinTable() With {.TableName = "customers", .Alias = "c", .JoinType = Query.EJoinType.INNER}
        join.JoinCols.Add(New Query.JoinCol("id", Nothing, "customer_id"))
        join.ColNames.Add("city")
        runner.Instance.DataSrcDB.Query.JoinTables.Add(join)
        ' The joined column's name must equal what Query.GetAliasColName returns for ("c",
        ' "city"), or GetByName finds no column for the condition.
        runner.Instance.Cols.AddCol("c_city", Fetch.EType.STRING)
        runner.Instance.Cols.AddCol("order_date", Fetch.EType.DATE)
        ' Each list starts with a saved condition on qty, which the query does not select: it is
        ' skipped and the one after it still applies.
        Dim ids = Function(tbl As String, col As String, method As Conditions.EMethod, values As Object())
                      Dim conds As New Conditions From {New Conditions.Col(True, Nothing, "qty", runner.Instance.Cols.GetByName("qty"), Conditions.EMethod.LARGER_EQ, Conditions.EJoinType.AND)}
                      ' With tbl Nothing the plain column name is looked up, such as item or
                      ' order_date.
                      conds.Add(New Conditions.Col(True, tbl, col, runner.Instance.Cols.GetByName(Query.GetAliasColName(tbl, col)), method, Conditions.EJoinType.AND))
                      conds(1).Params.AddRange(values)
                      ' GetDataSource fetches directly with the parameter table, without opening
                      ' any form. It is called once per condition list on the same runner.
                      Dim ds = runner.Instance.DataSrcDB.GetDataSource(runner, New Hashtable From {{"db_build", conds.GetParam()}}, runner.Controller.Env.GetRunnerMethod())
                      ' Ids are sorted so the result does not depend on the database's row order.
                      Return Enumerable.Range(0, ds.Size).Select(Function(i) CInt(ds.Get(i, "id"))).OrderBy(Function(i) i).ToArray()
                  End Function
        ' NOTEQ is given two values in its four slots, and both are excluded.
        Assert.Equal({103}, ids("c", "city", Conditions.EMethod.NOTEQ, {"大阪", "東京", Nothing, Nothing}))
        Assert.Equal({103, 105}, ids(Nothing, "item", Conditions.EMethod.NOTLIKE, {"ボ", "ん", Nothing, Nothing}))
        ' MariaDB compares the date column with the time literal as a date-time (PostgreSQL reads the literal as a date).
        runner.Instance.DataSrcDB.ConString = System.Environment.GetEnvironmentVariable("TEST_MY_ODBC")
        ' The same query, with its join and columns, is reused on MySQL by changing only the
        ' connection string and database type.
        runner.Instance.DataSrcDB.Query.DbType = Query.EDBType.MYSQL
        Assert.Equal({101, 103, 105}, ids(Nothing, "order_date", Conditions.EMethod.NOTEQ_TIME, {#2024/04/02#, #2024/04/05#, Nothing, Nothing}))
    End Sub

    ' The query edited before the fetch (FmFetchDBEdit) replaces the saved one.
    <Fact>
    Public Sub DbEditedQueryFetch()
        Dim setup = PgOrders()
        ' Edit mode runs QueryString as typed, and FmFetchDBEdit opens with it before the fetch.
        setup.Instance.DataSrcDB.Mode = DataSrcDB.EMode.EDIT
        setup.Instance.DataSrcDB.QueryString = "select id, item, qty from orders order by id"
        setup.Instance.ReportDesc = ReportDesc("q", ".id", ".item", ".qty")
        Dim rrrn As String = Path.Combine(_Dir, "dbedit.rrrn")
        setup.Save(rrrn)
        Dim runner = NewRunner(New ExecuteOptions With {.ReportRunnerFilePath = rrrn})
        Dim ids As New List(Of Integer), reset As Boolean = False
        Using robot As New DataSourceTests.Robot()
            robot.On(Of FmFetchDBEdit)(Sub(f)
                                           f.TxtQuery.Text = "select id, item, qty from orders where qty > 100 order by id"
                                           ' The reset button is read after the text has been
                                           ' changed away from the saved query.
                                           reset = f.BtnReset.Enabled
                                           f.BtnPreview.PerformClick()
                                       End Sub)
            OnPreviewIds(robot, ids)
            robot.On(Of FmFetchDBEdit)(Sub(f) f.BtnClose.PerformClick())
            Assert.Equal(0, runner.Run())
            Assert.False(robot.TimedOut, String.Join("/", robot.Messages))
        End Using
        Assert.True(reset)
        Assert.Equal({105}, ids.ToArray())
        ' The edited query was saved under db_edit.query_string, so the next run starts from it.
        Assert.Contains("qty > 100", CStr(runner.LoadParam()("db_edit")("query_string")))
    End Sub

    ' Another CSV picked again in FmFetchFile is the one fetched.
    <Fact>
    Public Sub FileFetchPicksAnotherCsv()
        ' The report itself points at a.csv with one row. The preview must show b.csv's rows
        ' instead.
        Dim rrrn = CsvReport(Csv("a.csv", "1,x,5"), "f")
        Dim other = Csv("b.csv", "7,apple,250", "8,pear,12")
        Dim runner = NewRunner(New ExecuteOptions With {.ReportRunnerFilePath = rrrn})
        Dim items As New List(Of String)
        Using robot As New DataSourceTests.Robot()
            robot.On(Of FmFetchFile)(Sub(f)
                                         ' Picked twice: the second pick keeps the file.
                                         Dim loadCsv = f.GetType().GetMethod("_LoadCsv", BindingFlags.NonPublic Or BindingFlags.Instance)
                                         ' _LoadCsv is private and is invoked by reflection with
                                         ' the new path, as a pick in the form would do.
                                         loadCsv.Invoke(f, {other})
                                         loadCsv.Invoke(f, {other})
                                         f.BtnPreview.PerformClick()
                                     End Sub)
            robot.On(Of FmPrintPreview)(Sub(f)
                                            For i As Integer = 0 To f.DataCompound.DataSource.Size - 1
                                                items.Add(CStr(f.DataCompound.DataSource.Get(i, "item")))
                                            Next
                                            f.Close()
                                        End Sub)
            robot.On(Of FmFetchFile)(Sub(f) f.BtnClose.PerformClick())
            Assert.Equal(0, runner.Run())
            Assert.False(robot.TimedOut, String.Join("/", robot.Messages))
        End Using
        Assert.Equal({"apple", "pear"}, items.ToArray())
        ' The path picked in the form is what the run saved as the file parameter.
        Assert.Equal(other, CStr(runner.LoadParam()("file")("path")))
    End Sub

    ' The last field of a CSV row is parsed like the others: a date there takes its format.
    <Fact>
    Public Sub CsvDateInTheLastColumnIsFormatted()
        Dim csvPath As String = Path.Combine(_Dir, "d.csv")
        ' The date is the last field on its line, directly before CRLF.
        File.WriteAllText(csvPath, "id,day" & vbCrLf & "1,2024/05/10" & vbCrLf, Encoding.GetEncoding("shift_jis"))
        Dim runner = NewRunner()
        runner.Instance.DataSrcType = rapidreport.designer.Runner.EDataSrcType.FILE
        runner.Instance.DataSrcFile.Path = csvPath
        runner.Instance.Cols = New Fetch.Cols()
        runner.Instance.Cols.AddCol("id", Fetch.EType.NUMBER)
        runner.Instance.Cols.AddCol("day", Fetch.EType.DATE)
        runner.Instance.ReportDesc = ReportDesc("t", ".id", ".day")
        ' The path is the detail group (contents(1)), its body band (contents(0)) and the second
        ' field, .day. The M/d format turns 2024/05/10 into 5/10.
        runner.Instance.ReportDesc("group")("contents")(1)("group")("contents")(0)("elements")(1)("formatter") =
            New Hashtable From {{"type", "default"}, {"format", "M/d"}}
        Dim rrrn As String = Path.Combine(_Dir, "d.rrrn"), pdf As String = Path.Combine(_Dir, "d.pdf")
        runner.Save(rrrn)
        Assert.Equal(0, Main(rrrn, "-pdf", pdf))
        Assert.Contains("(5/10)", PdfText(pdf))
    End Sub

    ' Typed rows: several added at once through FmRecordCount, one copied, one removed.
    <Fact>
    Public Sub EditRowsAddCopyRemoveAndPreview()
        Dim setup = NewRunner()
        ' EDIT means rows are typed into FmFetchEdit rather than fetched. The report is saved with
        ' no rows.
        setup.Instance.DataSrcType = rapidreport.designer.Runner.EDataSrcType.EDIT
        SetCols(setup)
        setup.Instance.ReportDesc = ReportDesc("typed", ".id", ".item", ".qty")
        Dim rrrn As String = Path.Combine(_Dir, "edit.rrrn")
        setup.Save(rrrn)
        Dim runner = NewRunner(New ExecuteOptions With {.ReportRunnerFilePath = rrrn})
        Dim size As Integer = -1
        Using robot As New DataSourceTests.Robot()
            robot.On(Of FmFetchEdit)(Sub(f)
                                         ' The private mouse-down handler is invoked with a left
                                         ' button at (60, 5) before the click. In this flow the
                                         ' click then brings up FmRecordCount to add several
                                         ' records.
                                         f.GetType().GetMethod("BtnAddRecord_MouseDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f,
                                             {f.BtnAddRecord, New MouseEventArgs(MouseButtons.Left, 1, 60, 5, 0)})
                                         f.BtnAddRecord.PerformClick()
                                     End Sub)
            robot.On(Of FmRecordCount)(Sub(f)
                                           ' Three records are added at once.
                                           f.NumRecordCount.Value = 3
                                           f.BtnOK.PerformClick()
                                       End Sub)
            robot.On(Of FmFetchEdit)(Sub(f)
                                         Dim recs = f.TblData.Content.Records
                                         For i As Integer = 0 To 2
                                             ' Values are set as strings, the way they would be
                                             ' typed, even for the numeric id and qty.
                                             recs(i).Fields("id").Value = CStr(i + 1)
                                             recs(i).Fields("item").Value = "品" & i
                                             recs(i).Fields("qty").Value = CStr((i + 1) * 10)
                                         Next
                                         ' Focus picks the record that CopyRecord and RemoveRecord
                                         ' act on. The second record (id 2) is copied and the
                                         ' first (id 1) removed, so 3 + 1 − 1 = 3 rows remain.
                                         recs(1).Fields("item").Focus()
                                         f.TblData.CopyRecord()
                                         recs(0).Fields("item").Focus()
                                         f.TblData.RemoveRecord()
                                         f.BtnPreview.PerformClick()
                                     End Sub)
            robot.On(Of FmPrintPreview)(Sub(f)
                                            size = f.DataCompound.DataSource.Size
                                            f.Close()
                                        End Sub)
            robot.On(Of FmFetchEdit)(Sub(f) f.BtnClose.PerformClick())
            Assert.Equal(0, runner.Run())
            Assert.False(robot.TimedOut, String.Join("/", robot.Messages))
        End Using
        Assert.Equal(3, size)
        Dim data As ArrayList = runner.LoadParam()("edit")("data")
        ' The saved edit data holds one ArrayList per row with id first. After the copy and the
        ' removal the ids read 2, 2, 3.
        Assert.Equal({"2", "2", "3"}, data.Cast(Of ArrayList)().Select(Function(r) CStr(r(0))).ToArray())
    End Sub

    ' Console -pdf with a saved .rrrn and a params file; the runner method in a text.
    <Fact>
    Public Sub ConsolePdfWithParamsFile()
        ' The title prints the output format and the data file's name, which shows which CSV the
        ' run read.
        Dim rrrn = CsvReport(Csv("a.csv", "1,x,5"), "#{runner.format} #{runner.file_name}")
        Dim params As String = Path.Combine(_Dir, "p.json")
        ' The parameters file points the file source at b.csv, so it overrides the a.csv saved in
        ' the report.
        teltarix.common.Json.MJson.WriteTree(New Hashtable From {{"file", New Hashtable From {
            {"path", Csv("b.csv", "7,apple,250", "8,pear,12")}, {"sheet_name", Nothing}, {"pos_col", 0}, {"pos_row", 0}}}}, params, False, True)
        Dim pdf As String = Path.Combine(_Dir, "out.pdf")
        ' Argument order: report, parameters file, then the -pdf option with its output path.
        Assert.Equal(0, Main(rrrn, params, "-pdf", pdf))
        Dim text = PdfText(pdf)
        Assert.StartsWith("%PDF", text)
        Assert.Contains("apple", text)
        Assert.Contains("250", text)
        ' The title resolves to the format followed by the file name of the CSV actually read.
        Assert.Contains("pdf b.csv", text)
        ' The a.csv row must not be printed, since its item x would appear as the literal (x).
        Assert.DoesNotContain("(x)", text)
    End Sub

    ' Console -excel writes the values into cells, page by page and in Excel-sheet mode.
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub ConsoleExcelWritesCells(excelSheet As Boolean)
        ' The title's runner.format puts the word excel into a cell, next to the data values,
        ' whether or not Excel-sheet mode is on.
        Dim cells = ExcelCells(CsvReport(Csv("a.csv", "7,apple,250", "8,pear,12"), "#{runner.format}", excelSheet)).Values
        Assert.Contains("excel", cells)
        Assert.Contains("pear", cells)
        Assert.Contains("250", cells)
    End Sub

    ''' <summary>Runs console -excel on the report and returns the cells of its sheet by address (A1).</summary>
    Private Function ExcelCells(rrrn As String) As Dictionary(Of String, String)
        ' The path is given without an extension, and the workbook is then read as out.xlsx.
        Dim xlsx As String = Path.Combine(_Dir, "out")
        Assert.Equal(0, Main(rrrn, "-excel", xlsx))
        Dim cells As New Dictionary(Of String, String)
        Using fs As New FileStream(xlsx & ".xlsx", FileMode.Open, FileAccess.Read)
            ' Only the first sheet is read, using NPOI's XSSF reader.
            Dim sheet = New NPOI.XSSF.UserModel.XSSFWorkbook(fs).GetSheetAt(0)
            For r As Integer = 0 To sheet.LastRowNum
                ' Rows with no cells come back as Nothing and are skipped.
                If sheet.GetRow(r) Is Nothing Then Continue For
                For Each c In sheet.GetRow(r).Cells
                    ' Keys are cell addresses such as B3. A value written twice to one address
                    ' keeps the last.
                    cells(c.Address.ToString()) = c.ToString()
                Next
            Next
        End Using
        Return cells
    End Function

    ' One record a page, and a sum footer on the last page whose left edge (15) lies
    ' before the item column; each field keeps one column on every page.
    <Fact>
    Public Sub ExcelKeepsAFieldInOneColumnOnEveryPage()
        Dim cells = ExcelCells(CsvReport(Csv("a.csv", "7,apple,250", "8,pear,12"), "t", False,
            Sub(d)
                ' max_count 1 on the detail group puts one record on each page.
                d("group")("contents")(1)("group")("layout") = New Hashtable From {{"max_count", 1}}
                ' A footer band is appended to the root group with sum.qty, starting at x 15.
                d("group")("contents").Add(New Hashtable From {{"size", New Hashtable From {{"initial", 20}}}, {"elements", New ArrayList From {
                    New Hashtable From {{"type", "field"}, {"exp", "sum.qty"}, {"layout", New Hashtable From {{"x1", 15}, {"y1", 0}, {"x2", 100}, {"y2", 20}}}}}}})
            End Sub))
        ' Finds the first cell with the value and strips the row digits from its address, for
        ' example B3 → B.
        Dim col = Function(v As String) cells.First(Function(kv) kv.Value = v).Key.TrimEnd("0123456789".ToCharArray())
        Assert.Equal(col("apple"), col("pear"))
        Assert.Equal(col("250"), col("12"))
        ' The footer sum is 250 + 12 = 262.
        Assert.Contains("262", cells.Values)
    End Sub

    ' In Excel-sheet mode the trial mark (x 0, y 0) falls in the first heading's cell; the
    ' heading keeps it and the mark is still written.
    <Fact>
    Public Sub ExcelSheetKeepsTheFirstHeadingInItsCell()
        ' Moving the title's x1 from 10 to 0 puts the heading in the first cell, where the
        ' existing comment places the mark.
        Dim cells = ExcelCells(CsvReport(Csv("a.csv", "7,apple,250"), "Product", True, Sub(d) d("group")("contents")(0)("elements")(0)("layout")("x1") = 0))
        Assert.Equal("Product", cells("A1"))
        Assert.Contains("評価版", cells.Values)
    End Sub

    ' -preview returns 0 when the preview is closed, -print returns 2 when the print dialog
    ' is cancelled, a report with no data returns 1, a broken .rrrn returns 4.
    <Fact>
    Public Sub ConsoleReturnCodes()
        Dim rrrn = CsvReport(Csv("a.csv", "7,apple,250"), "t")
        Dim seen As New List(Of String)
        ' DesignerMain is called directly, not through Main, so the onForm callback can record
        ' which forms the -preview run opened.
        TestUtil.WithFormCloser(Sub() Assert.Equal(0, rapidreport.designer.Main.DesignerMain(New ReadOnlyCollection(Of String)({rrrn, "-preview"}))),
                                Sub(f) seen.Add(f.GetType().Name))
        Assert.Contains("FmPrintPreview", seen)
        ' The print dialog is closed by WithFormCloser's timer, and that yields exit code 2.
        Assert.Equal(2, Main(rrrn, "-print"))
        ' CsvReport overwrites orders.rrrn, now reading a CSV with only the header.
        rrrn = CsvReport(Csv("empty.csv"), "t")
        Assert.Equal(1, Main(rrrn, "-pdf", Path.Combine(_Dir, "none.pdf")))
        ' With no data, no PDF is written at all.
        Assert.False(File.Exists(Path.Combine(_Dir, "none.pdf")))
        Dim broken As String = Path.Combine(_Dir, "broken.rrrn")
        ' The JSON is cut off after its first member, so loading the report fails.
        File.WriteAllText(broken, "{""datasrc_type"": ""file"", ")
        Assert.Equal(4, Main(broken, "-excel", Path.Combine(_Dir, "x.xlsx")))
    End Sub

    ' An extension assembly in the ext folder adds a method and an operator used in expressions.
    <Fact>
    Public Sub ExtensionMethodAndOperatorInExpressions()
        Dim ext As String = Path.Combine(_Dir, "ext")
        Directory.CreateDirectory(ext)
        ' The test assembly's own folder (not the runner's shadow copy) holds ExtSample.dll.
        File.Copy(Path.Combine(Path.GetDirectoryName(New Uri(GetType(FetchOutputTests).Assembly.CodeBase).LocalPath), "ExtSample.dll"), Path.Combine(ext, "ExtSample.dll"))
        ' The JSON maps the key greet to a method class and twice to an operator class, and the
        ' expressions in the title use both.
        File.WriteAllText(Path.Combine(ext, "sample.json"),
            "{""method"": [{""key"": ""greet"", ""class"": ""ExtSample.GreetMethod""}], ""operator"": [{""key"": ""twice"", ""class"": ""ExtSample.TwiceOperator""}]}")
        ' The title expects greet.World to print "Hello, World" and twice applied to .item to
        ' repeat it, giving "appleapple" for the single row.
        Dim rrrn = CsvReport(Csv("a.csv", "7,apple,250"), "#{greet.World} #{(twice .item)}")
        Dim pdf As String = Path.Combine(_Dir, "ext.pdf")
        Assert.Equal(0, Main(rrrn, "-ext", ext, "-pdf", pdf))
        Assert.Contains("Hello, World appleapple", PdfText(pdf))
        ' The option may also come before the report.
        File.Delete(pdf)
        Assert.Equal(0, Main("-ext", ext, rrrn, "-pdf", pdf))
        Assert.Contains("Hello, World appleapple", PdfText(pdf))
    End Sub

    ' Printing without the dialog goes to the default printer (CUPS-PDF on the test machine).
    <Fact>
    Public Sub PrintNoDialogGoesToPrinter()
        ' A new PrinterSettings describes the default printer. IsValid is false when none is
        ' installed.
        Dim printer = New System.Drawing.Printing.PrinterSettings()
        Assert.True(printer.IsValid, "no default printer (install CUPS with printer-driver-cups-pdf, see README)")
        ' Printed jobs are expected as files in the PDF folder under the user profile.
        Dim outDir As String = Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.UserProfile), "PDF")
        ' Files already there are counted so that only a new file counts as proof.
        Dim before As Integer = If(Directory.Exists(outDir), Directory.GetFiles(outDir).Length, 0)
        Dim rrrn = CsvReport(Csv("a.csv", "7,apple,250"), "#{runner.format}")
        Assert.Equal(0, Main(rrrn, "-print-nodialog"))
        Dim sw = Stopwatch.StartNew()
        ' The print job finishes after Main returns, so the folder is polled every 200 ms for up
        ' to 20 seconds.
        While sw.ElapsedMilliseconds < 20000 AndAlso (Not Directory.Exists(outDir) OrElse Directory.GetFiles(outDir).Length = before)
            Threading.Thread.Sleep(200)
        End While
        Assert.True(Directory.GetFiles(outDir).Length > before, "the printer wrote no file into " & outDir)
    End Sub

    ' The data table ticks rows into a FilterDataSource and exports them.
    <Fact>
    Public Sub DataTableFiltersTickedRows()
        Dim runner = NewRunner()
        SetCols(runner)
        ' A fourth column, at, is added as a date so the export formats it as a date-time.
        runner.Instance.Cols.AddCol("at", Fetch.EType.DATE)
        Dim dt As New DataTable
        dt.Columns.Add("id", GetType(Integer)) : dt.Columns.Add("item") : dt.Columns.Add("qty", GetType(Integer)) : dt.Columns.Add("at", GetType(Date))
        dt.Rows.Add(1, "a", 10, #2024/05/10#) : dt.Rows.Add(2, "b", 20, #2024/05/10#) : dt.Rows.Add(3, "c", 30, #2024/05/10 15:04:05#)
        ' The base compound wraps every row of the DataTable.
        Dim baseDc As New DataCompound(New jp.co.teltarix.report.data.ReportDataSource(dt), New ArrayList)
        ' The dialog starts from a filtered compound over rows 0 and 2 of the base, which are the
        ' rows shown as ticked.
        Dim fm As New FmDataTable(runner, baseDc, New DataCompound(New FilterDataSource(baseDc.DataSource, New List(Of Integer) From {0, 2}), baseDc.GlobalScope))
        Using robot As New DataSourceTests.Robot()
            robot.On(Of FmDataTable)(Sub(f)
                                         ' Unticking the first table record leaves only base row 2
                                         ' selected when OK is pressed.
                                         f.TblData.Content.Records(0).Fields("_chk_select").Value = False
                                         f.BtnOK.PerformClick()
                                     End Sub)
            ' ShowDialog blocks until the robot's handler presses OK.
            fm.ShowDialog()
        End Using
        Dim ds = DirectCast(fm.Result.DataCompound.DataSource, FilterDataSource)
        ' Indexes are base row numbers.
        Assert.Equal({2}, ds.Indexes.ToArray())
        ' Get takes the position within the filter, so position 0 is base row 2, item c.
        Assert.Equal("c", ds.Get(0, "item"))
        ' The export writes the rows now ticked (row 2), an afternoon time in 24-hour form.
        Dim csvPath As String = Path.Combine(_Dir, "export.csv")
        ' _ExportCsv is private and is reached by reflection, writing to the given path.
        fm.GetType().GetMethod("_ExportCsv", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(fm, {csvPath})
        ' Every value is quoted and each line ends with a comma before CRLF. The date-time is
        ' written without zero padding, so 15:04:05 becomes 15:4:5.
        Assert.Equal("""id"",""item"",""qty"",""at""," & vbCrLf & """3"",""c"",""30"",""2024/5/10 15:4:5""," & vbCrLf,
                     File.ReadAllText(csvPath, Encoding.GetEncoding("shift_jis")))
    End Sub

End Class
