' Stand-in for the outside report engine library (jp.co.teltarix.report.renderer.pdf): writes the
' pages as a plain PDF 1.4 file (Helvetica for ASCII text, the standard Japanese CID font
' HeiseiKakuGo-W5 for other text; no fonts embedded, streams not compressed).
Imports System.IO
Imports System.Text
Imports System.Globalization
Imports jp.co.teltarix.report.component

Namespace jp.co.teltarix.report.renderer.pdf

    Public Class PdfRendererSetting
        Public ElementRendererMap As New Dictionary(Of String, elementrenderer.IElementRenderer) From {
            {"field", New PdfFieldRenderer()}, {"text", New PdfFieldRenderer()},
            {"rect", New PdfRectRenderer()}, {"line", New PdfLineRenderer()}}
    End Class

    ''' <summary>The page being written: a content stream in points, origin at the top-left.</summary>
    Public Class RenderingEnv
        Public Content As New StringBuilder()
        Public PageHeight As Single

        Private Shared Function N(ByVal v As Single) As String
            Return v.ToString("0.###", CultureInfo.InvariantCulture)
        End Function

        Private Shared Function _Rgb(ByVal c As Color) As String
            Return N(c.R / 255.0F) & " " & N(c.G / 255.0F) & " " & N(c.B / 255.0F)
        End Function

        Public Sub DrawRect(ByVal r As RectangleF, ByVal fill As Color?, ByVal stroke As Color?, ByVal lineWidth As Single)
            Dim box As String = N(r.X) & " " & N(Me.PageHeight - r.Bottom) & " " & N(r.Width) & " " & N(r.Height) & " re"
            If fill.HasValue Then Me.Content.AppendLine(_Rgb(fill.Value) & " rg " & box & " f")
            If stroke.HasValue Then Me.Content.AppendLine(N(lineWidth) & " w " & _Rgb(stroke.Value) & " RG " & box & " S")
        End Sub

        Public Sub DrawLine(ByVal x1 As Single, ByVal y1 As Single, ByVal x2 As Single, ByVal y2 As Single, ByVal c As Color, ByVal lineWidth As Single)
            Me.Content.AppendLine(N(lineWidth) & " w " & _Rgb(c) & " RG " & N(x1) & " " & N(Me.PageHeight - y1) & " m " & N(x2) & " " & N(Me.PageHeight - y2) & " l S")
        End Sub

        ''' <summary>Estimated width of a text line in points.</summary>
        Public Shared Function TextWidth(ByVal text As String, ByVal size As Single) As Single
            Dim w As Single = 0
            For Each ch As Char In text
                w += If(AscW(ch) < 128, If(Char.IsUpper(ch) OrElse Char.IsDigit(ch), 0.6F, 0.5F), 1.0F) * size
            Next
            Return w
        End Function

        Public Sub DrawText(ByVal text As String, ByVal r As RectangleF, ByVal size As Single, ByVal bold As Boolean,
                            ByVal halign As StringAlignment, ByVal valign As StringAlignment, ByVal c As Color)
            ' Lines break at line feeds and where the next character would pass the right edge.
            Dim lines As New List(Of String)
            For Each para As String In text.Replace(vbCrLf, vbLf).Split(ChrW(10))
                Dim cur As New StringBuilder
                For Each ch As Char In para
                    If cur.Length > 0 AndAlso r.Width > 0 AndAlso TextWidth(cur.ToString() & ch, size) > r.Width - 2 Then
                        lines.Add(cur.ToString())
                        cur.Clear()
                    End If
                    cur.Append(ch)
                Next
                lines.Add(cur.ToString())
            Next
            Dim lineH As Single = size * 1.2F
            Dim total As Single = lineH * lines.Count
            Dim top As Single = r.Y
            If valign = StringAlignment.Center Then top = r.Y + (r.Height - total) / 2
            If valign = StringAlignment.Far Then top = r.Bottom - total
            For i As Integer = 0 To lines.Count - 1
                Dim line As String = lines(i)
                Dim w As Single = TextWidth(line, size)
                Dim x As Single = r.X + 1
                If halign = StringAlignment.Center Then x = r.X + (r.Width - w) / 2
                If halign = StringAlignment.Far Then x = r.Right - w - 1
                Dim baseline As Single = top + lineH * i + size * 0.95F
                ' ASCII runs in Helvetica, other runs in the Japanese CID font (UTF-16 hex).
                Dim runStart As Integer = 0
                While runStart < line.Length
                    Dim ascii As Boolean = AscW(line(runStart)) >= 32 AndAlso AscW(line(runStart)) < 127
                    Dim runEnd As Integer = runStart
                    While runEnd < line.Length AndAlso (AscW(line(runEnd)) >= 32 AndAlso AscW(line(runEnd)) < 127) = ascii
                        runEnd += 1
                    End While
                    Dim run As String = line.Substring(runStart, runEnd - runStart)
                    Dim str As String
                    Dim font As String
                    If ascii Then
                        font = If(bold, "/F3", "/F1")
                        str = "(" & run.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)") & ")"
                    Else
                        font = "/F2"
                        Dim sb As New StringBuilder("<")
                        For Each b As Byte In Encoding.BigEndianUnicode.GetBytes(run)
                            sb.Append(b.ToString("X2"))
                        Next
                        str = sb.Append(">").ToString()
                    End If
                    Me.Content.AppendLine("BT " & _Rgb(c) & " rg " & font & " " & N(size) & " Tf " & N(x) & " " & N(Me.PageHeight - baseline) & " Td " & str & " Tj ET")
                    x += TextWidth(run, size)
                    runStart = runEnd
                End While
            Next
        End Sub
    End Class

    ''' <summary>Writes all pages into the stream when the report ends.</summary>
    Public Class PdfRenderer
        Implements IRenderer

        Public Setting As PdfRendererSetting
        Private _Stream As Stream
        Private _Pages As New List(Of KeyValuePair(Of SizeF, String))

        Public Sub New(ByVal stream As Stream, ByVal setting As PdfRendererSetting)
            Me._Stream = stream
            Me.Setting = setting
        End Sub

        Public Sub BeginReport(ByVal report As Report) Implements IRenderer.BeginReport
            Me._Pages.Clear()
        End Sub

        Public Sub RenderPage(ByVal report As Report, ByVal page As ReportPage) Implements IRenderer.RenderPage
            Dim paper = report.Design.PaperDesign
            Dim size As SizeF = paper.GetPageSize()
            Dim pt As New SizeF(ReportUtil.ToPoint(size.Width, paper.ScaleUnit), ReportUtil.ToPoint(size.Height, paper.ScaleUnit))
            Dim env As New RenderingEnv With {.PageHeight = pt.Height}
            For Each pass As Boolean In {True, False}
                For Each item As PageItem In page.Items
                    If CBool(If(item.Design.Get("background"), False)) <> pass Then Continue For
                    Dim type As String = item.Design.Get("type")
                    If type IsNot Nothing AndAlso Me.Setting.ElementRendererMap.ContainsKey(type) Then
                        Me.Setting.ElementRendererMap(type).Render(env, report.Design, item.Region, item.Design, item.Data)
                    End If
                Next
            Next
            Me._Pages.Add(New KeyValuePair(Of SizeF, String)(pt, env.Content.ToString()))
        End Sub

        Public Sub EndReport(ByVal report As Report) Implements IRenderer.EndReport
            Dim enc As Encoding = Encoding.GetEncoding(28591)
            Dim objs As New List(Of String)
            Dim kids As New StringBuilder
            Dim firstPage As Integer = 7
            For i As Integer = 0 To Me._Pages.Count - 1
                kids.Append(firstPage + i * 2 & " 0 R ")
            Next
            objs.Add("<< /Type /Catalog /Pages 2 0 R >>")
            objs.Add("<< /Type /Pages /Kids [" & kids.ToString() & "] /Count " & Me._Pages.Count & " >>")
            objs.Add("<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>")
            objs.Add("<< /Type /Font /Subtype /Type0 /BaseFont /HeiseiKakuGo-W5-UniJIS-UCS2-H /Encoding /UniJIS-UCS2-H /DescendantFonts [5 0 R] >>")
            objs.Add("<< /Type /Font /Subtype /CIDFontType0 /BaseFont /HeiseiKakuGo-W5 /CIDSystemInfo << /Registry (Adobe) /Ordering (Japan1) /Supplement 2 >> /FontDescriptor 6 0 R /DW 1000 >>")
            objs.Add("<< /Type /FontDescriptor /FontName /HeiseiKakuGo-W5 /Flags 4 /FontBBox [-92 -250 1010 922] /ItalicAngle 0 /Ascent 752 /Descent -221 /CapHeight 737 /StemV 114 >>")
            For i As Integer = 0 To Me._Pages.Count - 1
                Dim sz As SizeF = Me._Pages(i).Key
                Dim content As String = Me._Pages(i).Value
                objs.Add("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 " & sz.Width.ToString("0.##", CultureInfo.InvariantCulture) & " " &
                         sz.Height.ToString("0.##", CultureInfo.InvariantCulture) & "] /Resources << /Font << /F1 3 0 R /F2 4 0 R /F3 " & (firstPage + Me._Pages.Count * 2) &
                         " 0 R >> >> /Contents " & (firstPage + i * 2 + 1) & " 0 R >>")
                objs.Add("<< /Length " & enc.GetByteCount(content) & " >>" & vbLf & "stream" & vbLf & content & "endstream")
            Next
            objs.Add("<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica-Bold /Encoding /WinAnsiEncoding >>")

            Dim ms As New MemoryStream()
            Dim write = Sub(s As String)
                            Dim b As Byte() = enc.GetBytes(s)
                            ms.Write(b, 0, b.Length)
                        End Sub
            write("%PDF-1.4" & vbLf)
            Dim offsets As New List(Of Long)
            For i As Integer = 0 To objs.Count - 1
                offsets.Add(ms.Position)
                write((i + 1) & " 0 obj" & vbLf & objs(i) & vbLf & "endobj" & vbLf)
            Next
            Dim xref As Long = ms.Position
            Dim sb As New StringBuilder()
            sb.Append("xref" & vbLf & "0 " & (objs.Count + 1) & vbLf & "0000000000 65535 f " & vbLf)
            For Each o As Long In offsets
                sb.Append(o.ToString("0000000000") & " 00000 n " & vbLf)
            Next
            sb.Append("trailer" & vbLf & "<< /Size " & (objs.Count + 1) & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF" & vbLf)
            write(sb.ToString())
            ms.WriteTo(Me._Stream)
            Me._Stream.Flush()
        End Sub
    End Class

    Public Class PdfRectRenderer
        Implements elementrenderer.IElementRenderer

        Public Shared Sub DrawBox(ByVal env As RenderingEnv, ByVal r As RectangleF, ByVal rect As Hashtable)
            If rect Is Nothing Then Return
            Dim fill As Color? = Nothing
            If rect("fill_color") IsNot Nothing Then fill = RenderUtil.ParseColor(rect("fill_color"), Color.White)
            env.DrawRect(r, fill, RenderUtil.ParseColor(rect("border_color"), Color.Black), ReportUtil.ToSingle(rect("border_width"), 0.5F))
        End Sub

        Public Sub Render(ByVal env As RenderingEnv, ByVal reportDesign As ReportDesign, ByVal region As Region, ByVal design As ElementDesign, ByVal data As Object) Implements elementrenderer.IElementRenderer.Render
            DrawBox(env, region.ToPointScale(reportDesign).ToRectangleF(), If(TryCast(design.Get("rect"), Hashtable), New Hashtable))
        End Sub
    End Class

    Public Class PdfLineRenderer
        Implements elementrenderer.IElementRenderer

        Public Sub Render(ByVal env As RenderingEnv, ByVal reportDesign As ReportDesign, ByVal region As Region, ByVal design As ElementDesign, ByVal data As Object) Implements elementrenderer.IElementRenderer.Render
            Dim r As Region = region.ToPointScale(reportDesign)
            env.DrawLine(r.Left, r.Top, r.Right, r.Bottom, RenderUtil.ParseColor(design.Get("color"), Color.Black), ReportUtil.ToSingle(design.Get("width"), 0.5F))
        End Sub
    End Class

End Namespace

Namespace jp.co.teltarix.report.renderer.pdf.elementrenderer

    Public Interface IElementRenderer
        Sub Render(ByVal env As RenderingEnv, ByVal reportDesign As ReportDesign, ByVal region As Region, ByVal design As ElementDesign, ByVal data As Object)
    End Interface

End Namespace

Namespace jp.co.teltarix.report.renderer

    ''' <summary>Field and text elements in PDF (in this namespace, as the program names it unqualified).</summary>
    Public Class PdfFieldRenderer
        Implements pdf.elementrenderer.IElementRenderer

        Public Sub Render(ByVal env As pdf.RenderingEnv, ByVal reportDesign As ReportDesign, ByVal region As Region, ByVal design As ElementDesign, ByVal data As Object) Implements pdf.elementrenderer.IElementRenderer.Render
            Dim r As RectangleF = region.ToPointScale(reportDesign).ToRectangleF()
            pdf.PdfRectRenderer.DrawBox(env, r, TryCast(design.Get("rect"), Hashtable))
            Dim text As String = RenderUtil.GetText(design, data, False)
            If String.IsNullOrEmpty(text) Then Return
            Dim font As Hashtable = RenderUtil.GetFontDesc(reportDesign, design)
            env.DrawText(text, r, ReportUtil.ToSingle(font("size"), 10), CBool(If(font("bold"), False)),
                         RenderUtil.HAlign(design), RenderUtil.VAlign(design), RenderUtil.ParseColor(design.Get("color"), Color.Black))
        End Sub
    End Class

End Namespace
