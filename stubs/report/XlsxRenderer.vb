' Stand-in for the outside report engine library (jp.co.teltarix.report.renderer.xlsx and
' .renderer.xls): puts the values of the pages into the cells of an NPOI workbook. Elements are
' turned into rows by their top edge and into columns by their left edge.
Imports NPOI.SS.UserModel
Imports jp.co.teltarix.report.component

Namespace jp.co.teltarix.report.renderer.xlsx

    Public Class XlsxRendererSetting
        Public ElementRendererMap As New Dictionary(Of String, elementrenderer.IElementRenderer) From {
            {"field", New XlsxFieldRenderer()}, {"text", New XlsxFieldRenderer()}}
    End Class

    ''' <summary>The cell an element renderer writes into.</summary>
    Public Class RenderingEnv
        Public Workbook As IWorkbook
        Public Sheet As ISheet
        Public Cell As ICell
        ''' <summary>The value before formatting, for fields.</summary>
        Public Value As Object
    End Class

    Public Class XlsxRenderer
        Implements IRenderer

        Public Workbook As IWorkbook
        Public Sheet As ISheet
        Public Setting As New XlsxRendererSetting()
        Private _Row As Integer = 0
        ''' <summary>The elements of all pages, whose left edges make one column grid for the whole output.</summary>
        Private _AllItems As List(Of PageItem) = Nothing

        Public Sub New(ByVal workbook As IWorkbook)
            Me.Workbook = workbook
        End Sub

        Public Function NewSheet(ByVal name As String) As ISheet
            Me.Sheet = Me.Workbook.CreateSheet(name)
            Me._Row = 0
            Return Me.Sheet
        End Function

        Public Sub BeginReport(ByVal report As Report) Implements IRenderer.BeginReport
            If Me.Sheet Is Nothing Then Me.NewSheet("report")
            Me._AllItems = report.Pages.SelectMany(Function(p) p.Items).ToList()
        End Sub

        ''' <summary>Each page goes below the previous one.</summary>
        Public Sub RenderPage(ByVal report As Report, ByVal page As ReportPage) Implements IRenderer.RenderPage
            Me._RenderItems(report, page.Items)
        End Sub

        Public Sub EndReport(ByVal report As Report) Implements IRenderer.EndReport
        End Sub

        ''' <summary>The Excel-sheet form: the report laid out as one endless page, headers once.</summary>
        Public Sub RenderSheet(ByVal report As Report)
            If Me.Sheet Is Nothing Then Me.NewSheet("report")
            Dim pages As List(Of ReportPage) = (New Layouter(report) With {.Endless = True}).Run()
            For Each page As ReportPage In pages
                For Each item As PageItem In page.Items
                    item.Data = item.Evaluate(report, page, pages.Count)
                Next
                Me._RenderItems(report, page.Items)
            Next
        End Sub

        Private Sub _RenderItems(ByVal report As Report, ByVal items As List(Of PageItem))
            Dim isShown = Function(i As PageItem) i.Data IsNot Nothing AndAlso i.Design.Get("type") IsNot Nothing AndAlso
                                        Me.Setting.ElementRendererMap.ContainsKey(i.Design.Get("type"))
            Dim shown = items.Where(isShown).ToList()
            Dim key = Function(v As Single) Math.Round(v, 1)
            Dim tops = shown.Select(Function(i) key(Math.Min(i.Region.Top, i.Region.Bottom))).Distinct().OrderBy(Function(v) v).ToList()
            Dim lefts = If(Me._AllItems, items).Where(isShown).Select(Function(i) key(Math.Min(i.Region.Left, i.Region.Right))).Distinct().OrderBy(Function(v) v).ToList()
            For Each item As PageItem In shown
                Dim r As Integer = Me._Row + tops.IndexOf(key(Math.Min(item.Region.Top, item.Region.Bottom)))
                Dim c As Integer = lefts.IndexOf(key(Math.Min(item.Region.Left, item.Region.Right)))
                Dim row As IRow = If(Me.Sheet.GetRow(r), Me.Sheet.CreateRow(r))
                ' A cell already written keeps its value; the later element goes past the grid's columns.
                If row.GetCell(c) IsNot Nothing Then c = Math.Max(lefts.Count, row.LastCellNum)
                Dim env As New RenderingEnv With {.Workbook = Me.Workbook, .Sheet = Me.Sheet, .Cell = row.CreateCell(c), .Value = item.Value}
                Me.Setting.ElementRendererMap(item.Design.Get("type")).Render(env, report.Design, item.Region, item.Design, item.Data)
            Next
            Me._Row += tops.Count
        End Sub
    End Class

    ''' <summary>A number without a formatter goes in as a number, everything else as its text.</summary>
    Public Class XlsxFieldRenderer
        Implements elementrenderer.IElementRenderer

        Public Sub Render(ByVal env As RenderingEnv, ByVal reportDesign As ReportDesign, ByVal region As Region, ByVal design As ElementDesign, ByVal data As Object) Implements elementrenderer.IElementRenderer.Render
            Dim n = method.BuiltinMethods.ToNumber(env.Value)
            If n IsNot Nothing AndAlso Not TypeOf env.Value Is String AndAlso design.Get("formatter") Is Nothing Then
                env.Cell.SetCellValue(CDbl(n))
            Else
                env.Cell.SetCellValue(If(data, "").ToString())
            End If
        End Sub
    End Class

End Namespace

Namespace jp.co.teltarix.report.renderer.xlsx.elementrenderer

    Public Interface IElementRenderer
        Sub Render(ByVal env As RenderingEnv, ByVal reportDesign As ReportDesign, ByVal region As Region, ByVal design As ElementDesign, ByVal data As Object)
    End Interface

End Namespace

Namespace jp.co.teltarix.report.renderer.xls

    ''' <summary>Renderers for the older .xls form; the program keeps a map of them only.</summary>
    Public Class XlsRendererSetting
        Public ElementRendererMap As New Dictionary(Of String, elementrenderer.IElementRenderer)
    End Class

    Public Class RenderingEnv
        Public Workbook As IWorkbook
        Public Sheet As ISheet
        Public Cell As ICell
    End Class

End Namespace

Namespace jp.co.teltarix.report.renderer.xls.elementrenderer

    Public Interface IElementRenderer
        Sub Render(ByVal env As RenderingEnv, ByVal reportDesign As ReportDesign, ByVal region As Region, ByVal design As ElementDesign, ByVal data As Object)
    End Interface

End Namespace
