Imports jp.co.teltarix.report
Imports jp.co.teltarix.report.component
Imports jp.co.teltarix.report.renderer.gdi

''' <summary>
''' The design canvas. The page is laid out in the report's scale unit (groups stacked from the
''' printable area, contents by their size, elements by their layout relative to the content),
''' drawn once into PageBuffer through the engine's GDI element renderers with InDesigner set, and
''' painted with the selection of the current component designer on top. Mouse and keys go to
''' that component designer.
''' </summary>
Public Class UDesigner
  Inherits jp.co.teltarix.report.renderer.gdi.PrintPreview

  ''' <summary>Space in pixels around the page.</summary>
  Public Const PAD As Integer = 16
  ''' <summary>Half the size of a resize handle, in pixels.</summary>
  Public Const GRIP As Integer = 3

  ''' <summary>
  ''' A content's place on the page in the report's scale unit. Depth counts the groups above it.
  ''' </summary>
  Public Class ContentLayout
    Public ContentDesign As ContentDesign
    Public Rect As RectangleF
    ''' <summary>
    ''' Depth moves nested captions down a line in UpdateBuffer and orders HitContents deepest
    ''' first; contents of the report's own group have 0.
    ''' </summary>
    Public Depth As Integer
    Public Sub New(contentDesign As ContentDesign, rect As RectangleF, depth As Integer)
      Me.ContentDesign = contentDesign
      Me.Rect = rect
      Me.Depth = depth
    End Sub
  End Class

  Public Class GroupLayout
    ''' <summary>
    ''' The rect is the group's area in the scale unit; for a sub-group it is the rect of the
    ''' content that holds it.
    ''' </summary>
    Public GroupDesign As GroupDesign
    Public Rect As RectangleF
    Public Sub New(groupDesign As GroupDesign, rect As RectangleF)
      Me.GroupDesign = groupDesign
      Me.Rect = rect
    End Sub
  End Class

  Public Controller As Controller
  ''' <summary>
  ''' The designer of the current selection (ReportDesigner, GroupDesigner or ContentDesigner); it
  ''' receives mouse and key events, paints the selection on top and supplies the content menu.
  ''' </summary>
  Public ComponentDesigner As IComponentDesigner = Nothing
  ''' <summary>The page drawn at the current zoom, white paper with contents and elements.</summary>
  Public PageBuffer As Bitmap = Nothing
  ''' <summary>
  ''' Raised after the page is drawn again and after each scroll.
  ''' </summary>
  Public Event BufferUpdated()

  ''' <summary>
  ''' Grid step in the scale unit; zero or less turns off both snapping and grid dots.
  ''' </summary>
  Public GridX As Single = 1
  Public GridY As Single = 1
  ''' <summary>
  ''' Distance of the guide lines from the guide origin; zero draws no line.
  ''' </summary>
  Public AuxX As Single = 0
  Public AuxY As Single = 0
  Public BackgroundVisible As Boolean = False
  Public BgNotSelectable As Boolean = False
  Public ElementLock As Boolean = False
  ''' <summary>
  ''' When set, only the selected content can be hit, and a click anywhere counts as inside it.
  ''' </summary>
  Public SelectContentFix As Boolean = False
  Public VisibleOnlySelected As Boolean = False
  ''' <summary>The drag in progress (an IElementCommand or IContentCommand), or Nothing.</summary>
  Public ActiveCommand As Object = Nothing

  ''' <summary>
  ''' Filled in layout order: each content is followed by the contents of its sub-group, depth
  ''' first.
  ''' </summary>
  Public Contents As New List(Of ContentLayout)
  Public Groups As New List(Of GroupLayout)
  Public PageWidth As Single = 0
  Public PageHeight As Single = 0
  Public Printable As RectangleF

  ''' <summary>
  ''' Pixels per point, so PixelsPerUnit is UnitToPoint times this value.
  ''' </summary>
  Private _Zoom As Single = 1.0F
  Private _AutoZoomFit As Boolean = False
  Private _AutoZoomFitWidth As Boolean = False
  Private _ScrollX As Integer = 0
  Private _ScrollY As Integer = 0
  Private _HScroll As New HScrollBar
  Private _VScroll As New VScrollBar
  ''' <summary>
  ''' Keys now held down over this control, kept for KeyHeld.
  ''' </summary>
  Private _KeyState As New HashSet(Of Keys)
  Private _Menu As New ContextMenuStrip

  Public Sub New()
    MyBase.New()
    Me.DoubleBuffered = True
    ' Painting happens only in OnPaint and OnPaintBackground, double buffered; Selectable lets the
    ' canvas take focus and receive keys.
    Me.SetStyle(ControlStyles.Selectable Or ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
    Me.TabStop = True
    _HScroll.Dock = DockStyle.Bottom
    _VScroll.Dock = DockStyle.Right
    _HScroll.Visible = False
    _VScroll.Visible = False
    Me.Controls.Add(_HScroll)
    Me.Controls.Add(_VScroll)
    ' Both bars share one handler, which reads both values.
    AddHandler _HScroll.ValueChanged, AddressOf _Scrolled
    AddHandler _VScroll.ValueChanged, AddressOf _Scrolled
  End Sub

#Region "zoom and scroll"
  Public Overrides Property Zoom As Single
    Get
      Return _Zoom
    End Get
    Set(value As Single)
      ' A zoom chosen by hand ends fitting to the window.
      _AutoZoomFit = False
      _AutoZoomFitWidth = False
      _SetZoom(value)
    End Set
  End Property

  Private Sub _SetZoom(value As Single)
    ' A zero or negative zoom, or the current one, is ignored; otherwise the page is drawn again
    ' at the new scale before the repaint.
    If value <= 0 OrElse _Zoom = value Then
      Exit Sub
    End If
    _Zoom = value
    UpdateBuffer()
    Render()
    OnZoomChanged()
  End Sub

  Public Overrides Property AutoZoomFit As Boolean
    Get
      Return _AutoZoomFit
    End Get
    Set(value As Boolean)
      _AutoZoomFit = value
      If value Then
        ' The two fit modes exclude each other; setting one to False only stops fitting, since
        ' _Fit then changes nothing and the current zoom stays.
        _AutoZoomFitWidth = False
      End If
      _Fit()
    End Set
  End Property

  Public Overrides Property AutoZoomFitWidth As Boolean
    Get
      Return _AutoZoomFitWidth
    End Get
    Set(value As Boolean)
      _AutoZoomFitWidth = value
      If value Then
        _AutoZoomFit = False
      End If
      _Fit()
    End Set
  End Property

  ''' <summary>Points per scale unit.</summary>
  Public Function UnitToPoint() As Single
    If Controller Is Nothing OrElse Controller.Env.ReportDesign Is Nothing Then
      Return 1.0F
    End If
    ' Example: MM gives 72 / 25.4, about 2.835 points per millimetre; any other unit is taken as
    ' points.
    Select Case GetScaleUnit()
      Case Report.EScaleUnit.MM
        Return 72.0F / 25.4F
      Case Report.EScaleUnit.INCH
        Return 72.0F
      Case Else
        Return 1.0F
    End Select
  End Function

  ''' <summary>Pixels per scale unit at the current zoom.</summary>
  Public Function PixelsPerUnit() As Single
    ' Example: millimetres at zoom 1.5 give about 4.25 pixels per millimetre.
    Return UnitToPoint() * _Zoom
  End Function

  Public Function GetScaleUnit() As Report.EScaleUnit
    Return Controller.Env.ReportDesign.PaperDesign.ScaleUnit
  End Function

  Public ReadOnly Property OffsetX As Single
    Get
      ' The page origin sits PAD pixels in from the control edge and moves left as the page
      ' scrolls, e.g. a scroll of 100 puts it at -84.
      Return PAD - _ScrollX
    End Get
  End Property

  Public ReadOnly Property OffsetY As Single
    Get
      Return PAD - _ScrollY
    End Get
  End Property

  ''' <summary>The control x of a page x given in the scale unit.</summary>
  Public Function ToDisplayX2(x As Single) As Single
    Return OffsetX + x * PixelsPerUnit()
  End Function

  Public Function ToDisplayY2(y As Single) As Single
    Return OffsetY + y * PixelsPerUnit()
  End Function

  Public Function ToDisplayRect(r As RectangleF) As RectangleF
    Dim x1 = ToDisplayX2(r.Left)
    Dim y1 = ToDisplayY2(r.Top)
    ' Width and height come from converting both edges, so they scale with the zoom like the
    ' position.
    Return New RectangleF(x1, y1, ToDisplayX2(r.Right) - x1, ToDisplayY2(r.Bottom) - y1)
  End Function

  ''' <summary>The page point (scale unit) under a control point.</summary>
  Public Function ToPage(p As Point) As PointF
    Dim s = PixelsPerUnit()
    ' The inverse of ToDisplayX2 and ToDisplayY2, used to turn mouse positions into page
    ' coordinates.
    Return New PointF((p.X - OffsetX) / s, (p.Y - OffsetY) / s)
  End Function

  ''' <summary>Rounds a page distance to the grid.</summary>
  Public Function SnapX(v As Single) As Single
    If GridX > 0 Then
      ' Example: GridX 2.5 and v 6.1 give Round(2.44) = 2, so 5.0; Math.Round sends a midpoint to
      ' the even number, so 6.25 also gives 5.0.
      Return CSng(Math.Round(v / GridX) * GridX)
    End If
    Return v
  End Function

  Public Function SnapY(v As Single) As Single
    If GridY > 0 Then
      Return CSng(Math.Round(v / GridY) * GridY)
    End If
    Return v
  End Function

  Private Sub _Fit()
    ' Needs a laid-out page; before UpdateReport has set the page size nothing happens.
    If Controller Is Nothing OrElse PageWidth <= 0 OrElse PageHeight <= 0 Then
      Exit Sub
    End If
    ' Room inside the padding, always less the vertical bar's width even when hidden, and never
    ' below 10 pixels.
    Dim w = Math.Max(10, ClientSize.Width - PAD * 2 - _VScroll.Width)
    Dim h = Math.Max(10, ClientSize.Height - PAD * 2 - _HScroll.Height)
    Dim pw = PageWidth * UnitToPoint()
    Dim ph = PageHeight * UnitToPoint()
    If _AutoZoomFit Then
      ' Example: a 210 x 297 mm page is about 595 x 842 points; with 500 x 700 pixels of room the
      ' ratios are 0.84 and 0.83, so the zoom becomes 0.83.
      _SetZoom(CSng(Math.Min(w / pw, h / ph)))
    ElseIf _AutoZoomFitWidth Then
      _SetZoom(CSng(w / pw))
    End If
  End Sub

  Private Sub _UpdateScroll()
    ' The scrollable extent is the buffer plus the padding on both sides.
    Dim bw = If(PageBuffer Is Nothing, 0, PageBuffer.Width) + PAD * 2
    Dim bh = If(PageBuffer Is Nothing, 0, PageBuffer.Height) + PAD * 2
    _HScroll.Visible = bw > ClientSize.Width
    _VScroll.Visible = bh > ClientSize.Height
    ' The visible area loses the other bar's thickness only when that bar is shown.
    Dim cw = ClientSize.Width - If(_VScroll.Visible, _VScroll.Width, 0)
    Dim ch = ClientSize.Height - If(_HScroll.Visible, _HScroll.Height, 0)
    _SetBar(_HScroll, bw, cw)
    _SetBar(_VScroll, bh, ch)
    ' A hidden bar means no scroll on that axis.
    _ScrollX = If(_HScroll.Visible, _HScroll.Value, 0)
    _ScrollY = If(_VScroll.Visible, _VScroll.Value, 0)
  End Sub

  Private Sub _SetBar(bar As ScrollBar, total As Integer, visible As Integer)
    visible = Math.Max(1, visible)
    bar.Minimum = 0
    bar.Maximum = Math.Max(0, total)
    bar.LargeChange = visible
    bar.SmallChange = 20
    ' The value is clamped to total minus visible, e.g. 1000 and 600 give at most 400, so a
    ' smaller page or larger window leaves no scroll past the page end.
    If bar.Value > Math.Max(0, total - visible) Then
      bar.Value = Math.Max(0, total - visible)
    End If
  End Sub

  Private Sub _Scrolled(sender As Object, e As EventArgs)
    _ScrollX = If(_HScroll.Visible, _HScroll.Value, 0)
    _ScrollY = If(_VScroll.Visible, _VScroll.Value, 0)
    Invalidate()
    ' Listeners learn of the scroll as well as of a redrawn buffer.
    RaiseEvent BufferUpdated()
  End Sub

  Protected Overrides Sub OnResize(e As EventArgs)
    MyBase.OnResize(e)
    If _AutoZoomFit Or _AutoZoomFitWidth Then
      _Fit()
    End If
    _UpdateScroll()
    Invalidate()
  End Sub

  ''' <summary>The wheel scrolls (with Shift across); with Ctrl it zooms.</summary>
  Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
    If (ModifierKeys And Keys.Control) = Keys.Control Then
      ' Each wheel step multiplies or divides the zoom by 1.1 within 0.1 to 8, e.g. 1.0 to 1.1 to
      ' 1.21; going through Zoom ends any fit mode.
      Zoom = Math.Max(0.1F, Math.Min(8.0F, _Zoom * If(e.Delta > 0, 1.1F, 1 / 1.1F)))
      Exit Sub
    End If
    Dim bar As ScrollBar = If((ModifierKeys And Keys.Shift) = Keys.Shift, CType(_HScroll, ScrollBar), CType(_VScroll, ScrollBar))
    If bar.Visible Then
      ' A step moves 60 pixels (three SmallChanges of 20), toward the start for a positive delta,
      ' clamped to the range the bar can show.
      Dim v = bar.Value - Math.Sign(e.Delta) * bar.SmallChange * 3
      bar.Value = Math.Max(bar.Minimum, Math.Min(Math.Max(0, bar.Maximum - bar.LargeChange), v))
    End If
  End Sub
#End Region

#Region "layout"
  ''' <summary>
  ''' Lays the report out again from its design: paper, margins, groups and contents.
  ''' </summary>
  Public Sub UpdateReport()
    ' The lists are emptied even without a design, so no stale layouts stay behind.
    Contents.Clear()
    Groups.Clear()
    If Controller Is Nothing OrElse Controller.Env.ReportDesign Is Nothing Then
      Exit Sub
    End If
    Dim rd = Controller.Env.ReportDesign
    Dim pd = rd.PaperDesign
    Dim ps = pd.GetPageSize()
    PageWidth = ps.Width
    PageHeight = ps.Height
    Dim cr = pd.GetContentRegion()
    ' Right and bottom are kept no smaller than left and top, so crossed margins give an empty
    ' area instead of a negative size.
    Printable = RectangleF.FromLTRB(cr.Left, cr.Top, Math.Max(cr.Left, cr.Right), Math.Max(cr.Top, cr.Bottom))
    ' The report's group is laid out at depth 0 into the printable area and recorded.
    _LayoutGroup(rd.GroupDesign, Printable, 0, True)
    If _AutoZoomFit Or _AutoZoomFitWidth Then
      _Fit()
    End If
  End Sub

  Private Shared Function _Num(v As Object) As Single
    ' Missing or non-numeric values count as 0.
    If v Is Nothing OrElse Not IsNumeric(v) Then
      Return 0
    End If
    Return CSng(v)
  End Function

  Private Function _VisibleContents(gd As GroupDesign) As List(Of ContentDesign)
    Dim ret As New List(Of ContentDesign)
    ' When the environment maps this group to an alternative content, only that content is laid
    ' out, in place of all the group's contents.
    Dim map = Controller.Env.AlternativeContentMap
    If map IsNot Nothing AndAlso map.ContainsKey(gd) Then
      ret.Add(map(gd))
    Else
      For Each cd As ContentDesign In gd.ContentDesigns
        ret.Add(cd)
      Next
    End If
    Return ret
  End Function

  ''' <summary>
  ''' Stacks the group's contents from the top of rect and returns the height they take. With
  ''' record False only the height is measured.
  ''' </summary>
  Private Function _LayoutGroup(gd As GroupDesign, rect As RectangleF, depth As Integer, record As Boolean) As Single
    If record Then
      Groups.Add(New GroupLayout(gd, rect))
    End If
    Dim y = rect.Top
    For Each cd In _VisibleContents(gd)
      ' Each content is measured against the space left below the ones before it, and 0 once y has
      ' passed the bottom.
      Dim h = _ContentHeight(cd, Math.Max(0, rect.Bottom - y), depth)
      Dim r = New RectangleF(rect.Left, y, rect.Width, h)
      If record Then
        Contents.Add(New ContentLayout(cd, r, depth))
        If cd.GroupDesign IsNot Nothing Then
          ' The sub-group is laid out inside its holding content's rect, one level deeper.
          _LayoutGroup(cd.GroupDesign, r, depth + 1, True)
        End If
      End If
      y += h
    Next
    ' The sum of the heights, e.g. contents of 20 and 30 starting at top 10 end at y 60 and give
    ' 50.
    Return y - rect.Top
  End Function

  ''' <summary>
  ''' The engine's height (size.initial, or with rev_initial what is left minus initial; without a
  ''' size the lowest element); a holder of a sub-group is at least as high as its contents.
  ''' </summary>
  Private Function _ContentHeight(cd As ContentDesign, remaining As Single, depth As Integer) As Single
    If cd.HasSize Then
      ' A content with a size takes the engine's height for the space left.
      Return cd.GetHeight(0, remaining)
    End If
    If cd.GroupDesign IsNot Nothing Then
      ' The sub-group is measured with record False, so nothing is added to the lists; e.g. own
      ' height 0, sub-group 120 and 100 left gives Min(100, 120), so 100.
      Return Math.Max(cd.GetHeight(0, remaining), Math.Min(remaining, _LayoutGroup(cd.GroupDesign, New RectangleF(0, 0, 0, remaining), depth + 1, False)))
    End If
    Dim h = cd.GetHeight(0, remaining)
    If h <= 0 Then
      ' An empty content without a size is shown over the space left, so it can be selected.
      Return remaining
    End If
    Return h
  End Function

  Public Function FindLayout(cd As ContentDesign) As ContentLayout
    For Each cl In Contents
      If cl.ContentDesign Is cd Then
        Return cl
      End If
    Next
    Return Nothing
  End Function

  Public Function FindGroupLayout(gd As GroupDesign) As GroupLayout
    For Each gl In Groups
      If gl.GroupDesign Is gd Then
        Return gl
      End If
    Next
    Return Nothing
  End Function

  ''' <summary>
  ''' An element's rectangle on the page. Each of x1, y1, x2, y2 counts from the content's
  ''' left/top edge, or from its right/bottom edge when rev_ is set.
  ''' </summary>
  Public Shared Function ElementRect(content As RectangleF, desc As Hashtable) As RectangleF
    Dim l = TryCast(desc("layout"), Hashtable)
    If l Is Nothing Then
      ' Without a layout the element fills its content.
      Return content
    End If
    Dim x1 = Coord(l, "x1", content.Left, content.Right)
    Dim y1 = Coord(l, "y1", content.Top, content.Bottom)
    Dim x2 = Coord(l, "x2", content.Left, content.Right)
    Dim y2 = Coord(l, "y2", content.Top, content.Bottom)
    ' Normalised so swapped corners still give a positive width and height.
    Return RectangleF.FromLTRB(Math.Min(x1, x2), Math.Min(y1, y2), Math.Max(x1, x2), Math.Max(y1, y2))
  End Function

  Public Shared Function Coord(layout As Hashtable, key As String, low As Single, high As Single) As Single
    Dim v = _Num(layout(key))
    If layout("rev_" & key) IsNot Nothing AndAlso CBool(layout("rev_" & key)) Then
      ' Example: content from 0 to 100 with x1 = 10 gives 10, or 90 when rev_x1 is set.
      Return high - v
    End If
    Return low + v
  End Function

  ''' <summary>
  ''' The layout value that puts key at the page position pos, keeping its rev_ flag.
  ''' </summary>
  Public Shared Sub SetCoord(layout As Hashtable, key As String, low As Single, high As Single, pos As Single)
    If layout("rev_" & key) IsNot Nothing AndAlso CBool(layout("rev_" & key)) Then
      ' The inverse of Coord, rounded to three decimals, e.g. right edge 100, pos 87.12345 and rev
      ' set store 12.123.
      layout(key) = CSng(Math.Round(high - pos, 3))
    Else
      layout(key) = CSng(Math.Round(pos - low, 3))
    End If
  End Sub

  ''' <summary>
  ''' The selected content and the contents below it, for "show only selected".
  ''' </summary>
  Private Function _IsShown(cl As ContentLayout) As Boolean
    If Not VisibleOnlySelected Then
      Return True
    End If
    Dim sel = SelectedContent()
    If sel Is Nothing Then
      Return True
    End If
    Dim cd = cl.ContentDesign
    While cd IsNot Nothing
      If cd Is sel Then
        Return True
      End If
      ' Moves up to the content holding the parent group, so a content is shown when it or any
      ' content above it is the selected one.
      cd = cd.ParentGroupDesign.ParentContentDesign
    End While
    Return False
  End Function
#End Region

#Region "buffer and painting"
  ''' <summary>
  ''' Draws the page into PageBuffer: background image, printable area, content borders with
  ''' captions, and every shown element through its GDI renderer (InDesigner).
  ''' </summary>
  Public Sub UpdateBuffer()
    If Controller Is Nothing OrElse Controller.Env.ReportDesign Is Nothing Then
      Exit Sub
    End If
    ' Lays the page out first when nothing has been laid out yet.
    If Contents.Count = 0 Then
      UpdateReport()
    End If
    Dim rd = Controller.Env.ReportDesign
    Dim s = PixelsPerUnit()
    ' Bitmap size in pixels plus one, so lines on the right and bottom edge fit, e.g. 210 mm at
    ' about 2.835 pixels per mm gives 596 + 1 = 597.
    Dim w = Math.Max(1, CInt(Math.Ceiling(PageWidth * s)) + 1)
    Dim h = Math.Max(1, CInt(Math.Ceiling(PageHeight * s)) + 1)
    ' The old bitmap is disposed only after the new one is assigned, so PageBuffer never points at
    ' a disposed bitmap.
    Dim old = PageBuffer
    PageBuffer = New Bitmap(w, h)
    If old IsNot Nothing Then
      old.Dispose()
    End If
    Using g = Graphics.FromImage(PageBuffer)
      g.Clear(Color.White)
      g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
      g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
      If BackgroundVisible AndAlso Controller.Env.BackgroundImage IsNot Nothing Then
        _DrawBackground(g)
      End If
      Using p As New Pen(Color.LightGray)
        p.DashStyle = Drawing2D.DashStyle.Dot
        ' The printable area, separators and captions are drawn in pixels by multiplying by s; the
        ' elements below are drawn after a transform instead.
        g.DrawRectangle(p, Printable.Left * s, Printable.Top * s, Printable.Width * s, Printable.Height * s)
      End Using
      Using p As New Pen(Color.FromArgb(160, 160, 200))
        p.DashStyle = Drawing2D.DashStyle.Dash
        Using f As New Font(SystemFonts.DefaultFont.FontFamily, 7)
          For Each cl In Contents
            If Not _IsShown(cl) Then
              Continue For
            End If
            Dim r = cl.Rect
            ' Only each content's bottom edge is drawn, as a dashed separator.
            g.DrawLine(p, r.Left * s, r.Bottom * s, r.Right * s, r.Bottom * s)
            Dim caption = UComponentTree.ContentCaption(cl.ContentDesign)
            ' Nested contents often share their top edge, so each level's caption sits a line lower.
            g.DrawString(caption, f, Brushes.SlateGray, r.Left * s + 1, r.Top * s + 1 + cl.Depth * f.GetHeight(g))
          Next
        End Using
      End Using
      Dim env As New RenderingEnv(g, Controller.Env.RendererSetting)
      env.InDesigner = True
      Dim state = g.Save()
      ' With only the zoom in the transform, drawing here is in points: the outline and fallback
      ' text in _RenderElement multiply scale-unit values by UnitToPoint.
      g.ScaleTransform(_Zoom, _Zoom)
      ' A pen of width 0 draws one pixel wide whatever the zoom.
      Using outline As New Pen(Color.FromArgb(200, 200, 200), 0)
        For Each cl In Contents
          If Not _IsShown(cl) Then
            Continue For
          End If
          Dim elements = TryCast(cl.ContentDesign.Desc("elements"), ArrayList)
          If elements Is Nothing Then
            Continue For
          End If
          For Each desc As Hashtable In elements
            _RenderElement(env, rd, cl, desc, outline)
          Next
        Next
      End Using
      ' Restores the unscaled state before the Graphics is disposed.
      g.Restore(state)
    End Using
    _UpdateScroll()
    RaiseEvent BufferUpdated()
  End Sub

  Private Sub _RenderElement(env As RenderingEnv, rd As ReportDesign, cl As ContentLayout, desc As Hashtable, outline As Pen)
    Dim r = ElementRect(cl.Rect, desc)
    Dim u = UnitToPoint()
    env.Graphics.DrawRectangle(outline, r.Left * u, r.Top * u, r.Width * u, r.Height * u)
    Dim type = CStr(desc("type"))
    Dim map = Controller.Env.RendererSetting.ElementRendererMap
    Try
      If type IsNot Nothing AndAlso map.ContainsKey(type) Then
        ' The renderer gets the element's region in the scale unit and a new ElementDesign around
        ' the descriptor.
        map(type).Render(env, rd, New Region(r.Left, r.Top, r.Right, r.Bottom), New ElementDesign(desc), Nothing)
      Else
        ' A type with no registered renderer shows its name at the top-left of its rectangle.
        env.Graphics.DrawString(type, SystemFonts.DefaultFont, Brushes.RoyalBlue, r.Left * u, r.Top * u)
      End If
    Catch ex As Exception
      ' A failing renderer leaves a red outline for that element instead of stopping the rest of
      ' the page.
      Using p As New Pen(Color.Red, 0)
        env.Graphics.DrawRectangle(p, r.Left * u, r.Top * u, r.Width * u, r.Height * u)
      End Using
    End Try
  End Sub

  Private Sub _DrawBackground(g As Graphics)
    Dim img = Controller.Env.BackgroundImage
    Dim bs = Controller.Env.BackgroundSetting
    Dim sc = If(bs.Scale > 0, bs.Scale, 1.0F)
    Dim cm As New Drawing.Imaging.ColorMatrix()
    ' Alpha is clamped to 0 to 255 and becomes the image's opacity, e.g. 128 gives about 0.5.
    cm.Matrix33 = Math.Max(0, Math.Min(255, bs.Alpha)) / 255.0F
    Using ia As New Drawing.Imaging.ImageAttributes()
      ia.SetColorMatrix(cm)
      ' The image is placed at X and Y and scaled by Scale (1 when not positive); position and
      ' size are multiplied only by the zoom.
      Dim dest = New Rectangle(CInt(bs.X * _Zoom), CInt(bs.Y * _Zoom), CInt(img.Width * sc * _Zoom), CInt(img.Height * sc * _Zoom))
      g.DrawImage(img, dest, 0, 0, img.Width, img.Height, GraphicsUnit.Pixel, ia)
    End Using
  End Sub

  ''' <summary>Paints the canvas again from the buffer.</summary>
  Public Sub Render()
    ' Only repaints from the existing buffer; a change to the design needs UpdateBuffer first to
    ' appear.
    Invalidate()
  End Sub

  Public Sub UpdateAppearance()
    Render()
  End Sub

  Protected Overrides Sub OnPaintBackground(e As PaintEventArgs)
    e.Graphics.Clear(BackColor)
  End Sub

  Protected Overrides Sub OnPaint(e As PaintEventArgs)
    Dim g = e.Graphics
    If PageBuffer Is Nothing OrElse Controller Is Nothing Then
      Exit Sub
    End If
    ' Scrolling moves only where the buffer is drawn, so no element is drawn again.
    g.DrawImage(PageBuffer, New RectangleF(OffsetX, OffsetY, PageBuffer.Width, PageBuffer.Height))
    Dim origin = _GuideOrigin()
    _DrawGrid(g, origin)
    Using p As New Pen(Color.DeepSkyBlue)
      p.DashStyle = Drawing2D.DashStyle.DashDot
      If AuxX <> 0 Then
        ' Guide lines span the whole page at their distance from the guide origin.
        Dim x = ToDisplayX2(origin.X + AuxX)
        g.DrawLine(p, x, OffsetY, x, ToDisplayY2(PageHeight))
      End If
      If AuxY <> 0 Then
        Dim y = ToDisplayY2(origin.Y + AuxY)
        g.DrawLine(p, OffsetX, y, ToDisplayX2(PageWidth), y)
      End If
    End Using
    If ComponentDesigner IsNot Nothing Then
      ' The current designer paints last, so the selection sits on top of grid and guides.
      ComponentDesigner.Render(g)
    End If
  End Sub

  ''' <summary>Guide lines and grid count from the selected content's top-left, else the printable area's.</summary>
  Private Function _GuideOrigin() As PointF
    Dim cd = SelectedContent()
    If cd IsNot Nothing Then
      Dim cl = FindLayout(cd)
      If cl IsNot Nothing Then
        Return cl.Rect.Location
      End If
    End If
    Return Printable.Location
  End Function

  ''' <summary>Grid dots inside the selected content, only where they are at least 8 pixels apart.</summary>
  Private Sub _DrawGrid(g As Graphics, origin As PointF)
    Dim cd = SelectedContent()
    If cd Is Nothing OrElse GridX <= 0 OrElse GridY <= 0 Then
      Exit Sub
    End If
    Dim cl = FindLayout(cd)
    If cl Is Nothing Then
      Exit Sub
    End If
    Dim s = PixelsPerUnit()
    ' Example: a 1 mm grid at zoom 1 is about 2.8 pixels, so dots appear only from a zoom of about
    ' 2.82.
    If GridX * s < 8 OrElse GridY * s < 8 Then
      Exit Sub
    End If
    Dim r = cl.Rect
    Dim y = origin.Y
    ' Dots run from the content's top-left, the origin here, right and down to its right and
    ' bottom edges.
    While y <= r.Bottom
      Dim x = origin.X
      While x <= r.Right
        g.FillRectangle(Brushes.Gray, ToDisplayX2(x), ToDisplayY2(y), 1, 1)
        x += GridX
      End While
      y += GridY
    End While
  End Sub
#End Region

#Region "selection"
  Public Sub SelectReport()
    ComponentDesigner = New ReportDesigner(Me)
    _SelectionChanged()
  End Sub

  Public Sub SelectGroup(groupDesign As GroupDesign)
    ComponentDesigner = New GroupDesigner(Me, groupDesign)
    _SelectionChanged()
  End Sub

  Public Sub SelectContent(contentDesign As ContentDesign)
    ' The content's designer is kept when already current; clearing its element designer leaves
    ' the content alone selected.
    _ContentDesigner(contentDesign).ElementDesigner = Nothing
    _SelectionChanged()
  End Sub

  Public Sub SelectElement(contentDesign As ContentDesign, elementDesc As Hashtable)
    Dim cd = _ContentDesigner(contentDesign)
    If elementDesc Is Nothing Then
      cd.ElementDesigner = Nothing
    Else
      cd.ElementDesigner = New ElementDesigner(cd, elementDesc)
      ' Only a single element is marked in the tree; SelectElements does not call the tree.
      If Controller IsNot Nothing AndAlso Controller.ComponentTree IsNot Nothing Then
        Controller.ComponentTree.SelectElement(contentDesign, elementDesc)
      End If
    End If
    _SelectionChanged()
  End Sub

  Public Sub SelectElements(contentDesign As ContentDesign, elementDescs As List(Of Hashtable))
    Dim cd = _ContentDesigner(contentDesign)
    cd.ElementDesigner = New ElementsDesigner(cd, elementDescs)
    _SelectionChanged()
  End Sub

  Private Function _ContentDesigner(contentDesign As ContentDesign) As ContentDesigner
    Dim cur = TryCast(ComponentDesigner, ContentDesigner)
    ' The same content keeps its designer, so changes of element selection within it do not create
    ' a new one.
    If cur IsNot Nothing AndAlso cur.ContentDesign() Is contentDesign Then
      Return cur
    End If
    Dim ret = New ContentDesigner(Me, contentDesign)
    ComponentDesigner = ret
    ' A content missing from the current layout, such as an alternative chosen elsewhere, forces a
    ' new layout and drawing so it can be shown.
    If Contents.Count > 0 AndAlso FindLayout(contentDesign) Is Nothing Then
      ' An alternative content chosen in the tree takes the place of the one shown.
      UpdateReport()
      UpdateBuffer()
    End If
    Return ret
  End Function

  Private _LastShownContent As ContentDesign = Nothing
  Private Sub _SelectionChanged()
    ' Any drag in progress is dropped when the selection changes.
    ActiveCommand = Nothing
    ' In show-only-selected mode the buffer holds only the shown contents, so it is drawn again
    ' when the selected content changes.
    If VisibleOnlySelected AndAlso SelectedContent() IsNot _LastShownContent Then
      UpdateBuffer()
    End If
    _LastShownContent = SelectedContent()
    Render()
    If Controller IsNot Nothing AndAlso Controller.FmDesigner IsNot Nothing Then
      Controller.FmDesigner.UpdateInfo()
      Controller.FmDesigner.UpdateEditMenu()
    End If
  End Sub

  Public Function SelectedContent() As ContentDesign
    If ComponentDesigner Is Nothing Then
      Return Nothing
    End If
    Return ComponentDesigner.ContentDesign()
  End Function

  ''' <summary>The element descriptors selected now, or Nothing.</summary>
  Public ReadOnly Property SelectedElements As List(Of Hashtable)
    Get
      Dim cd = TryCast(ComponentDesigner, ContentDesigner)
      If cd Is Nothing Then
        Return Nothing
      End If
      If TypeOf cd.ElementDesigner Is ElementDesigner Then
        ' A new list every time, so callers such as _SelectAt can change it without changing the
        ' designer's selection.
        Return New List(Of Hashtable) From {DirectCast(cd.ElementDesigner, ElementDesigner).ElementDesc}
      ElseIf TypeOf cd.ElementDesigner Is ElementsDesigner Then
        Return New List(Of Hashtable)(DirectCast(cd.ElementDesigner, ElementsDesigner).ElementDescs)
      End If
      Return Nothing
    End Get
  End Property

  Public ReadOnly Property Editing As Boolean
    Get
      Return ActiveCommand IsNot Nothing
    End Get
  End Property

  ''' <summary>
  ''' Contents under the point, deepest first. With SelectContentFix only the selected content
  ''' counts.
  ''' </summary>
  Public Function HitContents(p As PointF) As List(Of ContentLayout)
    Dim ret As New List(Of ContentLayout)
    Dim fixedCd = If(SelectContentFix, SelectedContent(), Nothing)
    For Each cl In Contents
      If fixedCd IsNot Nothing AndAlso cl.ContentDesign IsNot fixedCd Then
        Continue For
      End If
      If Not _IsShown(cl) Then
        Continue For
      End If
      ' With the fix set, the selected content counts wherever the point is.
      If cl.Rect.Contains(p) OrElse (fixedCd IsNot Nothing) Then
        ret.Add(cl)
      End If
    Next
    ' Deepest first; List.Sort is not stable, so contents of equal depth may change order.
    ret.Sort(Function(a, b) b.Depth.CompareTo(a.Depth))
    Return ret
  End Function

  ''' <summary>
  ''' The topmost element of the content under the point; background elements are skipped when
  ''' BgNotSelectable is set.
  ''' </summary>
  Public Function HitElement(cl As ContentLayout, p As PointF) As Hashtable
    Dim elements = TryCast(cl.ContentDesign.Desc("elements"), ArrayList)
    If elements Is Nothing Then
      Return Nothing
    End If
    ' Three pixels of tolerance in the scale unit, e.g. about 1.06 at 2.835 pixels per unit.
    Dim tol = 3 / PixelsPerUnit()
    ' Scanned from last to first, matching the drawing order in which later elements lie on top.
    For i = elements.Count - 1 To 0 Step -1
      Dim desc = TryCast(elements(i), Hashtable)
      If desc Is Nothing Then
        Continue For
      End If
      If BgNotSelectable AndAlso desc("background") IsNot Nothing AndAlso CBool(desc("background")) Then
        Continue For
      End If
      Dim r = ElementRect(cl.Rect, desc)
      r.Inflate(tol, tol)
      If r.Contains(p) Then
        Return desc
      End If
    Next
    Return Nothing
  End Function

  ''' <summary>
  ''' Selects what is under the point: an element (Ctrl adds or removes it from the selection of
  ''' the same content), else the deepest content, else the report.
  ''' </summary>
  Private Sub _SelectAt(e As DesignerMouseEventArgs)
    Dim hits = HitContents(e.Pos)
    For Each cl In hits
      Dim el = HitElement(cl, e.Pos)
      If el IsNot Nothing Then
        Dim current = SelectedElements
        ' Within the selected content, Ctrl adds or removes the element; a click without Ctrl on
        ' an element already selected keeps the selection as it is.
        If current IsNot Nothing AndAlso SelectedContent() Is cl.ContentDesign Then
          If e.Control Then
            If current.Contains(el) Then
              current.Remove(el)
            Else
              current.Add(el)
            End If
            Controller.SelectElements(cl.ContentDesign, current)
            Exit Sub
          ElseIf current.Contains(el) Then
            Exit Sub
          End If
        End If
        Controller.SelectElement(cl.ContentDesign, el)
        Exit Sub
      End If
    Next
    If hits.Count > 0 Then
      ' Selects the content only when it is not the selected one or elements are selected, so a
      ' click on an empty part clears the element selection.
      If SelectedContent() IsNot hits(0).ContentDesign OrElse SelectedElements IsNot Nothing Then
        Controller.SelectContent(hits(0).ContentDesign)
      End If
    ElseIf Not SelectContentFix Then
      Controller.SelectReport()
    End If
  End Sub
#End Region

#Region "mouse and keys"
  Private Function _Args(e As MouseEventArgs) As DesignerMouseEventArgs
    ' The mouse arguments carry the page position in the scale unit and the modifier keys.
    Return New DesignerMouseEventArgs(e, ToPage(e.Location), ModifierKeys)
  End Function

  Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
    MyBase.OnMouseDown(e)
    ' Takes focus so the following keys reach this canvas.
    Focus()
    If Controller Is Nothing OrElse Controller.Env.ReportDesign Is Nothing Then
      Exit Sub
    End If
    ' Any edit in progress is ended before the click is handled.
    Controller.LeaveEdit()
    Dim de = _Args(e)
    If ComponentDesigner IsNot Nothing AndAlso e.Button = MouseButtons.Left Then
      ' The current designer gets the first chance; if it marks the event handled, the selection
      ' does not change.
      ComponentDesigner.MouseDownPre(de)
      If de.Handled Then
        Render()
        Exit Sub
      End If
    End If
    ' Selecting may replace ComponentDesigner, so MouseDown goes to the designer of the new
    ' selection.
    _SelectAt(de)
    If ComponentDesigner IsNot Nothing Then
      If e.Button = MouseButtons.Left Then
        ComponentDesigner.MouseDown(de)
      ElseIf e.Button = MouseButtons.Right Then
        _ShowMenu(e.Location)
      End If
    End If
    Render()
  End Sub

  Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
    MyBase.OnMouseMove(e)
    If ComponentDesigner IsNot Nothing AndAlso Controller IsNot Nothing Then
      ComponentDesigner.MouseMove(_Args(e))
      ' Repaints and updates the info only while a drag is active.
      If ActiveCommand IsNot Nothing Then
        Render()
        Controller.FmDesigner.UpdateInfo()
      End If
    End If
  End Sub

  Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
    MyBase.OnMouseUp(e)
    If ComponentDesigner IsNot Nothing AndAlso Controller IsNot Nothing Then
      ComponentDesigner.MouseUp(_Args(e))
      ' The drag always ends with the button release.
      ActiveCommand = Nothing
      Render()
    End If
  End Sub

  Protected Overrides Sub OnMouseDoubleClick(e As MouseEventArgs)
    MyBase.OnMouseDoubleClick(e)
    If ComponentDesigner IsNot Nothing AndAlso Controller IsNot Nothing Then
      ComponentDesigner.MouseDoubleClick(_Args(e))
    End If
  End Sub

  Protected Overrides Function IsInputKey(keyData As Keys) As Boolean
    Select Case keyData And Keys.KeyCode
      ' Arrow keys count as input so they reach OnKeyDown instead of moving focus.
      Case Keys.Left, Keys.Right, Keys.Up, Keys.Down
        Return True
    End Select
    Return MyBase.IsInputKey(keyData)
  End Function

  Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
    MyBase.OnKeyDown(e)
    ' A set, so key repeats add nothing.
    _KeyState.Add(e.KeyCode)
    If ComponentDesigner IsNot Nothing AndAlso Controller IsNot Nothing Then
      ComponentDesigner.KeyDown(e)
    End If
  End Sub

  Protected Overrides Sub OnKeyUp(e As KeyEventArgs)
    MyBase.OnKeyUp(e)
    _KeyState.Remove(e.KeyCode)
    If ComponentDesigner IsNot Nothing AndAlso Controller IsNot Nothing Then
      ComponentDesigner.KeyUp(e)
    End If
  End Sub

  ''' <summary>Forgets keys held down, whose release went to another window.</summary>
  Public Sub ResetKeyState()
    _KeyState.Clear()
  End Sub

  Public Function KeyHeld(key As Keys) As Boolean
    Return _KeyState.Contains(key)
  End Function

  Protected Overrides Sub OnGotFocus(e As EventArgs)
    MyBase.OnGotFocus(e)
    Render()
  End Sub

  Protected Overrides Sub OnLostFocus(e As EventArgs)
    MyBase.OnLostFocus(e)
    Render()
  End Sub

  Private Sub _ShowMenu(location As Point)
    _Menu.Items.Clear()
    ' A content designer builds its own menu, which covers element selections; the report and
    ' groups offer only comment editing.
    Dim cd = TryCast(ComponentDesigner, ContentDesigner)
    If cd IsNot Nothing Then
      cd.CreateMenu(_Menu)
    ElseIf TypeOf ComponentDesigner Is ReportDesigner Then
      _Menu.Items.Add("コメントの編集", Nothing, Sub() Controller.EditComment(Controller.Env.ReportDesign))
    ElseIf TypeOf ComponentDesigner Is GroupDesigner Then
      Dim gd = DirectCast(ComponentDesigner, GroupDesigner).GroupDesign
      _Menu.Items.Add("コメントの編集", Nothing, Sub() Controller.EditComment(gd))
    End If
    If _Menu.Items.Count > 0 Then
      _Menu.Show(Me, location)
    End If
  End Sub
#End Region

End Class
