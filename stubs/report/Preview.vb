' Stand-in for the outside report engine library (jp.co.teltarix.report.renderer.gdi preview
' controls): a page view with zoom and scrolling, page buttons, a zoom bar, search, a search
' result panel, several pages at once and a page slider. Plain WinForms controls.
Imports System.Drawing.Imaging

Namespace jp.co.teltarix.report.renderer.gdi

    ''' <summary>
    ''' Shows one page of ReportPages at a time. 100 % zoom draws 1 point as 1 pixel.
    ''' Wheel scrolls, Ctrl+wheel zooms, PageUp/PageDown turn pages.
    ''' </summary>
    Public Class PrintPreview
        Inherits Control

        Private _Pages As ReportPages = Nothing
        Private _PageIndex As Integer = 0
        Private _Zoom As Single = 1.0F
        Private _AutoZoomFit As Boolean = False
        Private _AutoZoomFitWidth As Boolean = False
        Private _HighlightText As String = Nothing
        Protected ScrollX As Single = 0
        Protected ScrollY As Single = 0
        Protected Const PageMargin As Single = 10

        Public Setting As New GdiRendererSetting()
        Public BackgroundSetting As Printer.PreviewBackgroundSettingClass = Nothing

        Public Event ZoomChanged(ByVal sender As Object, ByVal e As EventArgs)
        Public Event PageChanged(ByVal sender As Object, ByVal e As EventArgs)
        Public Event PagesChanged(ByVal sender As Object, ByVal e As EventArgs)

        Public Sub New()
            Me.DoubleBuffered = True
            Me.SetStyle(ControlStyles.ResizeRedraw Or ControlStyles.Selectable, True)
            Me.BackColor = Color.Gray
        End Sub

        Private _VBar As VScrollBar = Nothing
        Private _HBar As HScrollBar = Nothing

        ''' <summary>The area pages are drawn in: the client area less the scroll bars shown.</summary>
        Protected Function ViewSize() As Size
            Dim w As Integer = Me.ClientSize.Width, h As Integer = Me.ClientSize.Height
            If Me._VBar IsNot Nothing AndAlso Me._VBar.Visible Then w -= Me._VBar.Width
            If Me._HBar IsNot Nothing AndAlso Me._HBar.Visible Then h -= Me._HBar.Height
            Return New Size(Math.Max(1, w), Math.Max(1, h))
        End Function

        ''' <summary>Scroll bars appear once pages are set (a subclass that draws by itself gets none).</summary>
        Private Sub _UpdateBars()
            If Me._Pages Is Nothing Then Return
            If Me._VBar Is Nothing Then
                Me._VBar = New VScrollBar With {.Dock = DockStyle.Right, .Visible = False}
                Me._HBar = New HScrollBar With {.Dock = DockStyle.Bottom, .Visible = False}
                AddHandler Me._VBar.Scroll, Sub(sender, e)
                                                Me.ScrollY = e.NewValue
                                                Me.Invalidate()
                                            End Sub
                AddHandler Me._HBar.Scroll, Sub(sender, e)
                                                Me.ScrollX = e.NewValue
                                                Me.Invalidate()
                                            End Sub
                Me.Controls.Add(Me._VBar)
                Me.Controls.Add(Me._HBar)
            End If
            Dim size As SizeF = Me.GetPaperPointSize()
            Dim z As Single = Me.Zoom
            Dim cw As Integer = CInt(size.Width * z + PageMargin * 2), ch As Integer = CInt(size.Height * z + PageMargin * 2)
            Me._VBar.Visible = ch > Me.ClientSize.Height
            Me._HBar.Visible = cw > Me.ViewSize().Width
            Dim view As Size = Me.ViewSize()
            Me.ScrollX = Math.Max(0, Math.Min(Me.ScrollX, cw - view.Width))
            Me.ScrollY = Math.Max(0, Math.Min(Me.ScrollY, ch - view.Height))
            Me._VBar.Maximum = ch
            Me._VBar.LargeChange = Math.Max(1, view.Height)
            Me._VBar.SmallChange = 20
            Me._VBar.Value = CInt(Me.ScrollY)
            Me._HBar.Maximum = cw
            Me._HBar.LargeChange = Math.Max(1, view.Width)
            Me._HBar.SmallChange = 20
            Me._HBar.Value = CInt(Me.ScrollX)
        End Sub

        Protected Overrides Sub OnResize(ByVal e As EventArgs)
            MyBase.OnResize(e)
            Me._UpdateBars()
        End Sub

        Public Sub SetUp(ByVal pages As ReportPages, ByVal setting As GdiRendererSetting, ByVal background As Printer.PreviewBackgroundSettingClass)
            If setting IsNot Nothing Then Me.Setting = setting
            Me.BackgroundSetting = background
            Me.Pages = pages
        End Sub

        <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
        Public Property Pages As ReportPages
            Get
                Return Me._Pages
            End Get
            Set(ByVal value As ReportPages)
                Me._Pages = value
                Me._PageIndex = 0
                Me.ScrollX = 0
                Me.ScrollY = 0
                Me._UpdateBars()
                RaiseEvent PagesChanged(Me, EventArgs.Empty)
                RaiseEvent PageChanged(Me, EventArgs.Empty)
                Me.Invalidate()
            End Set
        End Property

        Public ReadOnly Property PageCount As Integer
            Get
                If Me._Pages Is Nothing Then Return 0
                Return Me._Pages.Count
            End Get
        End Property

        ''' <summary>0-based; kept inside the pages.</summary>
        <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
        Public Property PageIndex As Integer
            Get
                Return Me._PageIndex
            End Get
            Set(ByVal value As Integer)
                value = Math.Max(0, Math.Min(value, Me.PageCount - 1))
                If value <> Me._PageIndex Then
                    Me._PageIndex = value
                    Me.ScrollY = 0
                    Me._UpdateBars()
                    RaiseEvent PageChanged(Me, EventArgs.Empty)
                    Me.Invalidate()
                End If
            End Set
        End Property

        ''' <summary>Items whose value holds this text are marked on the page.</summary>
        <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
        Public Property HighlightText As String
            Get
                Return Me._HighlightText
            End Get
            Set(ByVal value As String)
                Me._HighlightText = value
                Me.Invalidate()
            End Set
        End Property

        ''' <summary>1.0 = 100 %. With AutoZoomFit(Width) on, the zoom that fits.</summary>
        Public Overridable Property Zoom As Single
            Get
                Dim size As SizeF = Me.GetPaperPointSize()
                If size.Width <= 0 OrElse size.Height <= 0 Then Return Me._Zoom
                Dim bar As Integer = If(Me._VBar IsNot Nothing, SystemInformation.VerticalScrollBarWidth, 0)
                Dim fw As Single = (Me.ClientSize.Width - bar - PageMargin * 2) / size.Width
                Dim fh As Single = (Me.ClientSize.Height - PageMargin * 2) / size.Height
                If Me._AutoZoomFit Then Return Math.Max(0.05F, Math.Min(fw, fh))
                If Me._AutoZoomFitWidth Then Return Math.Max(0.05F, fw)
                Return Me._Zoom
            End Get
            Set(ByVal value As Single)
                Me._Zoom = Math.Max(0.05F, Math.Min(value, 10.0F))
                Me._AutoZoomFit = False
                Me._AutoZoomFitWidth = False
                Me.OnZoomChanged()
            End Set
        End Property

        Public Overridable Property AutoZoomFit As Boolean
            Get
                Return Me._AutoZoomFit
            End Get
            Set(ByVal value As Boolean)
                Me._AutoZoomFit = value
                If value Then Me._AutoZoomFitWidth = False
                Me.OnZoomChanged()
            End Set
        End Property

        Public Overridable Property AutoZoomFitWidth As Boolean
            Get
                Return Me._AutoZoomFitWidth
            End Get
            Set(ByVal value As Boolean)
                Me._AutoZoomFitWidth = value
                If value Then Me._AutoZoomFit = False
                Me.OnZoomChanged()
            End Set
        End Property

        Protected Overridable Sub OnZoomChanged()
            Me.ScrollX = 0
            Me.ScrollY = 0
            Me._UpdateBars()
            Me.Invalidate()
            Me.RaiseZoomChanged()
        End Sub

        Protected Sub RaiseZoomChanged()
            RaiseEvent ZoomChanged(Me, EventArgs.Empty)
        End Sub

        ''' <summary>The paper as printed, in points (A4 portrait when there are no pages).</summary>
        Public Overridable Function GetPaperPointSize() As SizeF
            If Me._Pages Is Nothing Then Return New SizeF(595, 842)
            Dim paper = Me._Pages.Report.Design.PaperDesign
            Dim s As SizeF = paper.GetPageSize()
            Return New SizeF(ReportUtil.ToPoint(s.Width, paper.ScaleUnit), ReportUtil.ToPoint(s.Height, paper.ScaleUnit))
        End Function

        ''' <summary>Where the page's top-left corner is drawn, in pixels.</summary>
        Protected Function GetPageOrigin() As PointF
            Dim size As SizeF = Me.GetPaperPointSize()
            Dim z As Single = Me.Zoom
            Dim x As Single = Math.Max(PageMargin, (Me.ViewSize().Width - size.Width * z) / 2)
            Return New PointF(x - Me.ScrollX, PageMargin - Me.ScrollY)
        End Function

        Public Sub ScrollBy(ByVal dx As Single, ByVal dy As Single)
            Dim size As SizeF = Me.GetPaperPointSize()
            Dim z As Single = Me.Zoom
            Dim view As Size = Me.ViewSize()
            Me.ScrollX = Math.Max(0, Math.Min(Me.ScrollX + dx, size.Width * z + PageMargin * 2 - view.Width))
            Me.ScrollY = Math.Max(0, Math.Min(Me.ScrollY + dy, size.Height * z + PageMargin * 2 - view.Height))
            Me._UpdateBars()
            Me.Invalidate()
        End Sub

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            If Me._Pages Is Nothing OrElse Me._Pages.Count = 0 Then Return
            Dim g As Graphics = e.Graphics
            Dim state = g.Save()
            Dim o As PointF = Me.GetPageOrigin()
            g.TranslateTransform(o.X, o.Y)
            g.ScaleTransform(Me.Zoom, Me.Zoom)
            DrawPage(g, Me._Pages, Me._PageIndex, Me.Setting, Me.BackgroundSetting, Me._HighlightText)
            g.Restore(state)
        End Sub

        ''' <summary>Draws a page at the Graphics' origin in points: paper, background, elements, marks.</summary>
        Public Shared Sub DrawPage(ByVal g As Graphics, ByVal pages As ReportPages, ByVal index As Integer, ByVal setting As GdiRendererSetting,
                                   ByVal background As Printer.PreviewBackgroundSettingClass, ByVal highlight As String)
            Dim paper = pages.Report.Design.PaperDesign
            Dim s As SizeF = paper.GetPageSize()
            Dim w As Single = ReportUtil.ToPoint(s.Width, paper.ScaleUnit), h As Single = ReportUtil.ToPoint(s.Height, paper.ScaleUnit)
            g.FillRectangle(Brushes.White, 0, 0, w, h)
            If background IsNot Nothing AndAlso background.Visible AndAlso background.Image IsNot Nothing Then
                Dim cm As New ColorMatrix() With {.Matrix33 = Math.Max(0, Math.Min(background.Alpha, 255)) / 255.0F}
                Using ia As New ImageAttributes()
                    ia.SetColorMatrix(cm)
                    Dim img As Image = background.Image
                    g.DrawImage(img, New Rectangle(CInt(background.X), CInt(background.Y), CInt(img.Width * background.Scale), CInt(img.Height * background.Scale)),
                                0, 0, img.Width, img.Height, GraphicsUnit.Pixel, ia)
                End Using
            End If
            Dim page As ReportPage = pages(index)
            Call New GdiRenderer(setting).RenderPage(g, pages.Report, page)
            If Not String.IsNullOrEmpty(highlight) Then
                Using b As New SolidBrush(Color.FromArgb(90, Color.Yellow))
                    For Each item As PageItem In page.Items
                        If item.Data IsNot Nothing AndAlso item.Data.ToString().IndexOf(highlight, StringComparison.OrdinalIgnoreCase) >= 0 Then
                            g.FillRectangle(b, item.Region.ToPointScale(pages.Report.Design).ToRectangleF())
                        End If
                    Next
                End Using
            End If
            g.DrawRectangle(Pens.DimGray, 0, 0, w, h)
        End Sub

        Protected Overrides Sub OnMouseWheel(ByVal e As MouseEventArgs)
            MyBase.OnMouseWheel(e)
            If (Control.ModifierKeys And Keys.Control) = Keys.Control Then
                Me.Zoom = Me.Zoom * If(e.Delta > 0, 1.1F, 1 / 1.1F)
            Else
                Me.ScrollBy(0, -e.Delta)
            End If
        End Sub

        Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
            MyBase.OnMouseDown(e)
            Me.Focus()
        End Sub

        Protected Overrides Function IsInputKey(ByVal keyData As Keys) As Boolean
            Select Case keyData And Keys.KeyCode
                Case Keys.Up, Keys.Down, Keys.Left, Keys.Right, Keys.PageUp, Keys.PageDown
                    Return True
            End Select
            Return MyBase.IsInputKey(keyData)
        End Function

        Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
            MyBase.OnKeyDown(e)
            Select Case e.KeyCode
                Case Keys.PageDown
                    Me.PageIndex += 1
                Case Keys.PageUp
                    Me.PageIndex -= 1
                Case Keys.Down
                    Me.ScrollBy(0, 40)
                Case Keys.Up
                    Me.ScrollBy(0, -40)
                Case Keys.Right
                    Me.ScrollBy(40, 0)
                Case Keys.Left
                    Me.ScrollBy(-40, 0)
            End Select
        End Sub
    End Class

    ''' <summary>A control that follows a PrintPreview (set PrintPreview or call Init).</summary>
    Public Class PrintPreviewPartBase
        Inherits UserControl

        Private _PrintPreview As PrintPreview = Nothing

        <System.ComponentModel.DefaultValue(GetType(PrintPreview), Nothing)>
        Public Property PrintPreview As PrintPreview
            Get
                Return Me._PrintPreview
            End Get
            Set(ByVal value As PrintPreview)
                If Me._PrintPreview IsNot Nothing Then
                    RemoveHandler Me._PrintPreview.PageChanged, AddressOf Me._Changed
                    RemoveHandler Me._PrintPreview.PagesChanged, AddressOf Me._Changed
                    RemoveHandler Me._PrintPreview.ZoomChanged, AddressOf Me._Changed
                End If
                Me._PrintPreview = value
                If value IsNot Nothing Then
                    AddHandler value.PageChanged, AddressOf Me._Changed
                    AddHandler value.PagesChanged, AddressOf Me._Changed
                    AddHandler value.ZoomChanged, AddressOf Me._Changed
                End If
                Me.UpdateView()
            End Set
        End Property

        Public Sub Init(ByVal preview As PrintPreview)
            Me.PrintPreview = preview
        End Sub

        Private Sub _Changed(ByVal sender As Object, ByVal e As EventArgs)
            Me.UpdateView()
        End Sub

        ''' <summary>Shows the preview's state again.</summary>
        Public Overridable Sub UpdateView()
        End Sub

        Protected Shared Function MakeButton(ByVal text As String, ByVal width As Integer, ByVal handler As EventHandler) As Button
            Dim b As New Button With {.Text = text, .Width = width, .Height = 24, .Dock = DockStyle.Left, .FlatStyle = FlatStyle.System}
            AddHandler b.Click, handler
            Return b
        End Function
    End Class

    ''' <summary>First / previous / page number / next / last.</summary>
    Public Class PrintPreviewPage
        Inherits PrintPreviewPartBase

        Public TxtPage As New TextBox With {.Width = 40, .Dock = DockStyle.Left, .TextAlign = HorizontalAlignment.Right}
        Public LblCount As New Label With {.Width = 50, .Dock = DockStyle.Left, .TextAlign = ContentAlignment.MiddleLeft}

        Public Sub New()
            Me.Size = New Size(230, 26)
            ' Docked Left in reverse order of appearance.
            Me.Controls.Add(MakeButton(">>", 30, Sub(s, e) Me._Go(Integer.MaxValue)))
            Me.Controls.Add(MakeButton(">", 30, Sub(s, e) Me._Go(Me._Index() + 1)))
            Me.Controls.Add(Me.LblCount)
            Me.Controls.Add(Me.TxtPage)
            Me.Controls.Add(MakeButton("<", 30, Sub(s, e) Me._Go(Me._Index() - 1)))
            Me.Controls.Add(MakeButton("<<", 30, Sub(s, e) Me._Go(0)))
            AddHandler Me.TxtPage.KeyDown, Sub(s, e)
                                               Dim n As Integer
                                               If e.KeyCode = Keys.Enter AndAlso Integer.TryParse(Me.TxtPage.Text, n) Then Me._Go(n - 1)
                                           End Sub
        End Sub

        Private Function _Index() As Integer
            If Me.PrintPreview Is Nothing Then Return 0
            Return Me.PrintPreview.PageIndex
        End Function

        Private Sub _Go(ByVal i As Integer)
            If Me.PrintPreview Is Nothing Then Return
            Me.PrintPreview.PageIndex = Math.Min(i, Me.PrintPreview.PageCount - 1)
            Me.UpdateView()
        End Sub

        Public Overrides Sub UpdateView()
            If Me.PrintPreview Is Nothing Then Return
            Me.TxtPage.Text = If(Me.PrintPreview.PageCount = 0, "0", (Me.PrintPreview.PageIndex + 1).ToString())
            Me.LblCount.Text = "/ " & Me.PrintPreview.PageCount
        End Sub
    End Class

    ''' <summary>Zoom out / in, the zoom in percent, fit the page, fit the width.</summary>
    Public Class PrintPreviewZoom
        Inherits PrintPreviewPartBase

        Public CmbZoom As New ComboBox With {.Width = 60, .Dock = DockStyle.Left}

        Public Sub New()
            Me.Size = New Size(225, 26)
            For Each z As Integer In {25, 50, 75, 100, 150, 200, 300, 400}
                Me.CmbZoom.Items.Add(z & "%")
            Next
            Me.Controls.Add(MakeButton("幅", 35, Sub(s, e) If Me.PrintPreview IsNot Nothing Then Me.PrintPreview.AutoZoomFitWidth = True))
            Me.Controls.Add(MakeButton("全体", 40, Sub(s, e) If Me.PrintPreview IsNot Nothing Then Me.PrintPreview.AutoZoomFit = True))
            Me.Controls.Add(MakeButton("+", 25, Sub(s, e) Me._SetZoom(Me._Zoom() * 1.25F)))
            Me.Controls.Add(Me.CmbZoom)
            Me.Controls.Add(MakeButton("-", 25, Sub(s, e) Me._SetZoom(Me._Zoom() / 1.25F)))
            AddHandler Me.CmbZoom.SelectionChangeCommitted, Sub(s, e) Me._SetZoom(Me._Parse(CStr(Me.CmbZoom.SelectedItem)))
            AddHandler Me.CmbZoom.KeyDown, Sub(s, e)
                                               If e.KeyCode = Keys.Enter Then Me._SetZoom(Me._Parse(Me.CmbZoom.Text))
                                           End Sub
        End Sub

        Private Function _Parse(ByVal text As String) As Single
            Dim v As Single
            If text IsNot Nothing AndAlso Single.TryParse(text.Replace("%", "").Trim(), v) Then Return v / 100
            Return Me._Zoom()
        End Function

        Private Function _Zoom() As Single
            If Me.PrintPreview Is Nothing Then Return 1
            Return Me.PrintPreview.Zoom
        End Function

        Private Sub _SetZoom(ByVal z As Single)
            If Me.PrintPreview Is Nothing OrElse z <= 0 Then Return
            Me.PrintPreview.Zoom = z
            Me.UpdateView()
        End Sub

        Public Overrides Sub UpdateView()
            If Me.PrintPreview Is Nothing Then Return
            Me.CmbZoom.Text = CInt(Me.PrintPreview.Zoom * 100) & "%"
        End Sub
    End Class

    ''' <summary>A text box and a button: goes to the next page whose values hold the text and marks them.</summary>
    Public Class PrintPreviewSearch
        Inherits PrintPreviewPartBase

        Public TxtSearch As New TextBox With {.Width = 120, .Dock = DockStyle.Left}

        Public Event Searched(ByVal sender As Object, ByVal text As String, ByVal pageIndexes As List(Of Integer))

        Public Sub New()
            Me.Size = New Size(200, 26)
            Me.Controls.Add(MakeButton("次", 35, Sub(s, e) Me.SearchNext()))
            Me.Controls.Add(MakeButton("前", 35, Sub(s, e) Me.SearchNext(True)))
            Me.Controls.Add(Me.TxtSearch)
            AddHandler Me.TxtSearch.KeyDown, Sub(s, e)
                                                 If e.KeyCode = Keys.Enter Then Me.SearchNext()
                                             End Sub
        End Sub

        ''' <summary>Moves to the next (or previous) page with a hit; False when there is none.</summary>
        Public Function SearchNext(Optional ByVal backward As Boolean = False) As Boolean
            If Me.PrintPreview Is Nothing OrElse Me.PrintPreview.Pages Is Nothing Then Return False
            Dim text As String = Me.TxtSearch.Text
            Me.PrintPreview.HighlightText = text
            Dim hits As List(Of Integer) = Me.PrintPreview.Pages.Search(text)
            RaiseEvent Searched(Me, text, hits)
            If hits.Count = 0 Then Return False
            Dim cur As Integer = Me.PrintPreview.PageIndex
            Dim target As Integer
            If backward Then
                Dim before = hits.Where(Function(i) i < cur).ToList()
                target = If(before.Count > 0, before.Last(), hits.Last())
            Else
                Dim after = hits.Where(Function(i) i > cur).ToList()
                target = If(after.Count > 0, after.First(), hits.First())
            End If
            ' A new text first shows its hits on the current page, if it has any.
            If hits.Contains(cur) AndAlso text <> Me._LastText Then target = cur
            Me._LastText = text
            Me.PrintPreview.PageIndex = target
            Return True
        End Function

        Private _LastText As String = Nothing

        Public Overrides Sub UpdateView()
        End Sub
    End Class

    ''' <summary>Every hit of a search, one line per page and value; a click shows that page.</summary>
    Public Class PrintPreviewSearchPanel
        Inherits PrintPreviewPartBase

        Public TxtSearch As New TextBox With {.Dock = DockStyle.Top}
        Public LstResult As New ListBox With {.Dock = DockStyle.Fill, .IntegralHeight = False}
        Private _Hits As New List(Of Integer)

        Public Sub New()
            Me.Size = New Size(200, 300)
            Me.Controls.Add(Me.LstResult)
            Me.Controls.Add(Me.TxtSearch)
            AddHandler Me.TxtSearch.KeyDown, Sub(s, e)
                                                 If e.KeyCode = Keys.Enter Then Me.Search(Me.TxtSearch.Text)
                                             End Sub
            AddHandler Me.LstResult.SelectedIndexChanged, Sub(s, e)
                                                              Dim i As Integer = Me.LstResult.SelectedIndex
                                                              If i >= 0 AndAlso Me.PrintPreview IsNot Nothing Then Me.PrintPreview.PageIndex = Me._Hits(i)
                                                          End Sub
        End Sub

        ''' <summary>Lists the hits; returns their number.</summary>
        Public Function Search(ByVal text As String) As Integer
            Me.TxtSearch.Text = text
            Me.LstResult.Items.Clear()
            Me._Hits.Clear()
            If Me.PrintPreview Is Nothing OrElse Me.PrintPreview.Pages Is Nothing OrElse String.IsNullOrEmpty(text) Then Return 0
            Me.PrintPreview.HighlightText = text
            For Each page As ReportPage In Me.PrintPreview.Pages
                For Each item As PageItem In page.Items
                    If item.Data IsNot Nothing AndAlso item.Data.ToString().IndexOf(text, StringComparison.OrdinalIgnoreCase) >= 0 Then
                        Me._Hits.Add(page.Index)
                        Me.LstResult.Items.Add((page.Index + 1) & ": " & item.Data.ToString())
                    End If
                Next
            Next
            Return Me._Hits.Count
        End Function
    End Class

    ''' <summary>Several pages side by side (Columns x Rows) from the preview's page on; a click opens one.</summary>
    Public Class PrintPreviewMultiPage
        Inherits PrintPreviewPartBase

        Private _Columns As Integer = 2
        Private _Rows As Integer = 1

        Public Event PageClicked(ByVal sender As Object, ByVal pageIndex As Integer)

        Public Sub New()
            Me.DoubleBuffered = True
            Me.BackColor = Color.Gray
            Me.SetStyle(ControlStyles.ResizeRedraw, True)
        End Sub

        Public Property Columns As Integer
            Get
                Return Me._Columns
            End Get
            Set(ByVal value As Integer)
                Me._Columns = Math.Max(1, value)
                Me.Invalidate()
            End Set
        End Property

        Public Property Rows As Integer
            Get
                Return Me._Rows
            End Get
            Set(ByVal value As Integer)
                Me._Rows = Math.Max(1, value)
                Me.Invalidate()
            End Set
        End Property

        ''' <summary>The first page shown: the page of the preview's block of Columns x Rows pages.</summary>
        Public ReadOnly Property FirstPageIndex As Integer
            Get
                If Me.PrintPreview Is Nothing Then Return 0
                Dim n As Integer = Me._Columns * Me._Rows
                Return (Me.PrintPreview.PageIndex \ n) * n
            End Get
        End Property

        Private Function _Cell(ByVal k As Integer, ByRef zoom As Single) As RectangleF
            Dim size As SizeF = Me.PrintPreview.GetPaperPointSize()
            Dim cw As Single = Me.ClientSize.Width / CSng(Me._Columns), ch As Single = Me.ClientSize.Height / CSng(Me._Rows)
            zoom = Math.Max(0.01F, Math.Min((cw - 10) / size.Width, (ch - 10) / size.Height))
            Dim x As Single = (k Mod Me._Columns) * cw + (cw - size.Width * zoom) / 2
            Dim y As Single = (k \ Me._Columns) * ch + (ch - size.Height * zoom) / 2
            Return New RectangleF(x, y, size.Width * zoom, size.Height * zoom)
        End Function

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            If Me.PrintPreview Is Nothing OrElse Me.PrintPreview.Pages Is Nothing Then Return
            Dim first As Integer = Me.FirstPageIndex
            For k As Integer = 0 To Me._Columns * Me._Rows - 1
                Dim idx As Integer = first + k
                If idx >= Me.PrintPreview.PageCount Then Exit For
                Dim zoom As Single
                Dim r As RectangleF = Me._Cell(k, zoom)
                Dim state = e.Graphics.Save()
                e.Graphics.TranslateTransform(r.X, r.Y)
                e.Graphics.ScaleTransform(zoom, zoom)
                PrintPreview.DrawPage(e.Graphics, Me.PrintPreview.Pages, idx, Me.PrintPreview.Setting, Me.PrintPreview.BackgroundSetting, Me.PrintPreview.HighlightText)
                e.Graphics.Restore(state)
                If idx = Me.PrintPreview.PageIndex Then
                    Using p As New Pen(Color.Blue, 2)
                        e.Graphics.DrawRectangle(p, r.X, r.Y, r.Width, r.Height)
                    End Using
                End If
            Next
        End Sub

        Protected Overrides Sub OnMouseClick(ByVal e As MouseEventArgs)
            MyBase.OnMouseClick(e)
            If Me.PrintPreview Is Nothing OrElse Me.PrintPreview.Pages Is Nothing Then Return
            For k As Integer = 0 To Me._Columns * Me._Rows - 1
                Dim zoom As Single
                If Me._Cell(k, zoom).Contains(e.Location) AndAlso Me.FirstPageIndex + k < Me.PrintPreview.PageCount Then
                    Me.PrintPreview.PageIndex = Me.FirstPageIndex + k
                    RaiseEvent PageClicked(Me, Me.FirstPageIndex + k)
                    Return
                End If
            Next
        End Sub

        Public Overrides Sub UpdateView()
            Me.Invalidate()
        End Sub
    End Class

    ''' <summary>A track bar over the pages of the preview.</summary>
    Public Class Slider
        Inherits TrackBar

        Private _PrintPreview As PrintPreview = Nothing
        Private _Updating As Boolean = False

        Public Sub New()
            Me.Minimum = 0
            Me.Maximum = 0
            Me.TickStyle = TickStyle.None
        End Sub

        <System.ComponentModel.DefaultValue(GetType(PrintPreview), Nothing)>
        Public Property PrintPreview As PrintPreview
            Get
                Return Me._PrintPreview
            End Get
            Set(ByVal value As PrintPreview)
                If Me._PrintPreview IsNot Nothing Then
                    RemoveHandler Me._PrintPreview.PageChanged, AddressOf Me._Changed
                    RemoveHandler Me._PrintPreview.PagesChanged, AddressOf Me._Changed
                End If
                Me._PrintPreview = value
                If value IsNot Nothing Then
                    AddHandler value.PageChanged, AddressOf Me._Changed
                    AddHandler value.PagesChanged, AddressOf Me._Changed
                End If
                Me._Changed(Me, EventArgs.Empty)
            End Set
        End Property

        Private Sub _Changed(ByVal sender As Object, ByVal e As EventArgs)
            If Me._PrintPreview Is Nothing Then Return
            Me._Updating = True
            Me.Maximum = Math.Max(0, Me._PrintPreview.PageCount - 1)
            MyBase.Value = Math.Max(0, Math.Min(Me._PrintPreview.PageIndex, Me.Maximum))
            Me._Updating = False
        End Sub

        ''' <summary>(Mono's TrackBar raises no ValueChanged when Value is set in code.)</summary>
        Public Shadows Property Value As Integer
            Get
                Return MyBase.Value
            End Get
            Set(ByVal value As Integer)
                MyBase.Value = value
                Me._Follow()
            End Set
        End Property

        Protected Overrides Sub OnValueChanged(ByVal e As EventArgs)
            MyBase.OnValueChanged(e)
            Me._Follow()
        End Sub

        Protected Overrides Sub OnScroll(ByVal e As EventArgs)
            MyBase.OnScroll(e)
            Me._Follow()
        End Sub

        Private Sub _Follow()
            If Not Me._Updating AndAlso Me._PrintPreview IsNot Nothing Then Me._PrintPreview.PageIndex = MyBase.Value
        End Sub
    End Class

End Namespace
