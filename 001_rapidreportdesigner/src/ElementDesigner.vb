Imports jp.co.teltarix.report.component

''' <summary>
''' The designer of one selected element: eight resize handles, moving by drag or by the arrow
''' keys (Shift+arrows resize), Delete, copy and cut. Nothing moves while ElementLock is set.
''' </summary>
Public Class ElementDesigner
  Implements IElementDesigner

  ''' <summary>
  ''' The content this element sits in; every rectangle is read through it and every move, resize,
  ''' copy and removal is applied through it, so ElementDesc is never written here directly.
  ''' </summary>
  Public ContentDesigner As ContentDesigner
  Public ElementDesc As Hashtable
  ''' <summary>
  ''' The drag in progress (a move or a resize), set on mouse down and cleared on mouse up; while it
  ''' is set, mouse moves, rendering, edit info and help info go to it.
  ''' </summary>
  Public Command As IElementCommand = Nothing

  Public Sub New(contentDesigner As ContentDesigner, elementDesc As Hashtable)
    Me.ContentDesigner = contentDesigner
    Me.ElementDesc = elementDesc
  End Sub

  Public ReadOnly Property Designer As UDesigner
    Get
      Return ContentDesigner.Designer
    End Get
  End Property

  ''' <summary>
  ''' In content units, not pixels; GetHandles and Render convert it with ToDisplayRect before
  ''' drawing or hit testing.
  ''' </summary>
  Public Function Rect() As RectangleF
    Return ContentDesigner.ElementRect(ElementDesc)
  End Function

  ''' <summary>
  ''' The handle centres in control pixels: 0 top-left, then clockwise to 7 left.
  ''' </summary>
  Public Function GetHandles() As PointF()
    ' Example: a display rectangle at (10, 20) sized 100 x 40 gives centres (10,20), (60,20),
    ' (110,20), (110,40), (110,60), (60,60), (10,60), (10,40).
    Dim r = Designer.ToDisplayRect(Rect())
    Dim cx = r.Left + r.Width / 2
    Dim cy = r.Top + r.Height / 2
    Return {New PointF(r.Left, r.Top), New PointF(cx, r.Top), New PointF(r.Right, r.Top), New PointF(r.Right, cy),
            New PointF(r.Right, r.Bottom), New PointF(cx, r.Bottom), New PointF(r.Left, r.Bottom), New PointF(r.Left, cy)}
  End Function

  ''' <summary>
  ''' Returns the index of the handle under location, or -1 when none is hit.
  ''' </summary>
  Public Function HitHandle(location As Point) As Integer
    Dim hs = GetHandles()
    For i = 0 To hs.Length - 1
      ' The test uses control pixels (e.Location), so the grab area is a square of half-size
      ' GRIP+1 at any zoom; the first index that matches wins, so on a very small element where
      ' handles overlap, the lower index is chosen.
      If Math.Abs(location.X - hs(i).X) <= UDesigner.GRIP + 1 AndAlso Math.Abs(location.Y - hs(i).Y) <= UDesigner.GRIP + 1 Then
        Return i
      End If
    Next
    Return -1
  End Function

  Public Sub Copy()
    ContentDesigner.CopyElements(New List(Of Hashtable) From {ElementDesc})
  End Sub

  Public Sub Cut()
    ' Copies first, while the element is still in the design, then removes it.
    Copy()
    ContentDesigner.RemoveElements(New List(Of Hashtable) From {ElementDesc})
  End Sub

  Public Sub Render(g As Graphics) Implements IElementDesigner.Render
    Dim r = Rectangle.Round(Designer.ToDisplayRect(Rect()))
    Using p As New Pen(If(Designer.Focused, Color.Blue, Color.CornflowerBlue))
      g.DrawRectangle(p, r)
    End Using
    ' Gray handles show that ElementLock is set and that dragging them will do nothing.
    Dim fill = If(Designer.ElementLock, Brushes.Gray, Brushes.White)
    For Each h In GetHandles()
      Dim hr = New Rectangle(CInt(h.X) - UDesigner.GRIP, CInt(h.Y) - UDesigner.GRIP, UDesigner.GRIP * 2, UDesigner.GRIP * 2)
      g.FillRectangle(fill, hr)
      g.DrawRectangle(Pens.Blue, hr)
    Next
    ' Drawn last, so the dashed preview of a drag lies on top of the frame and handles.
    If Command IsNot Nothing Then
      Command.Render(g)
    End If
  End Sub

  ''' <summary>
  ''' Handles are tested before the body, so a press on a handle starts a resize rather than a move;
  ''' when a handle is hit the event is marked handled.
  ''' </summary>
  Public Sub MouseDownPre(e As DesignerMouseEventArgs) Implements IElementDesigner.MouseDownPre
    If Designer.ElementLock Then
      Exit Sub
    End If
    Dim h = HitHandle(e.Location)
    If h >= 0 Then
      Command = New ElementResizeCommand(Me, h)
      Designer.ActiveCommand = Command
      e.Handled = True
    End If
  End Sub

  Public Sub MouseDown(e As DesignerMouseEventArgs) Implements IElementDesigner.MouseDown
    If Designer.ElementLock Then
      Exit Sub
    End If
    Dim r = Rect()
    ' A 3-pixel margin turned into content units; at 2 pixels per unit the rectangle grows by 1.5
    ' units on each side.
    Dim tol = 3 / Designer.PixelsPerUnit()
    r.Inflate(tol, tol)
    If r.Contains(e.Pos) Then
      ' A move command starts on any press inside the body; ElementMoveCommand commits nothing
      ' until the mouse has gone 3 pixels.
      Command = New ElementMoveCommand(ContentDesigner, New List(Of Hashtable) From {ElementDesc}, e)
      Designer.ActiveCommand = Command
    End If
  End Sub

  Public Sub MouseMove(e As DesignerMouseEventArgs) Implements IElementDesigner.MouseMove
    If Command IsNot Nothing Then
      Command.MouseMove(e)
    ElseIf Not Designer.ElementLock Then
      ' With no drag in progress, the cursor shows the handle under the mouse: corners 0 and 4
      ' diagonal one way, 2 and 6 the other, 1 and 5 vertical, 3 and 7 horizontal.
      Select Case HitHandle(e.Location)
        Case 0, 4
          Designer.Cursor = Cursors.SizeNWSE
        Case 2, 6
          Designer.Cursor = Cursors.SizeNESW
        Case 1, 5
          Designer.Cursor = Cursors.SizeNS
        Case 3, 7
          Designer.Cursor = Cursors.SizeWE
        Case Else
          Designer.Cursor = Cursors.Default
      End Select
    End If
  End Sub

  Public Sub MouseUp(e As DesignerMouseEventArgs) Implements IElementDesigner.MouseUp
    If Command IsNot Nothing Then
      ' The command is detached and ActiveCommand cleared before it commits, so the designer holds
      ' no command afterwards even if the commit throws.
      Dim c = Command
      Command = Nothing
      Designer.ActiveCommand = Nothing
      c.MouseUp(e)
    End If
  End Sub

  Public Sub MouseDoubleClick(e As DesignerMouseEventArgs) Implements IElementDesigner.MouseDoubleClick
  End Sub

  Public Sub KeyDown(e As KeyEventArgs) Implements IElementDesigner.KeyDown
    ElementKeys(ContentDesigner, New List(Of Hashtable) From {ElementDesc}, e)
  End Sub

  ''' <summary>
  ''' Arrow keys move by one grid step (Shift+arrows resize a single element), Delete removes.
  ''' </summary>
  Public Shared Sub ElementKeys(owner As ContentDesigner, descs As List(Of Hashtable), e As KeyEventArgs)
    Dim d = owner.Designer
    ' One grid step when the grid is set, else one content unit.
    Dim sx = If(d.GridX > 0, d.GridX, 1)
    Dim sy = If(d.GridY > 0, d.GridY, 1)
    Dim dx As Single = 0, dy As Single = 0
    Select Case e.KeyCode
      Case Keys.Left
        dx = -sx
      Case Keys.Right
        dx = sx
      Case Keys.Up
        dy = -sy
      Case Keys.Down
        dy = sy
      Case Keys.Delete
        owner.RemoveElements(descs)
        e.Handled = True
        Exit Sub
      ' Keys other than arrows and Delete are left unhandled so they can reach other handlers.
      Case Else
        Exit Sub
    End Select
    e.Handled = True
    ' Shift resizes only a single element; with several selected, Shift+arrows move them. The
    ' top-left stays put and size never goes below 0: width 5 with grid 10 and Shift+Left gives
    ' width 0.
    If e.Shift AndAlso descs.Count = 1 Then
      Dim r = owner.ElementRect(descs(0))
      owner.ResizeElement(descs(0), New RectangleF(r.Left, r.Top, Math.Max(0, r.Width + dx), Math.Max(0, r.Height + dy)))
    Else
      owner.MoveElements(descs, dx, dy)
    End If
  End Sub

  Public Sub KeyUp(e As KeyEventArgs) Implements IElementDesigner.KeyUp
  End Sub

  Public Sub CreateMenu(menu As ContextMenuStrip, element As Hashtable) Implements IElementDesigner.CreateMenu
    ' Copy, cut and delete, each acting on this designer's element.
    menu.Items.Add("コピー", Nothing, Sub() Copy())
    menu.Items.Add("切り取り", Nothing, Sub() Cut())
    menu.Items.Add("削除", Nothing, Sub() ContentDesigner.RemoveElements(New List(Of Hashtable) From {ElementDesc}))
  End Sub

  Public Function GetEditInfo() As String Implements IElementDesigner.GetEditInfo
    If Command IsNot Nothing Then
      ' While dragging, the command's live offset or size replaces the static position.
      Return Command.GetEditInfo()
    End If
    Return ElementInfo(ContentDesigner, ElementDesc)
  End Function

  ''' <summary>"type caption  (left, top) width x height" relative to the content.</summary>
  Public Shared Function ElementInfo(owner As ContentDesigner, desc As Hashtable) As String
    ' Position is measured from the content's top-left and rounded to 2 places: an element at
    ' (35.456, 20) in content at (10, 10) reads "(25.46, 10)".
    Dim c = owner.Rect()
    Dim r = owner.ElementRect(desc)
    Return UComponentTree.ElementCaption(desc) & "  (" & Math.Round(r.Left - c.Left, 2) & ", " & Math.Round(r.Top - c.Top, 2) & ")  " &
      Math.Round(r.Width, 2) & " x " & Math.Round(r.Height, 2)
  End Function

  Public Function GetHelpInfo() As String Implements IElementDesigner.GetHelpInfo
    ' Order of precedence: the running command, then the lock message, then the general usage
    ' text.
    If Command IsNot Nothing Then
      Return Command.GetHelpInfo()
    End If
    If Designer.ElementLock Then
      Return "要素ロック中です"
    End If
    Return "ドラッグで移動、ハンドルで大きさ変更、矢印キーで移動、Shift+矢印で大きさ変更、Ctrl+クリックで複数選択"
  End Function

  Public Function AltMenuDisabled() As Boolean Implements IElementDesigner.AltMenuDisabled
    Return False
  End Function
End Class

''' <summary>
''' Moving elements with the mouse: the offset follows the grid, and is committed on release if
''' the mouse went at least 3 pixels.
''' </summary>
Public Class ElementMoveCommand
  Implements IElementCommand

  Private _Owner As ContentDesigner
  Private _Descs As List(Of Hashtable)
  ''' <summary>
  ''' _Start is in content units for the offset; _StartLocation is in pixels for the 3-pixel
  ''' threshold, which therefore does not change with zoom.
  ''' </summary>
  Private _Start As PointF
  Private _StartLocation As Point
  Private _Moved As Boolean = False
  Public DX As Single = 0
  Public DY As Single = 0

  Public Sub New(owner As ContentDesigner, descs As List(Of Hashtable), e As DesignerMouseEventArgs)
    _Owner = owner
    _Descs = descs
    _Start = e.Pos
    _StartLocation = e.Location
  End Sub

  Public Sub Render(g As Graphics) Implements IElementCommand.Render
    ' Nothing is drawn until the threshold is passed, so a plain click shows no outline.
    If Not _Moved Then
      Exit Sub
    End If
    Using p As New Pen(Color.Black)
      p.DashStyle = Drawing2D.DashStyle.Dash
      For Each d In _Descs
        Dim r = _Owner.ElementRect(d)
        r.Offset(DX, DY)
        g.DrawRectangle(p, Rectangle.Round(_Owner.Designer.ToDisplayRect(r)))
      Next
    End Using
  End Sub

  Public Sub MouseMove(e As DesignerMouseEventArgs) Implements IElementCommand.MouseMove
    ' Once set, _Moved stays True even if the mouse returns within 3 pixels of the start.
    If Math.Abs(e.Location.X - _StartLocation.X) >= 3 OrElse Math.Abs(e.Location.Y - _StartLocation.Y) >= 3 Then
      _Moved = True
    End If
    If _Moved Then
      ' The offset is snapped from the total travel since the press, not added step by step, so
      ' rounding never builds up.
      DX = _Owner.Designer.SnapX(e.X - _Start.X)
      DY = _Owner.Designer.SnapY(e.Y - _Start.Y)
    End If
  End Sub

  Public Sub MouseUp(e As DesignerMouseEventArgs) Implements IElementCommand.MouseUp
    ' The release point is run through MouseMove so the final position counts; a click that never
    ' passed 3 pixels moves nothing.
    MouseMove(e)
    If _Moved Then
      _Owner.MoveElements(_Descs, DX, DY)
    End If
  End Sub

  Public Function GetEditInfo() As String Implements IElementCommand.GetEditInfo
    Return "移動 " & Math.Round(DX, 2) & ", " & Math.Round(DY, 2)
  End Function

  Public Function GetHelpInfo() As String Implements IElementCommand.GetHelpInfo
    Return "離すと移動します"
  End Function
End Class

''' <summary>
''' Resizing one element by a handle; the moved edges follow the grid counted from the content's
''' top-left.
''' </summary>
Public Class ElementResizeCommand
  Implements IElementCommand

  Private _Owner As ElementDesigner
  Private _Handle As Integer
  Private _Original As RectangleF
  Public NewRect As RectangleF

  Public Sub New(owner As ElementDesigner, handle As Integer)
    _Owner = owner
    _Handle = handle
    ' Every MouseMove recomputes from this original rectangle, not from the last NewRect.
    _Original = owner.Rect()
    NewRect = _Original
  End Sub

  Public Sub Render(g As Graphics) Implements IElementCommand.Render
    Using p As New Pen(Color.Black)
      p.DashStyle = Drawing2D.DashStyle.Dash
      g.DrawRectangle(p, Rectangle.Round(_Owner.Designer.ToDisplayRect(NewRect)))
    End Using
  End Sub

  Public Sub MouseMove(e As DesignerMouseEventArgs) Implements IElementCommand.MouseMove
    Dim d = _Owner.Designer
    Dim c = _Owner.ContentDesigner.Rect()
    ' Snapping is counted from the content's top-left, so edges land on grid lines of the content
    ' rather than of the page.
    Dim x = c.Left + d.SnapX(e.X - c.Left)
    Dim y = c.Top + d.SnapY(e.Y - c.Top)
    Dim l = _Original.Left, t = _Original.Top, r = _Original.Right, b = _Original.Bottom
    ' Separate Select blocks because a corner handle moves two edges: handle 0 sets left and top,
    ' handle 1 only top, handle 3 only right.
    Select Case _Handle
      Case 0, 6, 7
        l = x
    End Select
    Select Case _Handle
      Case 2, 3, 4
        r = x
    End Select
    Select Case _Handle
      Case 0, 1, 2
        t = y
    End Select
    Select Case _Handle
      Case 4, 5, 6
        b = y
    End Select
    ' Min and Max let an edge be dragged past the opposite one: left 50 and right 30 gives a
    ' rectangle from 30, width 20.
    NewRect = RectangleF.FromLTRB(Math.Min(l, r), Math.Min(t, b), Math.Max(l, r), Math.Max(t, b))
  End Sub

  Public Sub MouseUp(e As DesignerMouseEventArgs) Implements IElementCommand.MouseUp
    MouseMove(e)
    ' An unchanged rectangle commits nothing.
    If NewRect <> _Original Then
      _Owner.ContentDesigner.ResizeElement(_Owner.ElementDesc, NewRect)
    End If
  End Sub

  Public Function GetEditInfo() As String Implements IElementCommand.GetEditInfo
    Return "大きさ " & Math.Round(NewRect.Width, 2) & " x " & Math.Round(NewRect.Height, 2)
  End Function

  Public Function GetHelpInfo() As String Implements IElementCommand.GetHelpInfo
    Return "離すと大きさを変更します"
  End Function
End Class
