Imports jp.co.teltarix.report
Imports jp.co.teltarix.report.component

''' <summary>
''' The component designer of a selected content. It frames the content, holds the designer of
''' the selected element(s), starts a rubber-band selection or a height drag on the content, and
''' commits element moves, resizes, deletes and pastes as ModifyContent changes.
''' </summary>
Public Class ContentDesigner
  Implements IComponentDesigner

  ''' <summary>
  ''' The owning designer. The controller, the layout lookup, the scale-to-display conversion and
  ''' the ActiveCommand slot are all reached through it.
  ''' </summary>
  Public Designer As UDesigner
  ''' <summary>
  ''' The content this designer frames. Layout finds its rectangle by it, and every commit names it
  ''' as the target.
  ''' </summary>
  Private _ContentDesign As ContentDesign
  ''' <summary>
  ''' While not Nothing, mouse and key events, info texts and the menu go to it first. The content
  ''' frame is then drawn 1 px wide instead of 2.
  ''' </summary>
  Public ElementDesigner As IElementDesigner = Nothing
  ''' <summary>
  ''' The drag in progress, either band selection or height drag. It is held both here and in
  ''' Designer.ActiveCommand, and MouseUp clears both.
  ''' </summary>
  Public Command As IContentCommand = Nothing

  Public Sub New(designer As UDesigner, contentDesign As ContentDesign)
    Me.Designer = designer
    Me._ContentDesign = contentDesign
  End Sub

  Public ReadOnly Property Controller As Controller
    Get
      Return Designer.Controller
    End Get
  End Property

  ''' <summary>
  ''' May return Nothing when the designer has no layout for this content; Rect turns that into an
  ''' empty rectangle.
  ''' </summary>
  Public Function Layout() As UDesigner.ContentLayout
    Return Designer.FindLayout(_ContentDesign)
  End Function

  Public Function Rect() As RectangleF
    Dim cl = Layout()
    If cl Is Nothing Then
      Return RectangleF.Empty
    End If
    Return cl.Rect
  End Function

  Public Function Elements() As ArrayList
    ' A missing or non-list "elements" value gives a fresh empty list that is not attached to the
    ' description. A present list is the live one, so callers copy it before changing it.
    Dim ret = TryCast(_ContentDesign.Desc("elements"), ArrayList)
    If ret Is Nothing Then
      Return New ArrayList
    End If
    Return ret
  End Function

  Public Function ElementRect(desc As Hashtable) As RectangleF
    ' The element's rectangle is worked out against the content's current rectangle, so it is in
    ' the same coordinates as mouse positions.
    Return UDesigner.ElementRect(Rect(), desc)
  End Function

  ''' <summary>The content's area relative to itself, in the scale unit.</summary>
  Public Function GetRegion() As Region
    ' The origin is 0,0, not the content's position on the page. Paste passes this to
    ' JsonToElement as the target area.
    Dim r = Rect()
    Return New Region(0, 0, r.Width, r.Height)
  End Function

#Region "changes"
  ''' <summary>
  ''' Commits a new element list; the elements at selectIndexes are selected afterwards.
  ''' </summary>
  Public Sub CommitElements(list As ArrayList, selectIndexes As IList)
    Dim value As Object = list
    ' Removing the last element commits Nothing for "elements" instead of an empty list.
    If list.Count = 0 Then
      value = Nothing
    End If
    ' The selection indexes travel with the change. RemoveElements passes Nothing here.
    Controller.Commit(New ModifyContent(_ContentDesign, New Modify("elements", value), selectIndexes))
  End Sub

  ''' <summary>
  ''' A copy of the element list in which each given element is replaced by a changed copy made
  ''' by change. Returns the indexes of the replaced elements.
  ''' </summary>
  Private Function _Replace(descs As IList(Of Hashtable), change As Action(Of Hashtable), ByRef indexes As ArrayList) As ArrayList
    ' Works on a copy so the current description's list is not changed before the commit.
    Dim ret As New ArrayList(Elements())
    indexes = New ArrayList
    For i = 0 To ret.Count - 1
      ' Contains compares Hashtables by reference, so descs must hold the very tables returned by
      ' Elements(), not copies of them.
      If descs.Contains(ret(i)) Then
        ' The element is cloned so the table still held by the current description is left
        ' unchanged.
        Dim d = DirectCast(DesignerUtil.CloneDesc(ret(i)), Hashtable)
        ' A missing layout becomes an empty table, so change can always write coordinates into it.
        If Not TypeOf d("layout") Is Hashtable Then
          d("layout") = New Hashtable
        End If
        change(d)
        ret(i) = d
        ' Order is kept in the copy, so these positions point at the changed elements in the
        ' committed list.
        indexes.Add(i)
      End If
    Next
    Return ret
  End Function

  Public Sub MoveElements(descs As IList(Of Hashtable), dx As Single, dy As Single)
    ' A locked designer refuses every move. A zero move commits nothing, so no empty change is
    ' recorded.
    If Designer.ElementLock OrElse (dx = 0 And dy = 0) Then
      Exit Sub
    End If
    ' The content rectangle is read once and used for every moved element.
    Dim r = Rect()
    Dim indexes As ArrayList = Nothing
    Dim replaced = _Replace(descs, Sub(d)
                                     Dim er = UDesigner.ElementRect(r, d)
                                     Dim l As Hashtable = d("layout")
                                     ' The current rectangle is shifted as a whole. For example,
                                     ' 10,10–30,20 with dx 5 and dy 0 becomes 15,10–35,20, then
                                     ' _SetRect writes it back.
                                     _SetRect(l, r, RectangleF.FromLTRB(er.Left + dx, er.Top + dy, er.Right + dx, er.Bottom + dy), er)
                                   End Sub, indexes)
    CommitElements(replaced, indexes)
  End Sub

  Public Sub ResizeElement(desc As Hashtable, newRect As RectangleF)
    If Designer.ElementLock Then
      Exit Sub
    End If
    Dim r = Rect()
    Dim indexes As ArrayList = Nothing
    ' A one-item list, so _Replace reports the element's index for reselection.
    Dim replaced = _Replace(New List(Of Hashtable) From {desc}, Sub(d)
                                                                  ' newRect must be in the same coordinates as
                                                                  ' ElementRect, since it replaces that rectangle.
                                                                  _SetRect(d("layout"), r, newRect, UDesigner.ElementRect(r, d))
                                                                End Sub, indexes)
    CommitElements(replaced, indexes)
  End Sub

  ''' <summary>
  ''' Writes a new rectangle into a layout, keeping which of x1/x2 (y1/y2) is the left (top) edge
  ''' and each key's rev_ flag.
  ''' </summary>
  Private Shared Sub _SetRect(l As Hashtable, content As RectangleF, nr As RectangleF, old As RectangleF)
    ' The four stored edges are read against the content's bounds. Only their order is used below.
    Dim ax1 = UDesigner.Coord(l, "x1", content.Left, content.Right)
    Dim ax2 = UDesigner.Coord(l, "x2", content.Left, content.Right)
    Dim ay1 = UDesigner.Coord(l, "y1", content.Top, content.Bottom)
    Dim ay2 = UDesigner.Coord(l, "y2", content.Top, content.Bottom)
    ' Ties count x1 as the left edge. If x1 is at 50 and x2 at 20, x2 receives nr.Left and x1
    ' receives nr.Right, so the stored orientation survives the move.
    Dim leftKey = If(ax1 <= ax2, "x1", "x2")
    Dim rightKey = If(ax1 <= ax2, "x2", "x1")
    Dim topKey = If(ay1 <= ay2, "y1", "y2")
    Dim bottomKey = If(ay1 <= ay2, "y2", "y1")
    ' Each edge is written back through the same content bounds it was read with.
    UDesigner.SetCoord(l, leftKey, content.Left, content.Right, nr.Left)
    UDesigner.SetCoord(l, rightKey, content.Left, content.Right, nr.Right)
    UDesigner.SetCoord(l, topKey, content.Top, content.Bottom, nr.Top)
    UDesigner.SetCoord(l, bottomKey, content.Top, content.Bottom, nr.Bottom)
  End Sub

  Public Sub RemoveElements(descs As IList(Of Hashtable))
    Dim rest As New ArrayList
    ' Kept elements stay in their original order. Matching is by reference, as in _Replace.
    For Each d In Me.Elements()
      If Not descs.Contains(d) Then
        rest.Add(d)
      End If
    Next
    CommitElements(rest, Nothing)
  End Sub

  ''' <summary>The elements as JSON text on the clipboard.</summary>
  Public Sub CopyElements(descs As IList(Of Hashtable))
    Dim arr As New ArrayList
    ' Collected in content order, not descs order. Tables not in this content are not copied.
    For Each d In Elements()
      If descs.Contains(d) Then
        arr.Add(d)
      End If
    Next
    ' Even a single element is written as a JSON array. Paste reads this text back through
    ' JsonToElement.
    Clipboard.SetText(Newtonsoft.Json.JsonConvert.SerializeObject(arr, Newtonsoft.Json.Formatting.Indented))
  End Sub

  ''' <summary>
  ''' Adds the elements on the clipboard at the end of this content and selects them.
  ''' </summary>
  Public Sub Paste()
    ' Without text on the clipboard, nothing happens.
    If Not Clipboard.ContainsText() Then
      Exit Sub
    End If
    Dim result = DesignerUtil.JsonToElement(Clipboard.GetText(), GetRegion())
    ' Text that is not element JSON is ignored without any message.
    If result Is Nothing OrElse Not result.Valid Then
      Exit Sub
    End If
    ' Pasted elements go after the existing ones. For example, with 3 elements and 2 pasted,
    ' indexes are 3 and 4.
    Dim list As New ArrayList(Me.Elements())
    Dim indexes As New ArrayList
    For Each d In result.Elements
      indexes.Add(list.Count)
      list.Add(d)
    Next
    ' A valid but empty list commits nothing.
    If indexes.Count > 0 Then
      CommitElements(list, indexes)
    End If
  End Sub
#End Region

  Public Sub Render(g As Graphics) Implements IComponentDesigner.Render
    Dim r = Rect()
    ' IsEmpty is true when width or height is not positive. A content with width but zero height
    ' therefore still gets its frame drawn as a line.
    If Not r.IsEmpty OrElse r.Width > 0 Then
      ' The frame is dark blue when the designer has focus, and thicker when no element designer
      ' is active.
      Using p As New Pen(If(Designer.Focused, Color.Blue, Color.CornflowerBlue), If(ElementDesigner Is Nothing, 2, 1))
        g.DrawRectangle(p, Rectangle.Round(Designer.ToDisplayRect(r)))
      End Using
    End If
    ' Drawn after the frame, and the command after that, so a selection band or height line ends
    ' up on top.
    If ElementDesigner IsNot Nothing Then
      ElementDesigner.Render(g)
    End If
    If Command IsNot Nothing Then
      Command.Render(g)
    End If
  End Sub

  ''' <summary>
  ''' A press on the bottom edge of a content with a fixed height starts the height drag;
  ''' otherwise the element designer may take it (resize handles).
  ''' </summary>
  Public Sub MouseDownPre(e As DesignerMouseEventArgs) Implements IComponentDesigner.MouseDownPre
    ' Element resize handles get the press first. A handled press stops the height drag from
    ' starting.
    If ElementDesigner IsNot Nothing Then
      ElementDesigner.MouseDownPre(e)
      If e.Handled Then
        Exit Sub
      End If
    End If
    Dim r = Rect()
    Dim size = TryCast(_ContentDesign.Desc("size"), Hashtable)
    ' The height drag is offered only when size has "initial" and rev_initial is not true. A
    ' missing rev_initial counts as False.
    If size IsNot Nothing AndAlso size.ContainsKey("initial") AndAlso Not CBool(If(size("rev_initial"), False)) Then
      ' Three display pixels in scale units. At 2 pixels per unit this is 1.5 units.
      Dim tol = 3 / Designer.PixelsPerUnit()
      ' The pointer must be within the tolerance above or below the bottom edge, and between the
      ' left and right edges.
      If Math.Abs(e.Y - r.Bottom) <= tol AndAlso e.X >= r.Left AndAlso e.X <= r.Right Then
        ' The command is set both here and on the designer. Handled keeps the designer from making
        ' its own selection.
        Command = New ContentResizeCommand(Me, e.Pos)
        Designer.ActiveCommand = Command
        e.Handled = True
      End If
    End If
  End Sub

  Public Sub MouseDown(e As DesignerMouseEventArgs) Implements IComponentDesigner.MouseDown
    If ElementDesigner IsNot Nothing Then
      ' A press with an element designer present never starts band selection here, even if the
      ' element designer ignores it.
      ElementDesigner.MouseDown(e)
    End If
    ' Band selection starts only when no other command took the press.
    If Designer.ActiveCommand Is Nothing AndAlso ElementDesigner Is Nothing Then
      Command = New ContentSelectCommand(Me, e.Pos)
      Designer.ActiveCommand = Command
    End If
  End Sub

  Public Sub MouseMove(e As DesignerMouseEventArgs) Implements IComponentDesigner.MouseMove
    ' A running command gets moves before the element designer does.
    If Command IsNot Nothing Then
      Command.MouseMove(e)
    ElseIf ElementDesigner IsNot Nothing Then
      ElementDesigner.MouseMove(e)
    End If
  End Sub

  Public Sub MouseUp(e As DesignerMouseEventArgs) Implements IComponentDesigner.MouseUp
    If Command IsNot Nothing Then
      ' Both references are cleared before c.MouseUp runs. The command is then finished, and no
      ' longer rendered, even if its commit throws.
      Dim c = Command
      Command = Nothing
      Designer.ActiveCommand = Nothing
      c.MouseUp(e)
    ElseIf ElementDesigner IsNot Nothing Then
      ElementDesigner.MouseUp(e)
    End If
  End Sub

  Public Sub MouseDoubleClick(e As DesignerMouseEventArgs) Implements IComponentDesigner.MouseDoubleClick
    If ElementDesigner IsNot Nothing Then
      ElementDesigner.MouseDoubleClick(e)
    End If
  End Sub

  Public Sub KeyDown(e As KeyEventArgs) Implements IComponentDesigner.KeyDown
    If ElementDesigner IsNot Nothing Then
      ElementDesigner.KeyDown(e)
    End If
  End Sub

  Public Sub KeyUp(e As KeyEventArgs) Implements IComponentDesigner.KeyUp
    If ElementDesigner IsNot Nothing Then
      ElementDesigner.KeyUp(e)
    End If
  End Sub

  ''' <summary>
  ''' Content designers do nothing on a design update.
  ''' </summary>
  Public Sub DesignUpdated() Implements IComponentDesigner.DesignUpdated
  End Sub

  Public Function ContentDesign() As ContentDesign Implements IComponentDesigner.ContentDesign
    Return _ContentDesign
  End Function

  Public Function GetEditInfo() As String Implements IComponentDesigner.GetEditInfo
    ' Priority is running command, then element designer, then the content caption. Height is
    ' rounded to 2 places, so 12.3456 shows as 12.35.
    If Command IsNot Nothing Then
      Return Command.GetEditInfo()
    End If
    If ElementDesigner IsNot Nothing Then
      Return ElementDesigner.GetEditInfo()
    End If
    Dim r = Rect()
    Return "コンテント: " & UComponentTree.ContentCaption(_ContentDesign) & "  高さ " & Math.Round(r.Height, 2)
  End Function

  Public Function GetHelpInfo() As String Implements IComponentDesigner.GetHelpInfo
    If Command IsNot Nothing Then
      Return Command.GetHelpInfo()
    End If
    If ElementDesigner IsNot Nothing Then
      Return ElementDesigner.GetHelpInfo()
    End If
    Return "ドラッグで要素を範囲選択、下端のドラッグで高さを変更、右クリックでメニュー"
  End Function

  ''' <summary>
  ''' Only an element designer can disable the Alt menu. The content alone never does.
  ''' </summary>
  Public Function AltMenuDisabled() As Boolean Implements IComponentDesigner.AltMenuDisabled
    If ElementDesigner IsNot Nothing Then
      Return ElementDesigner.AltMenuDisabled()
    End If
    Return False
  End Function

  ''' <summary>
  ''' The context menu: the element designer's items first, then paste, editing the elements as
  ''' text, and the comment.
  ''' </summary>
  Public Sub CreateMenu(menu As ContextMenuStrip)
    If ElementDesigner IsNot Nothing Then
      Dim el As Hashtable = Nothing
      ' Only the concrete ElementDesigner supplies its element. Other implementations receive
      ' Nothing.
      If TypeOf ElementDesigner Is ElementDesigner Then
        el = DirectCast(ElementDesigner, ElementDesigner).ElementDesc
      End If
      ElementDesigner.CreateMenu(menu, el)
    End If
    Dim paste = menu.Items.Add("貼り付け", Nothing, Sub() Me.Paste())
    ' Enabled for any text on the clipboard. Paste later drops text that is not elements.
    paste.Enabled = Clipboard.ContainsText()
    menu.Items.Add("要素をテキストで編集", Nothing, Sub() Controller.EditElements(_ContentDesign))
    menu.Items.Add("コメントの編集", Nothing, Sub() Controller.EditComment(_ContentDesign))
  End Sub

End Class

''' <summary>
''' Rubber-band selection inside a content: the elements the band touches are selected on release.
''' </summary>
Public Class ContentSelectCommand
  Implements IContentCommand

  ''' <summary>
  ''' The owning content designer, used for elements, scale and selection.
  ''' </summary>
  Private _Owner As ContentDesigner
  ''' <summary>
  ''' Both points are page positions in the scale unit, taken from e.Pos.
  ''' </summary>
  Private _Start As PointF
  Private _Current As PointF

  Public Sub New(owner As ContentDesigner, start As PointF)
    _Owner = owner
    _Start = start
    _Current = start
  End Sub

  Public Function Band() As RectangleF
    ' Normalised so dragging up or left also works. For example, start 10,10 and current 4,6 give
    ' the band 4,6–10,10.
    Return RectangleF.FromLTRB(Math.Min(_Start.X, _Current.X), Math.Min(_Start.Y, _Current.Y), Math.Max(_Start.X, _Current.X), Math.Max(_Start.Y, _Current.Y))
  End Function

  Public Sub Render(g As Graphics) Implements IContentCommand.Render
    Using p As New Pen(Color.Black)
      p.DashStyle = Drawing2D.DashStyle.Dot
      ' The band is stored in scale units and converted to display coordinates only for drawing.
      g.DrawRectangle(p, Rectangle.Round(_Owner.Designer.ToDisplayRect(Band())))
    End Using
  End Sub

  Public Sub MouseMove(e As DesignerMouseEventArgs) Implements IContentCommand.MouseMove
    _Current = e.Pos
  End Sub

  Public Sub MouseUp(e As DesignerMouseEventArgs) Implements IContentCommand.MouseUp
    _Current = e.Pos
    Dim b = Band()
    ' A band smaller than 3 pixels in both width and height counts as a click and selects nothing.
    ' At 2 px per unit, a 1×1 band is 2×2 px and is ignored.
    If b.Width * _Owner.Designer.PixelsPerUnit() < 3 AndAlso b.Height * _Owner.Designer.PixelsPerUnit() < 3 Then
      Exit Sub
    End If
    Dim sel As New List(Of Hashtable)
    For Each d As Hashtable In _Owner.Elements()
      ' Background elements are skipped only while the designer's BgNotSelectable is set.
      If _Owner.Designer.BgNotSelectable AndAlso d("background") IsNot Nothing AndAlso CBool(d("background")) Then
        Continue For
      End If
      ' Any overlap selects the element; it need not lie fully inside the band.
      If _Owner.ElementRect(d).IntersectsWith(b) Then
        sel.Add(d)
      End If
    Next
    ' If nothing is touched, the existing selection is left as it is.
    If sel.Count > 0 Then
      _Owner.Controller.SelectElements(_Owner.ContentDesign(), sel)
    End If
  End Sub

  Public Function GetEditInfo() As String Implements IContentCommand.GetEditInfo
    Dim b = Band()
    Return "範囲 " & Math.Round(b.Width, 2) & " x " & Math.Round(b.Height, 2)
  End Function

  Public Function GetHelpInfo() As String Implements IContentCommand.GetHelpInfo
    Return "囲んだ要素を選択します"
  End Function
End Class

''' <summary>
''' Drags the bottom edge of a content with a fixed height; the new size.initial is committed on
''' release.
''' </summary>
Public Class ContentResizeCommand
  Implements IContentCommand

  Private _Owner As ContentDesigner
  ''' <summary>
  ''' The dragged height in scale units, shown as a dashed line until release.
  ''' </summary>
  Private _Height As Single

  Public Sub New(owner As ContentDesigner, start As PointF)
    _Owner = owner
    ' Starts at the current height, so a release without moving commits nothing.
    _Height = owner.Rect().Height
  End Sub

  Public Sub Render(g As Graphics) Implements IContentCommand.Render
    Dim r = _Owner.Rect()
    Using p As New Pen(Color.Blue)
      p.DashStyle = Drawing2D.DashStyle.Dash
      ' The preview line sits at the content's top plus the dragged height.
      Dim y = _Owner.Designer.ToDisplayY2(r.Top + _Height)
      g.DrawLine(p, _Owner.Designer.ToDisplayX2(r.Left), y, _Owner.Designer.ToDisplayX2(r.Right), y)
    End Using
  End Sub

  Public Sub MouseMove(e As DesignerMouseEventArgs) Implements IContentCommand.MouseMove
    ' The height is the pointer's distance below the content top, snapped, and never below 0. A
    ' pointer above the top gives 0.
    _Height = Math.Max(0, _Owner.Designer.SnapY(e.Y - _Owner.Rect().Top))
  End Sub

  Public Sub MouseUp(e As DesignerMouseEventArgs) Implements IContentCommand.MouseUp
    ' The release position is applied first, so the committed height matches where the button was
    ' let go.
    MouseMove(e)
    If _Height <> _Owner.Rect().Height Then
      ' The size table is cloned, so min, max and the other keys are kept and the current
      ' description is not touched.
      Dim size = DirectCast(DesignerUtil.CloneDesc(_Owner.ContentDesign().Desc("size")), Hashtable)
      size("initial") = _Height
      _Owner.Controller.Commit(New ModifyContent(_Owner.ContentDesign(), New Modify("size", size)))
    End If
  End Sub

  Public Function GetEditInfo() As String Implements IContentCommand.GetEditInfo
    Return "高さ " & Math.Round(_Height, 2)
  End Function

  Public Function GetHelpInfo() As String Implements IContentCommand.GetHelpInfo
    Return "離すとコンテントの高さを変更します"
  End Function
End Class
