Imports System.Reflection
Imports System.Windows.Forms
Imports rapidreport.designer
Imports teltarix.common
Imports Xunit

''' <summary>
''' The wizard, the design canvas, the component tree, the edit commands
''' with undo, and the report files.
''' </summary>
Public Class DesignerCanvasTests

    ' Margins of 20 pt: content "head" spans y 20..120, "body" 120..320 on the page.
    Private Const REPORT As String =
        "{paper: {type: 'a4', margin: {top: 20, left: 20, right: 20, bottom: 20}}, group: {contents: [" &
        "{caption: 'head', size: {initial: 100}, elements: [" &
        "{type: 'text', text: 'abc', layout: {x1: 0, y1: 0, x2: 100, y2: 20}}," &
        "{type: 'field', exp: '.name', layout: {x1: 0, y1: 30, x2: 100, y2: 50}}]}," &
        "{caption: 'body', size: {initial: 200}}]}}"

    Private Shared Function NewRunner(desc As String) As Runner
        MFramework.InitializeFramework()
        Style.MStyle.Load(New Hashtable())
        Dim env As New Environment(New Environment.StartupLogClass(), New List(Of Assembly), New List(Of Hashtable), Nothing, Nothing)
        Dim runner As New Runner(New Controller(env), New ExecuteOptions())
        runner.NewInstance()
        runner.Instance.DataSrcType = Runner.EDataSrcType.EDIT
        runner.Instance.Cols = New Fetch.Cols()
        runner.Instance.Cols.AddCol("name", Fetch.EType.STRING)
        runner.Instance.Cols.AddCol("price", Fetch.EType.NUMBER)
        env.PreviewData = runner.CreateDesignData()
        If desc IsNot Nothing Then
            runner.Instance.ReportDesc = Json.MJson.MakeHash(New IO.StringReader(desc))
        End If
        Return runner
    End Function

    ''' <summary>
    ''' Shows the designer and pumps the message queue once, so the form's load and first paint have
    ''' run before a test reads the canvas or the tree.
    ''' </summary>
    Private Shared Function Open(runner As Runner) As FmDesigner
        Dim fm As New FmDesigner(runner)
        fm.Show()
        Application.DoEvents()
        Return fm
    End Function

    ''' <summary>
    ''' Each test's Finally block ends here. The runner's step is set to SETUP before the form is
    ''' closed.
    ''' </summary>
    Private Shared Sub Close(fm As FmDesigner)
        fm.Runner.Step = Runner.EStep.SETUP
        fm.Close()
    End Sub

    ''' <summary>
    ''' Indexes the top-level contents of the report. With REPORT, index 0 is "head" and index 1 is
    ''' "body".
    ''' </summary>
    Private Shared Function Content(c As Controller, i As Integer) As jp.co.teltarix.report.component.ContentDesign
        Return c.Env.ReportDesign.GroupDesign.ContentDesigns(i)
    End Function

    ''' <summary>
    ''' Reads only the elements of content 0, through a late-bound index on the descriptor. With
    ''' REPORT, index 0 is the text "abc" and index 1 is the ".name" field.
    ''' </summary>
    Private Shared Function Elem(c As Controller, i As Integer) As Hashtable
        Return Content(c, 0).Desc("elements")(i)
    End Function

    ''' <summary>
    ''' Converts with CSng whatever numeric type the JSON reader stored, so a comparison with Single
    ''' literals does not depend on that type.
    ''' </summary>
    Private Shared Function Layout(e As Hashtable, key As String) As Single
        Return CSng(e("layout")(key))
    End Function

    ''' <summary>A mouse event at a page point (scale unit), as the canvas receives it.</summary>
    Private Shared Sub Mouse(d As UDesigner, name As String, x As Single, y As Single)
        ' Page coordinates go through the designer's own display mapping and are rounded to whole
        ' pixels. At Zoom 2, page x 100 lands 200 pixels right of page x 0. The handlers are
        ' protected, so they are called by reflection. DoEvents lets the repaint and any queued
        ' work finish before the caller asserts.
        Dim e As New MouseEventArgs(MouseButtons.Left, 1, CInt(Math.Round(d.ToDisplayX2(x))), CInt(Math.Round(d.ToDisplayY2(y))), 0)
        GetType(UDesigner).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, {GetType(MouseEventArgs)}, Nothing).Invoke(d, {e})
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Sends one press, two moves (through the midpoint, then onto the end) and a release. The
    ''' designer therefore sees movement before the button comes up.
    ''' </summary>
    Private Shared Sub Drag(d As UDesigner, x1 As Single, y1 As Single, x2 As Single, y2 As Single)
        Mouse(d, "OnMouseDown", x1, y1)
        Mouse(d, "OnMouseMove", (x1 + x2) / 2, (y1 + y2) / 2)
        Mouse(d, "OnMouseMove", x2, y2)
        Mouse(d, "OnMouseUp", x2, y2)
    End Sub

    ''' <summary>Pixels that are not white in a part of a bitmap.</summary>
    Private Shared Function Ink(bmp As Drawing.Bitmap, x1 As Integer, y1 As Integer, x2 As Integer, y2 As Integer) As Integer
        ' Scans the inclusive rectangle in bitmap pixels, not page points. It tests only the green
        ' channel, so a colour with green of 250 or more counts as white. For example, 22..118 by
        ' 52..68 checks 97 × 17 = 1649 pixels.
        Dim n = 0
        For x = x1 To x2
            For y = y1 To y2
                If bmp.GetPixel(x, y).G < 250 Then n += 1
            Next
        Next
        Return n
    End Function

    ''' <summary>
    ''' A click is a zero-length drag: both moves and the release land on the pressed point.
    ''' </summary>
    Private Shared Sub Click(d As UDesigner, x As Single, y As Single)
        Drag(d, x, y, x, y)
    End Sub

    ''' <summary>
    ''' Runs body while a timer pushes the named button of (or acts on) each dialog type once; any
    ''' other dialog (a message box) is closed.
    ''' </summary>
    Private Shared Function Drive(body As Action, buttons As Dictionary(Of String, String)) As List(Of String)
        ' Turns each form-type-name → button-name pair into an action that clicks the button. The
        ' name is copied to a local so each lambda keeps its own value. Find searches nested
        ' controls, and (0) throws if the button is absent.
        Dim actions As New Dictionary(Of String, Action(Of Form))
        For Each kv In buttons
            Dim name = kv.Value
            actions(kv.Key) = Sub(f) DirectCast(f.Controls.Find(name, True)(0), Button).PerformClick()
        Next
        Return Drive(body, actions)
    End Function

    ''' <summary>
    ''' The timer is a Windows Forms timer, so it ticks on the UI thread only while messages are
    ''' pumped. In practice that happens inside the modal dialogs opened by body, or in its DoEvents
    ''' calls. Each tick acts on every visible, not-yet-handled form other than the designer. It
    ''' records type names in the order met, which callers compare against.
    ''' </summary>
    Private Shared Function Drive(body As Action, actions As Dictionary(Of String, Action(Of Form))) As List(Of String)
        Dim seen As New List(Of String)
        Dim handled As New HashSet(Of Form)
        Using t As New Timer()
            t.Interval = 150
            AddHandler t.Tick,
                Sub()
                    ' OpenForms is copied to a list first, because closing a form changes the
                    ' collection while it is being enumerated.
                    For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                        ' HashSet.Add returns False for a form object already handled, so each
                        ' form object is acted on or closed at most once.
                        If Not f.Visible OrElse TypeOf f Is FmDesigner OrElse Not handled.Add(f) Then Continue For
                        Dim name = f.GetType().Name
                        seen.Add(name)
                        If actions.ContainsKey(name) Then
                            actions(name)(f)
                        Else
                            f.Close()
                        End If
                    Next
                End Sub
            t.Start()
            body()
            ' If body throws, the Using block still disposes the timer.
            t.Stop()
        End Using
        Return seen
    End Function

    ''' <summary>
    ''' Walks the tree depth first. Each content's own elements come before those of its nested
    ''' group. A content whose "elements" entry is not an ArrayList, such as an absent key, adds
    ''' nothing.
    ''' </summary>
    Private Shared Function AllElements(gd As jp.co.teltarix.report.component.GroupDesign) As List(Of Hashtable)
        Dim ret As New List(Of Hashtable)
        For Each cd In gd.ContentDesigns
            If TypeOf cd.Desc("elements") Is ArrayList Then ret.AddRange(DirectCast(cd.Desc("elements"), ArrayList).Cast(Of Hashtable)())
            If cd.GroupDesign IsNot Nothing Then ret.AddRange(AllElements(cd.GroupDesign))
        Next
        Return ret
    End Function

    <Fact>
    Public Sub WizardBuildsSingleAndMultiRecordReportsFromTheColumns()
        ' With no descriptor set, opening the designer brings up the wizard dialogs. These are
        ' answered from inside Drive.
        Dim runner = NewRunner(Nothing)
        Dim fm As FmDesigner = Nothing
        Dim seen = Drive(Sub() fm = Open(runner), New Dictionary(Of String, String) From {
                             {"FmWizardStart", "BtnSingle"}, {"FmWizardSetUp", "BtnNext"}, {"FmWizardSelect", "BtnExecute"}})
        Try
            ' Only these three dialogs appear, in this order. Any extra dialog would be closed by
            ' Drive but would still show up in seen.
            Assert.Equal({"FmWizardStart", "FmWizardSetUp", "FmWizardSelect"}, seen.ToArray())
            Dim c = fm.Controller
            Dim elements = AllElements(c.Env.ReportDesign.GroupDesign)
            Assert.Contains(elements, Function(e) CStr(e("exp")) = ".name")
            Assert.Contains(elements, Function(e) CStr(e("exp")) = ".price")
            Assert.Contains(elements, Function(e) CStr(e("text")) = "name")
            ' The single-record report has no nested group under its first content, and its top
            ' group is marked as the detail.
            Assert.Null(c.Env.ReportDesign.GroupDesign.ContentDesigns(0).GroupDesign)
            Assert.True(CBool(c.Env.ReportDesign.GroupDesign.Desc("detail")))
            ' The canvas shows the result and the tree holds its contents.
            Assert.NotNull(fm.UDesigner.PageBuffer)
            ' The recursive node count includes the report and content nodes as well as the
            ' elements, so it must exceed the element count.
            Assert.True(fm.UComponentTree.GetReportNode().GetNodeCount(True) > elements.Count)

            ' The list form: a detail group of at most 20 rows on A4 portrait, one field per column.
            ' The price's format and alignment, set before Back, are kept when the step comes again.
            Dim w As New Wizard(runner)
            ' Counts visits to the column step. The first visit edits the price row and presses
            ' Back; the second presses Execute. In between, the set-up handler presses Next again.
            Dim selectVisits As Integer = 0
            Drive(Sub() w.Run(), New Dictionary(Of String, Action(Of Form)) From {
                      {"FmWizardStart", Sub(f) CType(f.Controls.Find("BtnMulti", True)(0), Button).PerformClick()},
                      {"FmWizardSetUp", Sub(f) CType(f.Controls.Find("BtnNext", True)(0), Button).PerformClick()},
                      {"FmWizardSelect", Sub(f)
                                             selectVisits += 1
                                             If selectVisits = 1 Then
                                                 ' The row is found by its col_name field rather than
                                                 ' by position.
                                                 Dim price = CType(f.Controls.Find("TblCols", True)(0), teltarix.table.UTable).Content.Records.Cast(Of teltarix.table.UTable.CRecord)().First(Function(r) CStr(r.Fields("col_name").Value) = "price")
                                                 price.Fields("format").Value = New FmEditFormat.ResultClass("#,##0")
                                                 price.Fields("align").Value = "center"
                                             End If
                                             CType(f.Controls.Find(If(selectVisits = 1, "BtnBack", "BtnExecute"), True)(0), Button).PerformClick()
                                         End Sub}})
            ' The list layout nests its detail group at content 0's group, content 1.
            Dim detail = c.Env.ReportDesign.GroupDesign.ContentDesigns(0).GroupDesign.ContentDesigns(1).GroupDesign
            Assert.Equal(20, CInt(detail.Desc("layout")("max_count")))
            Dim fields = AllElements(detail).Select(Function(e) CStr(e("exp"))).ToList()
            ' Text elements would add Nothing entries here, so this equality also shows that the
            ' detail holds exactly the two fields, in column order.
            Assert.Equal({".name", ".price"}, fields.ToArray())
            Dim priceField = AllElements(detail).Single(Function(e) CStr(e("exp")) = ".price")
            Assert.Equal("center", priceField("halign"))
            Assert.Equal("#,##0", priceField("formatter")("format"))
        Finally
            Close(fm)
        End Try
    End Sub

    <Fact>
    Public Sub SelectingInTheTreeSelectsOnTheCanvasAndBack()
        Dim fm = Open(NewRunner(REPORT))
        Try
            Dim c = fm.Controller
            Dim d = fm.UDesigner
            Dim tree = fm.UComponentTree
            ' Tree to canvas.
            tree.SelectedNode = tree.FindElementNode(Content(c, 0), Elem(c, 1))
            Assert.Same(Elem(c, 1), d.SelectedElements.Single())
            ' Canvas to tree: the text element, then the empty body content, then the margin.
            Click(d, 70, 30)
            Assert.Same(Elem(c, 0), d.SelectedElements.Single())
            Assert.Same(Elem(c, 0), DirectCast(tree.SelectedNode.Tag, UComponentTree.ElementNode).Desc)
            ' Page 300,200 is inside body (page y 120..320) and right of any element, so the
            ' content itself is selected.
            Click(d, 300, 200)
            Assert.Same(Content(c, 1), d.SelectedContent())
            Assert.Same(Content(c, 1), tree.SelectedNode.Tag)
            ' Page 5,5 is within the top-left margin, outside every content, so the report itself
            ' becomes the selection.
            Click(d, 5, 5)
            Assert.IsType(Of ReportDesigner)(d.ComponentDesigner)
            Assert.Same(tree.GetReportNode(), tree.SelectedNode)
            ' A band dragged over both elements of the head selects the two.
            Click(d, 300, 60)
            Drag(d, 300, 60, 30, 25)
            Assert.Equal(2, d.SelectedElements.Count)
            Assert.IsType(Of ElementsDesigner)(DirectCast(d.ComponentDesigner, ContentDesigner).ElementDesigner)
        Finally
            Close(fm)
        End Try
    End Sub

    <Fact>
    Public Sub BackgroundNotSelectableAndFixedContentLimitWhatAClickSelects()
        Dim fm = Open(NewRunner(REPORT))
        Try
            Dim c = fm.Controller
            Dim d = fm.UDesigner
            ' Marks the text as background. With ChkBgNotSelectable checked, a click on it falls
            ' through to the content.
            Elem(c, 0)("background") = True
            fm.ChkBgNotSelectable.Checked = True
            Click(d, 70, 30)
            Assert.Null(d.SelectedElements)
            Assert.Same(Content(c, 0), d.SelectedContent())
            ' The field is not a background element and is still picked.
            Click(d, 70, 60)
            Assert.Same(Elem(c, 1), d.SelectedElements.Single())
            ' With the content fixed, a click on the body keeps the head.
            fm.ChkSelectContentFix.Checked = True
            Click(d, 300, 200)
            Assert.Same(Content(c, 0), d.SelectedContent())
            ' Showing only the selected content: the head's field text goes when the body is
            ' selected.
            fm.ChkVisibleOnlySelected.Checked = True
            ' At the default zoom the A4 page is 596 pixels wide, about one pixel per point. These
            ' bitmap pixels therefore lie inside the field's box at page 20..120 × 50..70 and
            ' catch its drawn text.
            Assert.True(Ink(d.PageBuffer, 22, 52, 118, 68) > 0)
            c.SelectContent(Content(c, 1))
            Assert.Equal(0, Ink(d.PageBuffer, 22, 52, 118, 68))
        Finally
            Close(fm)
        End Try
    End Sub

    <Fact>
    Public Sub MouseMovesAndResizesAnElementAndUndoRedoAndSavePointRestoreIt()
        Dim runner = NewRunner(REPORT)
        Dim fm = Open(runner)
        Dim path = IO.Path.GetTempFileName()
        Try
            Dim c = fm.Controller
            Dim d = fm.UDesigner
            ' Drag the text (page 20..120 x 20..40) by 30, 10.
            Drag(d, 70, 30, 100, 40)
            Assert.Equal({30.0F, 10.0F, 130.0F, 30.0F}, {Layout(Elem(c, 0), "x1"), Layout(Elem(c, 0), "y1"), Layout(Elem(c, 0), "x2"), Layout(Elem(c, 0), "y2")})
            ' Its bottom-right handle (page 150, 50) to 170, 60.
            Drag(d, 150, 50, 170, 60)
            Assert.Equal({30.0F, 10.0F, 150.0F, 40.0F}, {Layout(Elem(c, 0), "x1"), Layout(Elem(c, 0), "y1"), Layout(Elem(c, 0), "x2"), Layout(Elem(c, 0), "y2")})
            Assert.Same(Elem(c, 0), d.SelectedElements.Single())
            ' Locked elements do not move.
            d.ElementLock = True
            ' Page 90,40 is inside the element, yet with the lock on its x1 stays at 30.
            Drag(d, 90, 40, 190, 40)
            Assert.Equal(30.0F, Layout(Elem(c, 0), "x1"))
            d.ElementLock = False

            ' The first undo reverts the resize (x2 back to 130). The second reverts the move.
            ' After that the history is empty, which shows the locked drag recorded no step.
            c.Undo()
            Assert.Equal(130.0F, Layout(Elem(c, 0), "x2"))
            c.Undo()
            Assert.Equal(0.0F, Layout(Elem(c, 0), "x1"))
            Assert.False(c.UndoBuffer.UndoEnabled())
            c.Redo()
            Assert.Equal(30.0F, Layout(Elem(c, 0), "x1"))
            c.RedoAll()
            Assert.Equal(150.0F, Layout(Elem(c, 0), "x2"))
            ' Saving marks the current state, after both steps, as the save point. UndoAll then
            ' goes back to the start, and ReturnToSavePoint redoes up to the saved state.
            runner.Save(path)
            c.UndoAll()
            Assert.Equal(0.0F, Layout(Elem(c, 0), "x1"))
            c.ReturnToSavePoint()
            Assert.Equal(150.0F, Layout(Elem(c, 0), "x2"))
            ' The history is written as descriptors and read back as the same steps.
            Dim buff = UndoBuffer.FromDesc(c.UndoBuffer.ToDesc())
            Assert.Equal(2, buff.Buff.Count)
            Assert.IsType(Of ModifyContent)(buff.Buff(0))
        Finally
            IO.File.Delete(path)
            Close(fm)
        End Try
    End Sub

    <Fact>
    Public Sub ContentHeightIsDraggedAtItsBottomEdge()
        Dim fm = Open(NewRunner(REPORT))
        Try
            Dim c = fm.Controller
            Dim d = fm.UDesigner
            ' Head is selected first, and its bottom edge sits at page y 120 (margin 20 + height
            ' 100). Dragging that edge to 140 makes the initial size 120 and moves body's top to
            ' 140.
            Click(d, 300, 60)
            Drag(d, 300, 120, 300, 140)
            Assert.Equal(120.0F, CSng(Content(c, 0).Desc("size")("initial")))
            Assert.Equal(140.0F, d.FindLayout(Content(c, 1)).Rect.Top)
            ' One undo restores body's top to page y 120.
            c.Undo()
            Assert.Equal(120.0F, d.FindLayout(Content(c, 1)).Rect.Top)
        Finally
            Close(fm)
        End Try
    End Sub

    <Fact>
    Public Sub CopyPasteAndCutOfElements()
        Dim fm = Open(NewRunner(REPORT))
        Try
            Dim c = fm.Controller
            Dim d = fm.UDesigner
            Click(d, 70, 30)
            ' The copy places text containing the element's "abc" on the clipboard.
            DirectCast(DirectCast(d.ComponentDesigner, ContentDesigner).ElementDesigner, ElementDesigner).Copy()
            Assert.Contains("abc", Clipboard.GetText())
            c.SelectContent(Content(c, 1))
            ' The paste goes into the selected body, which had no elements. Its "elements" list is
            ' created holding the copy, and the copy becomes the selection.
            DirectCast(d.ComponentDesigner, ContentDesigner).Paste()
            Dim pasted As Hashtable = Content(c, 1).Desc("elements")(0)
            Assert.Equal("abc", pasted("text"))
            Assert.Same(pasted, d.SelectedElements.Single())
            DirectCast(DirectCast(d.ComponentDesigner, ContentDesigner).ElementDesigner, ElementDesigner).Cut()
            ' After the cut, body's "elements" reads as Nothing rather than as an empty list.
            Assert.Null(Content(c, 1).Desc("elements"))
            c.Undo()
            Assert.Equal("abc", Content(c, 1).Desc("elements")(0)("text"))
        Finally
            Close(fm)
        End Try
    End Sub

    <Fact>
    Public Sub CommentOfAContentIsEditedAndUndone()
        Dim fm = Open(NewRunner(REPORT))
        Try
            Dim c = fm.Controller
            ' The comment dialog is answered from inside Drive: two lines are typed, joined by CR
            ' LF, and OK is pressed.
            Drive(Sub() c.EditComment(Content(c, 0)), New Dictionary(Of String, Action(Of Form)) From {
                      {"FrmEditComment", Sub(f)
                                             f.Controls.Find("TxtComment", True)(0).Text = "一行目" & vbCrLf & "二行目"
                                             DirectCast(f.Controls.Find("BtnOk", True)(0), Button).PerformClick()
                                         End Sub}})
            ' The stored comment has its line breaks reduced to LF only.
            Assert.Equal("一行目" & vbLf & "二行目", Content(c, 0).Desc("comment"))
            Assert.Same(Content(c, 0), fm.UDesigner.SelectedContent())
            c.Undo()
            ' The undo removes the "comment" key entirely instead of leaving an empty value.
            Assert.False(Content(c, 0).Desc.ContainsKey("comment"))
        Finally
            Close(fm)
        End Try
    End Sub

    <Fact>
    Public Sub UnitConversionToMillimetresIsOneUndoableStep()
        Dim fm = Open(NewRunner(REPORT))
        Try
            Dim c = fm.Controller
            ' The menu command converts every length from points to millimetres in one step. For
            ' example, x2 100 pt becomes 100 × 25.4 / 72 ≈ 35.28 mm, and the menu item is then
            ' disabled.
            fm.MnTranslateScaleUnitToMm.PerformClick()
            Assert.Equal(jp.co.teltarix.report.Report.EScaleUnit.MM, c.Env.ReportDesign.PaperDesign.ScaleUnit)
            Assert.Equal(35.28, Layout(Elem(c, 0), "x2"), 1)
            Assert.Equal("mm", fm.LblScaleUnit.Text)
            Assert.False(fm.MnTranslateScaleUnitToMm.Enabled)
            ' A single undo brings back both the POINT unit and the original numbers.
            c.Undo()
            Assert.Equal(jp.co.teltarix.report.Report.EScaleUnit.POINT, c.Env.ReportDesign.PaperDesign.ScaleUnit)
            Assert.Equal(100.0F, Layout(Elem(c, 0), "x2"))
        Finally
            Close(fm)
        End Try
    End Sub

    <Fact>
    Public Sub SavedRunnerAndExportedDefinitionOpenWithTheSameLayout()
        Dim runner = NewRunner(REPORT)
        Dim fm = Open(runner)
        ' Appending an extension to the temporary name gives a path that does not yet exist. The
        ' runner file is created empty before the runner is pointed at it.
        Dim rrrn = IO.Path.GetTempFileName() & ".rrrn"
        Dim rrpt = IO.Path.GetTempFileName() & ".rrpt"
        Try
            Dim c = fm.Controller
            Drag(fm.UDesigner, 70, 30, 100, 40)
            ' The group is cloned after the move and before saving, so both reloads below are
            ' compared with the moved layout.
            Dim group = DesignerUtil.CloneDesc(c.Env.ReportDesign.Desc("group"))
            IO.File.WriteAllText(rrrn, "")
            c.Env.SetReportRunnerFilePath(rrrn)
            Assert.True(fm.SaveReportRunner())
            c.ExportReport(rrpt, c.Env.ReportDesign.Desc)
            ' Saving the runner and exporting the definition leave the history unmodified.
            Assert.False(c.UndoBuffer.Modified())

            c.Load(Json.MJson.MakeHash(rrpt))
            Assert.True(DesignerUtil.DescEq(group, c.Env.ReportDesign.Desc("group")))
            ' The runner file is read back, applied, and its report descriptor is loaded. x1 30
            ' shows that the move survived this path too.
            runner.LoadInstance(rrrn)
            runner.ApplyInstance()
            c.Load(runner.Instance.ReportDesc)
            Assert.True(DesignerUtil.DescEq(group, c.Env.ReportDesign.Desc("group")))
            Assert.Equal(30.0F, Layout(Elem(c, 0), "x1"))
        Finally
            IO.File.Delete(rrrn)
            IO.File.Delete(rrpt)
            Close(fm)
        End Try
    End Sub

    <Fact>
    Public Sub XlsxSheetIsTakenInAsTemplate()
        Dim wb As New NPOI.XSSF.UserModel.XSSFWorkbook()
        Dim sheet = DirectCast(wb.CreateSheet("請求書"), NPOI.XSSF.UserModel.XSSFSheet)
        sheet.PrintSetup.Landscape = True
        ' NPOI column widths are in 1/256 of a character, so this is 20 characters wide.
        sheet.SetColumnWidth(0, 20 * 256)
        sheet.CreateRow(0).CreateCell(0).SetCellValue("御請求書")
        ' The title is merged across columns 0..2.
        sheet.AddMergedRegion(New NPOI.SS.Util.CellRangeAddress(0, 0, 0, 2))
        Dim framed = wb.CreateCellStyle()
        framed.BorderBottom = NPOI.SS.UserModel.BorderStyle.Thin
        Dim row = sheet.CreateRow(2)
        row.CreateCell(0).SetCellValue("品名")
        ' This cell has no value, only a bottom border.
        row.CreateCell(1).CellStyle = framed
        row.CreateCell(2).SetCellValue(12)

        Dim fm = Open(NewRunner(REPORT))
        Try
            Dim c = fm.Controller
            c.Load(New rapidreport.importxlsx.ImportXlsx().Import(wb, sheet))
            Assert.True(c.Env.ReportDesign.PaperDesign.Landscape)
            Dim elements = AllElements(c.Env.ReportDesign.GroupDesign)
            ' The sheet yields four elements: the title, the label, the bordered empty cell and
            ' the number.
            Assert.Equal(4, elements.Count)
            Dim title = elements.Single(Function(e) CStr(e("text")) = "御請求書")
            ' The merged title spans the three columns.
            Assert.Equal(Layout(elements.Single(Function(e) CStr(e("text")) = "12"), "x2"), Layout(title, "x2"))
            ' The bordered empty cell becomes an element with no text and a "rect" entry.
            Assert.True(elements.Single(Function(e) e("text") Is Nothing).ContainsKey("rect"))
            ' The numeric cell's text is right-aligned.
            Assert.Equal("right", elements.Single(Function(e) CStr(e("text")) = "12")("halign"))
        Finally
            Close(fm)
        End Try
    End Sub

    <Fact>
    Public Sub ElementsEditedAsTextInNotepadAreCommitted()
        ' The Notepad stand-in (stubs/notepad) is looked for above the test's folder or the
        ' current one, and put on the PATH.
        For Each start In {AppDir(), IO.Directory.GetCurrentDirectory()}
            ' Climbs parent directories until one holds stubs/notepad/notepad. If one is found,
            ' that folder is put at the front of PATH, so a program looked up by that name is
            ' found there first. The change lasts for the rest of the test process.
            Dim dir = New IO.DirectoryInfo(start)
            While dir IsNot Nothing AndAlso Not IO.File.Exists(IO.Path.Combine(dir.FullName, "stubs", "notepad", "notepad"))
                dir = dir.Parent
            End While
            If dir IsNot Nothing Then
                System.Environment.SetEnvironmentVariable("PATH", IO.Path.Combine(dir.FullName, "stubs", "notepad") & IO.Path.PathSeparator & System.Environment.GetEnvironmentVariable("PATH"))
                Exit For
            End If
        Next
        Dim fm = Open(NewRunner(REPORT))
        Try
            Dim c = fm.Controller
            ' The test expects the head's elements to be replaced by this one-element list once
            ' editing ends.
            System.Environment.SetEnvironmentVariable("NOTEPAD_STUB_TEXT", "[{type: ""text"", text: ""new"", layout: {x1: 1, y1: 2, x2: 3, y2: 4}}]")
            Dim seen = Drive(Sub() c.EditElements(Content(c, 0)), New Dictionary(Of String, String))
            ' No dialog appears while the elements are edited.
            Assert.Empty(seen)
            Assert.Equal("new", Elem(c, 0)("text"))
            Assert.Equal(1, DirectCast(Content(c, 0).Desc("elements"), ArrayList).Count)
            ' One undo restores the original two elements.
            c.Undo()
            Assert.Equal(2, DirectCast(Content(c, 0).Desc("elements"), ArrayList).Count)
        Finally
            System.Environment.SetEnvironmentVariable("NOTEPAD_STUB_TEXT", Nothing)
            Close(fm)
        End Try
    End Sub

    <Fact>
    Public Sub CanvasDrawsToScaleWithZoomAndBackgroundImage()
        Dim fm = Open(NewRunner(REPORT))
        Dim png = IO.Path.GetTempFileName() & ".png"
        Try
            Dim c = fm.Controller
            Dim d = fm.UDesigner
            ' At the default zoom the A4 page buffer is 596 pixels wide.
            Assert.Equal(596, d.PageBuffer.Width)
            ' Fit to the width: the page fills the canvas but for its margins and scroll bar.
            d.AutoZoomFitWidth = True
            ' With fit-to-width on, the page width follows the canvas: between 60 and 30 pixels
            ' narrower than its client area.
            Assert.InRange(d.PageBuffer.Width, d.ClientSize.Width - 60, d.ClientSize.Width - 30)
            ' Setting an explicit zoom turns fit-to-width off and doubles the page width to 1191
            ' pixels.
            d.Zoom = 2
            Assert.False(d.AutoZoomFitWidth)
            Assert.Equal(1191, d.PageBuffer.Width)
            Assert.Same(d, fm.UHMeasure.Designer)
            ' At Zoom 2, 100 page units map to 200 display units.
            Assert.Equal(200.0, d.ToDisplayX2(100) - d.ToDisplayX2(0), 1)
            ' A 50 × 50 solid black PNG serves as the background image.
            Using bmp As New Drawing.Bitmap(50, 50)
                Using g = Drawing.Graphics.FromImage(bmp)
                    g.Clear(Drawing.Color.Black)
                End Using
                bmp.Save(png, Drawing.Imaging.ImageFormat.Png)
            End Using
            c.OpenFmBackground()
            c.FmBackground.LoadImage(png)
            Assert.True(fm.ChkBackground.Checked)
            Assert.True(d.BackgroundVisible)
            ' Half-opaque black over white at the image's place, white beyond it.
            Assert.InRange(CInt(d.PageBuffer.GetPixel(10, 10).R), 100, 160)
            Assert.Equal(255, CInt(d.PageBuffer.GetPixel(300, 10).R))
        Finally
            IO.File.Delete(png)
            ' The background form exists only if the test reached OpenFmBackground, so it is
            ' disposed only when present.
            If fm.Controller.FmBackground IsNot Nothing Then fm.Controller.FmBackground.Dispose()
            Close(fm)
        End Try
    End Sub

End Class
