Imports System.Text
Imports jp.co.teltarix.report.expression
Imports jp.co.teltarix.report.renderer.gdi
Imports NPOI.XSSF.UserModel

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Builds report descriptions as nested Hashtables, fills them from generated records, and checks
''' the page layout, the expressions and the PDF, xlsx and preview output.
''' </summary>
Public Class ReportTests

    ''' <summary>Records name = itemNN, amount = NN * 100, "unit price" = NN, kind = A B C A B C ...</summary>
    Private Class Items
        Implements IReportDataSource
        ''' <summary>
        ''' This is the value Size returns, so it sets how many records a report is filled with.
        ''' </summary>
        Public Count As Integer
        Public Sub New(count As Integer)
            Me.Count = count
        End Sub
        ''' <summary>
        ''' i is zero-based, and names and amounts use i + 1, so record 0 is item01 with amount 100.
        ''' </summary>
        Public Function [Get](i As Integer, key As String) As Object Implements IReportDataSource.Get
            Select Case key
                ' The "00" format pads to two digits but lets larger numbers grow, so record 119
                ' gives item120.
                Case "name" : Return "item" & (i + 1).ToString("00")
                Case "amount" : Return (i + 1) * 100
                Case "unit price" : Return CDec(i + 1)
                ' Indexing "ABC" by i Mod 3 repeats A, B, C: records 0, 3 and 6 are A.
                Case "kind" : Return "ABC"(i Mod 3).ToString()
            End Select
            Return Nothing
        End Function
        Public Function Size() As Integer Implements IReportDataSource.Size
            Return Me.Count
        End Function
    End Class

    ''' <summary>
    ''' The arguments alternate key, value, key, value.
    ''' </summary>
    Private Shared Function H(ParamArray kv() As Object) As Hashtable
        Dim t As New Hashtable
        For i As Integer = 0 To kv.Length - 1 Step 2
            t(kv(i)) = kv(i + 1)
        Next
        Return t
    End Function

    Private Shared Function L(ParamArray items() As Object) As ArrayList
        Return New ArrayList(items)
    End Function

    ''' <summary>
    ''' type and layout are set after the extra pairs, so they override any same-named extras.
    ''' </summary>
    Private Shared Function El(type As String, x1 As Single, y1 As Single, x2 As Single, y2 As Single, ParamArray kv() As Object) As Hashtable
        Dim e = H(kv)
        e("type") = type
        e("layout") = H("x1", x1, "y1", y1, "x2", x2, "y2", y2)
        Return e
    End Function

    ''' <summary>The list form the wizard writes: background with page numbers, header on every page, 10 rows a page, footer with a sum.</summary>
    Private Shared Function ListDesc() As Hashtable
        ' With the rev_ flags set, the test finds this text's bottom at 842 - 20 and its right
        ' edge at 555 + 20. Those are the lower and right edges inside the 20-point margins.
        Dim pageCount = El("text", 0, 30, 0, 0, "text", "#{page_count}/#{page_count.total}", "halign", "center")
        pageCount("layout") = H("x1", 0, "y1", 30, "rev_y1", True, "x2", 0, "rev_x2", True, "y2", 0, "rev_y2", True)
        Dim header = H("every_page", True, "size", H("initial", 100), "elements", L(
            El("text", 0, 10, 555, 40, "text", "Sales 売上", "halign", "center", "font", H("size", 20)),
            El("text", 0, 70, 200, 100, "text", "Name", "rect", H("fill_color", "lightgray")),
            El("text", 200, 70, 400, 100, "text", "Amount", "rect", H("fill_color", "lightgray"))))
        Dim row = H("size", H("initial", 30), "elements", L(
            El("field", 0, 0, 200, 30, "exp", ".name", "rect", New Hashtable),
            El("field", 200, 0, 400, 30, "exp", ".amount", "rect", New Hashtable)))
        ' max_count 10 caps the detail rows on each page.
        Dim body = H("group", H("detail", True, "layout", H("max_count", 10), "contents", L(row)))
        Dim footer = H("size", H("initial", 30), "elements", L(
            El("text", 0, 0, 200, 30, "text", "計"),
            El("field", 200, 0, 400, 30, "exp", "sum.amount", "formatter", H("type", "default", "format", "#,##0"))))
        ' The band starts at size 0 with rev_initial, yet its page number ends up at the page
        ' bottom. Header, body and footer are laid out inside this band.
        Dim bg = H("size", H("initial", 0, "rev_initial", True), "elements", L(pageCount),
                   "group", H("contents", L(header, body, footer)))
        Return H("caption", "Sales", "paper", H("type", "a4", "landscape", False, "margin", H("top", 20, "left", 20, "bottom", 20, "right", 20)),
                 "group", H("contents", L(bg)))
    End Function

    ''' <summary>
    ''' Each call builds a new Report from the description and fills it from Items(records). A
    ''' default ReportSetting is used when none is given.
    ''' </summary>
    Private Shared Function Fill(desc As Hashtable, records As Integer, Optional setting As ReportSetting = Nothing) As ReportPages
        Dim report As New Report(New ReportDesign(desc, If(setting, New ReportSetting())))
        report.Fill(New Items(records))
        Return report.GetPages()
    End Function

    Private Shared Function Texts(page As ReportPage) As List(Of String)
        ' Only items that carry Data are listed, as strings in item order.
        Return page.Items.Where(Function(i) i.Data IsNot Nothing).Select(Function(i) i.Data.ToString()).ToList()
    End Function

    <Fact> Public Sub ListReportIsLaidOutIntoPagesWithHeadersAndSum()
        Dim pages = Fill(ListDesc(), 25)
        Assert.Equal(3, pages.Count)
        ' 10 rows a page (max_count), the header again on each page, the sum once at the end.
        Assert.Equal({10, 10, 5}, pages.Select(Function(p) p.Records.Count).ToArray())
        For Each p In pages
            Assert.Contains("Sales 売上", Texts(p))
            ' The page number expands to the 1-based page index and a total of 3 on every page.
            Assert.Contains((p.Index + 1) & "/3", Texts(p))
        Next
        Assert.Contains("item11", Texts(pages(1)))
        Assert.DoesNotContain("item10", Texts(pages(1)))
        ' The sum appears only after the last record. It is 100 × (1 + … + 25) = 100 × 325 =
        ' 32,500, formatted by #,##0.
        Assert.DoesNotContain("32,500", Texts(pages(1)))
        Assert.Contains("32,500", Texts(pages(2)))
        ' Rows go down from below the 100-point header; the page number sits at the page bottom.
        Dim second = pages(0).Items.First(Function(i) "item02".Equals(i.Data))
        ' The 20-point top margin plus the 100-point header puts row one at 120. The second row is
        ' one 30-point row lower, at 150.
        Assert.Equal(20 + 100 + 30, second.Region.Top)
        Dim num = pages(0).Items.First(Function(i) "1/3".Equals(i.Data))
        ' A4 portrait is 595 × 842 points. With 20-point margins the printable width is 555, so
        ' the right edge is at 575 and the bottom at 822.
        Assert.Equal(842 - 20, num.Region.Bottom)
        Assert.Equal(555 + 20, num.Region.Right)
    End Sub

    <Fact> Public Sub DetailRowsBreakByHeightAndByRecord()
        ' Without max_count the rows run until the page is full: (842 - 40) / 30 = 26 rows.
        Dim desc = ListDesc()
        Dim bg As Hashtable = desc("group")("contents")(0)
        Dim body As Hashtable = bg("group")("contents")(1)
        ' Removing layout also drops max_count, so rows break only by height.
        body("group").Remove("layout")
        Dim pages = Fill(desc, 40)
        ' The header takes 100 points on each page: (842 - 40 - 100) / 30 = 23.4, so 23 rows fit
        ' and the remaining 17 go on page two.
        Assert.Equal({23, 17}, pages.Select(Function(p) p.Records.Count).ToArray())
        ' page_break puts each record on a page of its own, in mm here.
        Dim single_ = H("paper", H("type", "a5", "scale_unit", "mm", "landscape", True), "group", H("detail", True, "page_break", True, "contents", L(
            H("size", H("initial", 0, "rev_initial", True), "elements", L(El("field", 10, 10, 60, 20, "exp", ".'unit price'"))))))
        ' page_break gives three records three pages. Record index 2 has unit price 3.
        pages = Fill(single_, 3)
        Assert.Equal(3, pages.Count)
        Assert.Equal("3", pages(2).Items(0).Data)
        ' Regions are in mm here. ToPointScale multiplies by 72 / 25.4, so 10 mm is about 28.35
        ' points.
        Dim r = pages(0).Items(0).Region.ToPointScale(pages.Report.Design)
        Assert.Equal(10 * 72 / 25.4, r.Left, 2)
        ' A5 landscape is 210 mm wide, and 210 × 72 / 25.4 = 595.28, checked to whole points.
        Assert.Equal(595, pages.Report.Design.PaperDesign.GetPageSize().Width * 72 / 25.4, 0)
    End Sub

    <Fact> Public Sub GroupKeysBreakAndSortKeysOrderTheRecords()
        Dim rows = H("group", H("detail", True, "contents", L(H("size", H("initial", 20), "elements", L(El("field", 0, 0, 100, 20, "exp", ".name"))))))
        ' Records group by kind. sort_keys orders kinds ascending and, through the ^ prefix,
        ' amounts descending within a kind. page_break puts each group on its own page.
        Dim desc = H("paper", H("type", "a4"), "group", H("keys", L("kind"), "sort_keys", L("kind", "^amount"), "page_break", True, "contents", L(
            H("size", H("initial", 20), "elements", L(El("text", 0, 0, 100, 20, "text", "Kind #{.kind}"))), rows,
            H("size", H("initial", 20), "elements", L(El("field", 0, 0, 100, 20, "exp", "sum.amount"),
                El("text", 0, 0, 100, 20, "text", "big", "visible", "(> sum.amount 1000)"))))))
        ' Seven records give kind A for records 1, 4 and 7, kind B for 2 and 5, and kind C for 3
        ' and 6: three pages.
        Dim pages = Fill(desc, 7)
        Assert.Equal(3, pages.Count)
        ' The display condition shows "big" only where the sum passes 1000.
        Assert.Equal({"Kind A", "item07", "item04", "item01", "1200", "big"}, Texts(pages(0)).ToArray())
        Assert.Equal({"Kind C", "item06", "item03", "900"}, Texts(pages(2)).ToArray())
    End Sub

    ''' <summary>
    ''' As a method, Exec echoes its three name parts. As an operator, Exec doubles the value of its
    ''' first argument.
    ''' </summary>
    Private Class Twice
        Implements jp.co.teltarix.report.method.IMethod, jp.co.teltarix.report.operator.IOperator
        Public Function Exec(evaluator As Evaluator, param As String, scope As String, unit As String) As Object Implements jp.co.teltarix.report.method.IMethod.Exec
            Return param & "|" & scope & "|" & unit
        End Function
        Public Function GetAvaliableContext() As Report.EEvalContext Implements jp.co.teltarix.report.method.IMethod.GetAvaliableContext
            Return 0
        End Function
        Public Function Exec(evaluator As Evaluator, params As List(Of IExpression)) As Object Implements jp.co.teltarix.report.operator.IOperator.Exec
            Return CDec(evaluator.Eval(params(0))) * 2
        End Function
    End Class

    <Fact> Public Sub ExpressionsUseFieldsMethodsOperatorsAndFormats()
        Dim setting As New ReportSetting()
        setting.MethodMap.Add("ext", New Twice())
        setting.OperatorMap.Add("twice", New Twice())
        Dim report As New Report(New ReportDesign(H("group", H("contents", L(New Hashtable))), setting))
        report.GlobalScope.Add("who", "Tanaka")
        report.Fill(New Items(4))
        ' The evaluator sits on record index 1 (item02, amount 200), so .amount + 5 gives 205. The
        ' scope ends before index 4: count is 3 and avg.amount is (200 + 300 + 400) / 3 = 300.
        Dim ev As New Evaluator(report, New Scope(1, 4), 0, 2)
        Assert.Equal(205D, ev.Eval("(+ .amount 5)"))
        ' 200 does not pass 250, so the if picks "small".
        Assert.Equal("item02-small", ev.Eval("(& .name '-' (if (> .amount 250) 'big' 'small'))"))
        Assert.Equal(2D, ev.Eval(".'unit price'"))
        Assert.Equal(300D, ev.Eval("avg.amount"))
        Assert.Equal(3D, ev.Eval("count"))
        Assert.Equal(8D, ev.Eval("(twice 4)"))
        Assert.Equal("p|s|u", ev.Eval("ext@s.p:u"))
        ' A comma inside #{} adds a format argument, and in these cases the bare value still
        ' prints. (/ 3 2) gives 1.5, so division is not integer division.
        Assert.Equal("Tanaka: item02 1.5 of 2", ev.EvalText("#{global.who}: #{.name,'x, y'} #{(/ 3 2)} of #{page_count.total,9}"))
        ' The format pads 2 to four integer digits with a group separator.
        Assert.Equal("0,002.0", ev.Format(2D, H("type", "default", "format", "0,000.0")))
        ' An unknown name and an unclosed parenthesis both raise EvalException.
        Assert.Throws(Of EvalException)(Function() ev.Eval("nosuch.x"))
        Assert.Throws(Of EvalException)(Function() ev.Eval("(+ 1 2"))
    End Sub

    ''' <summary>Answers what the test sets, like the program's runner method answers the output format.</summary>
    Private Class FormatMethod
        Implements jp.co.teltarix.report.method.IMethod
        ''' <summary>
        ''' The test changes this between filling and rendering.
        ''' </summary>
        Public Value As String
        Public Function Exec(evaluator As Evaluator, param As String, scope As String, unit As String) As Object Implements jp.co.teltarix.report.method.IMethod.Exec
            Return Value
        End Function
        Public Function GetAvaliableContext() As Report.EEvalContext Implements jp.co.teltarix.report.method.IMethod.GetAvaliableContext
            Return 0
        End Function
    End Class

    <Fact> Public Sub PdfIsAValidFileHoldingTheValues()
        Dim setting As New ReportSetting()
        Dim fmt As New FormatMethod()
        setting.MethodMap.Add("fmt", fmt)
        Dim desc = ListDesc()
        ' This adds a text that calls fmt to the background band's elements.
        desc("group")("contents")(0)("elements").Add(El("text", 0, 0, 100, 20, "text", "as #{fmt}"))
        Dim pages = Fill(desc, 25, setting)
        ' Values are taken again while rendering.
        fmt.Value = "pdf"
        Dim ms As New MemoryStream()
        pages.Render(New jp.co.teltarix.report.renderer.pdf.PdfRenderer(ms, New jp.co.teltarix.report.renderer.pdf.PdfRendererSetting()))
        Dim bytes = ms.ToArray()
        ' Code page 28591 is ISO-8859-1, which maps each byte to one char. String offsets
        ' therefore equal byte offsets, and the xref offsets work with Substring.
        Dim s As String = Encoding.GetEncoding(28591).GetString(bytes)
        Assert.StartsWith("%PDF-1.4", s)
        Assert.EndsWith("%%EOF" & vbLf, s)
        Assert.Contains("/Count 3", s)
        ' The cross-reference table points at each object.
        Dim xref As Integer = CInt(s.Substring(s.LastIndexOf("startxref") + 10).Split(ChrW(10))(0))
        Assert.StartsWith("xref", s.Substring(xref))
        Dim lines = s.Substring(xref).Split(ChrW(10))
        ' lines(1) is the subsection header "first count", and its second number is the object
        ' count, including the free object 0.
        Dim n As Integer = CInt(lines(1).Split(" "c)(1))
        For k As Integer = 1 To n - 1
            ' Each xref entry starts with a 10-digit byte offset. The entry for object k is
            ' lines(2 + k), and the object header found at that offset must be "k 0 obj".
            Assert.StartsWith(k & " 0 obj", s.Substring(CInt(lines(2 + k).Substring(0, 10))))
        Next
        ' "as pdf" shows that fmt was evaluated again at render time, after Value changed.
        Assert.Contains("(as pdf) Tj", s)
        Assert.Contains("(item07) Tj", s)
        Assert.Contains("(32,500) Tj", s)
        ' Japanese text goes in UTF-16 through the CID font: 計 is U+8A08.
        Assert.Contains("/F2 10 Tf", s)
        Assert.Contains("<8A08> Tj", s)
    End Sub

    <Fact> Public Sub XlsxCellsHoldThePagesAndTheSheetForm()
        Dim pages = Fill(ListDesc(), 25)
        Dim wb As New XSSFWorkbook()
        ' NewSheet creates the sheet that Render then fills.
        Dim r As New jp.co.teltarix.report.renderer.xlsx.XlsxRenderer(wb)
        r.NewSheet("report")
        pages.Render(r)
        Dim ms As New MemoryStream()
        wb.Write(ms)
        ' The workbook is saved and read back, so the written file is what gets checked.
        Dim sheet = New XSSFWorkbook(New MemoryStream(ms.ToArray())).GetSheet("report")
        ' Page 1: title, captions, 10 rows, page number; the rows: name text, amount number.
        Assert.Equal("Sales 売上", sheet.GetRow(0).GetCell(0).StringCellValue)
        Assert.Equal("Name", sheet.GetRow(1).GetCell(0).StringCellValue)
        Assert.Equal("item01", sheet.GetRow(2).GetCell(0).StringCellValue)
        ' Amounts become numeric cells, while names become strings.
        Assert.Equal(100.0, sheet.GetRow(2).GetCell(1).NumericCellValue)
        Dim all = Enumerable.Range(0, sheet.LastRowNum + 1).Select(Function(i) sheet.GetRow(i)).Where(Function(x) x IsNot Nothing).
            SelectMany(Function(x) x.Cells).Select(Function(c) c.ToString()).ToList()
        Assert.Contains("item25", all)
        Assert.Contains("32,500", all)
        ' The caption appears once per page: three pages give three "Name" cells.
        Assert.Equal(3, all.Where(Function(t) t = "Name").Count())

        ' The Excel-sheet form: header once, then every record (no page breaks, max_count neither).
        Dim desc = H("excel_sheet", True, "paper", H("size", H("width", 4000, "height", 1000)), "group", H("contents", L(
            H("every_page", True, "size", H("initial", 15), "elements", L(El("text", 0, 0, 50, 15, "text", "Name"))),
            H("group", H("detail", True, "layout", H("max_count", 50), "contents", L(H("size", H("initial", 15), "elements", L(El("field", 0, 0, 50, 15, "exp", ".name")))))))))
        Dim report As New Report(New ReportDesign(desc, New ReportSetting()))
        report.Fill(New Items(120))
        ' As pages, max_count 50 splits the 120 records, but RenderSheet writes one sheet anyway.
        Assert.True(report.GetPages().Count > 1)
        wb = New XSSFWorkbook()
        r = New jp.co.teltarix.report.renderer.xlsx.XlsxRenderer(wb)
        r.NewSheet("report")
        r.RenderSheet(report)
        sheet = wb.GetSheet("report")
        ' LastRowNum is zero-based: the header is row 0 and the records are rows 1 to 120.
        Assert.Equal(120, sheet.LastRowNum)
        Assert.Equal("Name", sheet.GetRow(0).GetCell(0).StringCellValue)
        Assert.Equal("item120", sheet.GetRow(120).GetCell(0).StringCellValue)
    End Sub

    <Fact> Public Sub PreviewControlsShowThePages()
        Dim pages = Fill(ListDesc(), 25)
        ' The form is really shown so its controls get handles and sizes. DoEvents lets layout and
        ' painting run before the checks.
        Using f As New Form With {.Width = 800, .Height = 700}
            Dim pv As New PrintPreview With {.Dock = DockStyle.Fill}
            Dim pager As New PrintPreviewPage With {.Dock = DockStyle.Top}
            Dim zoom As New PrintPreviewZoom With {.Dock = DockStyle.Top}
            Dim search As New PrintPreviewSearch With {.Dock = DockStyle.Top}
            Dim multi As New PrintPreviewMultiPage With {.Dock = DockStyle.Right, .Width = 300, .Columns = 2}
            Dim slider As New Slider With {.Dock = DockStyle.Bottom}
            f.Controls.AddRange(New Control() {pv, multi, slider, search, zoom, pager})
            ' Each companion control is linked to the one preview. The assignment is late-bound
            ' because the array holds Object.
            For Each part In New Object() {pager, zoom, search, multi, slider}
                part.PrintPreview = pv
            Next
            pv.SetUp(pages, New GdiRendererSetting(), Nothing)
            f.Show()
            Application.DoEvents()
            Assert.Equal("1", pager.TxtPage.Text)
            Assert.Equal("/ 3", pager.LblCount.Text)
            ' Clicking ">" moves to page index 1, and the slider follows. With 2 columns,
            ' FirstPageIndex \ 2 stays at 0.
            pager.Controls.OfType(Of Button)().First(Function(b) b.Text = ">").PerformClick()
            Assert.Equal(1, pv.PageIndex)
            Assert.Equal(1, slider.Value)
            Assert.Equal(0, multi.FirstPageIndex \ 2)
            ' The slider drives the preview too: value 2 shows page 3 in the pager box.
            slider.Value = 2
            Assert.Equal("3", pager.TxtPage.Text)
            search.TxtSearch.Text = "item15"
            ' item15 is on the second page, which holds records 11 to 20.
            Assert.True(search.SearchNext())
            Assert.Equal(1, pv.PageIndex)
            search.TxtSearch.Text = "nothing like this"
            Assert.False(search.SearchNext())
            zoom.Controls.OfType(Of Button)().First(Function(b) b.Text = "+").PerformClick()
            ' One "+" click sets the zoom to 1.25, shown as 125%.
            Assert.Equal(1.25F, pv.Zoom, 3)
            Assert.Equal("125%", zoom.CmbZoom.Text)
            pv.AutoZoomFit = True
            Assert.True(pv.Zoom < 1)
            ' The page is drawn: white paper with dark text on the grey background.
            Using bmp As New Bitmap(pv.Width, pv.Height)
                pv.DrawToBitmap(bmp, New Rectangle(0, 0, pv.Width, pv.Height))
                Dim dark = 0, white = 0
                ' Every second pixel in each direction is sampled.
                For x = 0 To bmp.Width - 1 Step 2
                    For y = 0 To bmp.Height - 1 Step 2
                        Dim c = bmp.GetPixel(x, y)
                        ' "Dark" checks red and green only; blue is ignored.
                        If c.R < 80 AndAlso c.G < 80 Then dark += 1
                        If c.R = 255 AndAlso c.G = 255 AndAlso c.B = 255 Then white += 1
                    Next
                Next
                Assert.True(white > 10000, "white " & white)
                Assert.True(dark > 50, "dark " & dark)
            End Using
        End Using
    End Sub

End Class
