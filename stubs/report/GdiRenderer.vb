' Stand-in for the outside report engine library (jp.co.teltarix.report.renderer and
' .renderer.gdi): draws report pages into a System.Drawing Graphics (preview, print, designer).
Imports System.Drawing.Printing
Imports jp.co.teltarix.report.component

Namespace jp.co.teltarix.report.renderer

    ''' <summary>Takes the pages of a report one by one (ReportPages.Render).</summary>
    Public Interface IRenderer
        Sub BeginReport(ByVal report As Report)
        Sub RenderPage(ByVal report As Report, ByVal page As ReportPage)
        Sub EndReport(ByVal report As Report)
    End Interface

    ''' <summary>Reading the looks of an element: font, alignment, colours, box.</summary>
    Public Class RenderUtil

        ''' <summary>The element's font over the report's font over gothic 10.</summary>
        Public Shared Function GetFontDesc(ByVal reportDesign As ReportDesign, ByVal design As ElementDesign) As Hashtable
            Dim ret As New Hashtable From {{"name", "gothic"}, {"size", 10.0F}}
            For Each src As Hashtable In {TryCast(reportDesign.Desc("font"), Hashtable), TryCast(design.Get("font"), Hashtable)}
                If src Is Nothing Then Continue For
                For Each k As String In {"name", "size", "bold", "italic", "underline"}
                    If src.ContainsKey(k) Then ret(k) = src(k)
                Next
            Next
            Return ret
        End Function

        Public Shared Function ParseColor(ByVal v As Object, ByVal def As Color) As Color
            If v Is Nothing Then Return def
            Dim s As String = v.ToString().Trim()
            If s = "" Then Return def
            Try
                If s.StartsWith("#") Then Return ColorTranslator.FromHtml(s)
                Dim c As Color = Color.FromName(s)
                If c.IsKnownColor Then Return c
            Catch
            End Try
            Return def
        End Function

        ''' <summary>The text an element shows: its value, or in the designer its text or expression.</summary>
        Public Shared Function GetText(ByVal design As ElementDesign, ByVal data As Object, ByVal inDesigner As Boolean) As String
            If data IsNot Nothing Then Return data.ToString()
            If Not inDesigner Then Return Nothing
            If design.Get("text") IsNot Nothing Then
                Return expression.Parser.ExpandText(CStr(design.Get("text")),
                    Function(part As String, isExp As Boolean) As String
                        If Not isExp Then Return part
                        Dim exp As String = Nothing, mock As String = Nothing
                        expression.Parser.SplitMock(part, exp, mock)
                        Return If(mock, "{" & exp & "}")
                    End Function)
            End If
            If design.Get("mock") IsNot Nothing Then Return design.Get("mock").ToString()
            If design.Get("exp") IsNot Nothing Then Return design.Get("exp").ToString()
            Return Nothing
        End Function

        Public Shared Function HAlign(ByVal design As ElementDesign) As StringAlignment
            Select Case CStr(design.Get("halign"))
                Case "center"
                    Return StringAlignment.Center
                Case "right"
                    Return StringAlignment.Far
            End Select
            Return StringAlignment.Near
        End Function

        Public Shared Function VAlign(ByVal design As ElementDesign) As StringAlignment
            Select Case CStr(design.Get("valign"))
                Case "center"
                    Return StringAlignment.Center
                Case "bottom"
                    Return StringAlignment.Far
            End Select
            Return StringAlignment.Near
        End Function
    End Class

    ''' <summary>
    ''' Draws a field or text element: its box (rect), then its text. (In this namespace, as the
    ''' program names it with the renderer import only.)
    ''' </summary>
    Public Class GdiFieldRenderer
        Implements gdi.elementrenderer.IElementRenderer

        Public Sub Render(ByVal env As gdi.RenderingEnv, ByVal reportDesign As ReportDesign, ByVal region As Region, ByVal design As ElementDesign, ByVal data As Object) Implements gdi.elementrenderer.IElementRenderer.Render
            Dim r As RectangleF = region.ToPointScale(reportDesign).ToRectangleF()
            gdi.GdiRectRenderer.DrawBox(env, r, TryCast(design.Get("rect"), Hashtable))
            Dim text As String = RenderUtil.GetText(design, data, env.InDesigner)
            If String.IsNullOrEmpty(text) Then Return
            Using font As Font = If(env.Setting, New gdi.GdiRendererSetting()).GetFont(RenderUtil.GetFontDesc(reportDesign, design), 1)
                Using sf As New StringFormat()
                    sf.Alignment = RenderUtil.HAlign(design)
                    sf.LineAlignment = RenderUtil.VAlign(design)
                    Using b As New SolidBrush(RenderUtil.ParseColor(design.Get("color"), Color.Black))
                        env.Graphics.DrawString(text, font, b, RectangleF.Inflate(r, -1.5F, 0), sf)
                    End Using
                End Using
            End Using
        End Sub
    End Class

End Namespace

Namespace jp.co.teltarix.report.renderer.gdi

    Public Class GdiRendererSetting
        Public ElementRendererMap As New Dictionary(Of String, elementrenderer.IElementRenderer) From {
            {"field", New GdiFieldRenderer()}, {"text", New GdiFieldRenderer()},
            {"rect", New GdiRectRenderer()}, {"line", New GdiLineRenderer()}}
        ''' <summary>Font keys of the definitions (gothic, mincho) to installed font names.</summary>
        Public FontMap As New Dictionary(Of String, String) From {{"gothic", "MS Gothic"}, {"mincho", "MS Mincho"}}
        Public DefaultFont As String = "MS Gothic"

        Public Function GetFont(ByVal fontDesc As Hashtable, ByVal scale As Single) As Font
            Dim name As String = Me.DefaultFont
            Dim key As String = fontDesc("name")
            If key IsNot Nothing AndAlso Me.FontMap.ContainsKey(key) Then name = Me.FontMap(key)
            Dim style As FontStyle = FontStyle.Regular
            If CBool(If(fontDesc("bold"), False)) Then style = style Or FontStyle.Bold
            If CBool(If(fontDesc("italic"), False)) Then style = style Or FontStyle.Italic
            If CBool(If(fontDesc("underline"), False)) Then style = style Or FontStyle.Underline
            Dim size As Single = ReportUtil.ToSingle(fontDesc("size"), 10) * scale
            ' World units: the Graphics' world coordinates are points, whatever its page unit.
            Return New Font(name, Math.Max(size, 1), style, GraphicsUnit.World)
        End Function
    End Class

    ''' <summary>Where an element renderer draws: a Graphics whose unit is the point.</summary>
    Public Class RenderingEnv
        Public Graphics As Graphics
        Public Setting As GdiRendererSetting
        ''' <summary>True when the designer canvas draws the design (no data).</summary>
        Public InDesigner As Boolean = False

        Public Sub New()
        End Sub

        Public Sub New(ByVal graphics As Graphics, ByVal setting As GdiRendererSetting)
            Me.Graphics = graphics
            Me.Setting = setting
        End Sub
    End Class

    ''' <summary>Draws pages into a Graphics, 1 unit = 1 point from the paper's top-left corner.</summary>
    Public Class GdiRenderer
        Public Setting As GdiRendererSetting

        Public Sub New(ByVal setting As GdiRendererSetting)
            Me.Setting = setting
        End Sub

        ''' <summary>Draws one page; the caller sets the Graphics' transform (PageUnit Point and any zoom).</summary>
        Public Sub RenderPage(ByVal g As Graphics, ByVal report As Report, ByVal page As ReportPage)
            Dim env As New RenderingEnv(g, Me.Setting)
            If report.Pages IsNot Nothing AndAlso report.Pages.Contains(page) Then report.EvaluatePage(page)
            ' Elements marked background go first, so other elements stand above them.
            For Each pass As Boolean In {True, False}
                For Each item As PageItem In page.Items
                    If CBool(If(item.Design.Get("background"), False)) <> pass Then Continue For
                    Me.RenderElement(env, report.Design, item.Region, item.Design, item.Data)
                Next
            Next
        End Sub

        Public Sub RenderElement(ByVal env As RenderingEnv, ByVal reportDesign As ReportDesign, ByVal region As Region, ByVal design As ElementDesign, ByVal data As Object)
            Dim type As String = design.Get("type")
            If type IsNot Nothing AndAlso Me.Setting.ElementRendererMap.ContainsKey(type) Then
                Me.Setting.ElementRendererMap(type).Render(env, reportDesign, region, design, data)
            End If
        End Sub

        ''' <summary>A page as a bitmap at the given pixels per point.</summary>
        Public Function RenderBitmap(ByVal report As Report, ByVal page As ReportPage, ByVal scale As Single) As Bitmap
            Dim size As SizeF = report.Design.PaperDesign.GetPageSize()
            Dim u As Report.EScaleUnit = report.Design.PaperDesign.ScaleUnit
            Dim w As Integer = Math.Max(1, CInt(ReportUtil.ToPoint(size.Width, u) * scale))
            Dim h As Integer = Math.Max(1, CInt(ReportUtil.ToPoint(size.Height, u) * scale))
            Dim bmp As New Bitmap(w, h)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(Color.White)
                g.ScaleTransform(scale, scale)
                g.PageUnit = GraphicsUnit.Pixel
                Me.RenderPage(g, report, page)
            End Using
            Return bmp
        End Function
    End Class

    ''' <summary>Prints report pages through a PrintDocument.</summary>
    Public Class Printer
        Public Pages As ReportPages
        Public Setting As GdiRendererSetting
        Public PrintDocument As New PrintDocument()
        Private _Next As Integer

        ''' <summary>A background image laid under the preview pages (not printed).</summary>
        Public Class PreviewBackgroundSettingClass
            Public Image As Image = Nothing
            Public Path As String = Nothing
            Public Visible As Boolean = True
            ''' <summary>0 (clear) .. 255 (opaque).</summary>
            Public Alpha As Integer = 128
            ''' <summary>Offset in points.</summary>
            Public X As Single = 0
            Public Y As Single = 0
            ''' <summary>1.0: one image pixel on one point.</summary>
            Public Scale As Single = 1.0F
        End Class

        Public Sub New(ByVal pages As ReportPages, ByVal setting As GdiRendererSetting)
            Me.Pages = pages
            Me.Setting = setting
            Dim paper = pages.Report.Design.PaperDesign
            Me.PrintDocument.DefaultPageSettings.Landscape = paper.Landscape
            ' Paper sizes are in hundredths of an inch, portrait.
            Me.PrintDocument.DefaultPageSettings.PaperSize = New PaperSize("report",
                CInt(ReportUtil.ToPoint(paper.Size.Width, paper.ScaleUnit) / 72 * 100), CInt(ReportUtil.ToPoint(paper.Size.Height, paper.ScaleUnit) / 72 * 100))
            AddHandler Me.PrintDocument.BeginPrint, Sub(s, e) Me._Next = 0
            AddHandler Me.PrintDocument.PrintPage, AddressOf Me._PrintPage
        End Sub

        Private Sub _PrintPage(ByVal sender As Object, ByVal e As PrintPageEventArgs)
            If Me.Pages.Count = 0 Then
                e.HasMorePages = False
                Return
            End If
            e.Graphics.PageUnit = GraphicsUnit.Point
            Dim r As New GdiRenderer(Me.Setting)
            r.RenderPage(e.Graphics, Me.Pages.Report, Me.Pages(Me._Next))
            Me._Next += 1
            e.HasMorePages = Me._Next < Me.Pages.Count
        End Sub

        Public Sub Print()
            Me.PrintDocument.Print()
        End Sub
    End Class

    Public Class GdiRectRenderer
        Implements elementrenderer.IElementRenderer

        Public Shared Sub DrawBox(ByVal env As RenderingEnv, ByVal r As RectangleF, ByVal rect As Hashtable)
            If rect Is Nothing Then Return
            If rect("fill_color") IsNot Nothing Then
                Using b As New SolidBrush(RenderUtil.ParseColor(rect("fill_color"), Color.White))
                    env.Graphics.FillRectangle(b, r)
                End Using
            End If
            Using p As New Pen(RenderUtil.ParseColor(rect("border_color"), Color.Black), ReportUtil.ToSingle(rect("border_width"), 0.5F))
                env.Graphics.DrawRectangle(p, r.X, r.Y, r.Width, r.Height)
            End Using
        End Sub

        Public Sub Render(ByVal env As RenderingEnv, ByVal reportDesign As ReportDesign, ByVal region As Region, ByVal design As ElementDesign, ByVal data As Object) Implements elementrenderer.IElementRenderer.Render
            Dim rect As Hashtable = TryCast(design.Get("rect"), Hashtable)
            DrawBox(env, region.ToPointScale(reportDesign).ToRectangleF(), If(rect, New Hashtable))
        End Sub
    End Class

    Public Class GdiLineRenderer
        Implements elementrenderer.IElementRenderer

        Public Sub Render(ByVal env As RenderingEnv, ByVal reportDesign As ReportDesign, ByVal region As Region, ByVal design As ElementDesign, ByVal data As Object) Implements elementrenderer.IElementRenderer.Render
            Dim r As Region = region.ToPointScale(reportDesign)
            Using p As New Pen(RenderUtil.ParseColor(design.Get("color"), Color.Black), ReportUtil.ToSingle(design.Get("width"), 0.5F))
                env.Graphics.DrawLine(p, r.Left, r.Top, r.Right, r.Bottom)
            End Using
        End Sub
    End Class

End Namespace

Namespace jp.co.teltarix.report.renderer.gdi.elementrenderer

    Public Interface IElementRenderer
        ''' <summary>region is in the report's scale unit (ToPointScale gives points); data is the element's value.</summary>
        Sub Render(ByVal env As RenderingEnv, ByVal reportDesign As ReportDesign, ByVal region As Region, ByVal design As ElementDesign, ByVal data As Object)
    End Interface

End Namespace
