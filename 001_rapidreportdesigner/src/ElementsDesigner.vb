Imports jp.co.teltarix.report.component

''' <summary>
''' The designer of several selected elements of one content: each is framed, they move together
''' by drag or arrow keys, and are copied, cut or deleted together.
''' </summary>
Public Class ElementsDesigner
  Implements IElementDesigner

  Public ContentDesigner As ContentDesigner
  Public ElementDescs As List(Of Hashtable)
  Public Command As IElementCommand = Nothing

  Public Sub New(contentDesigner As ContentDesigner, elementDescs As List(Of Hashtable))
    Me.ContentDesigner = contentDesigner
    ' The list is copied, so later changes to the caller's list do not change the selection; the
    ' Hashtables themselves are shared.
    Me.ElementDescs = New List(Of Hashtable)(elementDescs)
  End Sub

  Public ReadOnly Property Designer As UDesigner
    Get
      Return ContentDesigner.Designer
    End Get
  End Property

  Public Sub Copy()
    ContentDesigner.CopyElements(ElementDescs)
  End Sub

  Public Sub Cut()
    Copy()
    ContentDesigner.RemoveElements(ElementDescs)
  End Sub

  Public Sub Render(g As Graphics) Implements IElementDesigner.Render
    Using p As New Pen(If(Designer.Focused, Color.Blue, Color.CornflowerBlue))
      For Each d In ElementDescs
        Dim r = Rectangle.Round(Designer.ToDisplayRect(ContentDesigner.ElementRect(d)))
        g.DrawRectangle(p, r)
        ' Each element gets a frame and a 4-pixel marker at its top-left, gray while ElementLock
        ' is set; there are no resize handles here.
        g.FillRectangle(If(Designer.ElementLock, Brushes.Gray, Brushes.Blue), r.Left - 2, r.Top - 2, 4, 4)
      Next
    End Using
    If Command IsNot Nothing Then
      Command.Render(g)
    End If
  End Sub

  ''' <summary>
  ''' Nothing happens before MouseDown because a multiple selection has no handles to resize by.
  ''' </summary>
  Public Sub MouseDownPre(e As DesignerMouseEventArgs) Implements IElementDesigner.MouseDownPre
  End Sub

  Public Sub MouseDown(e As DesignerMouseEventArgs) Implements IElementDesigner.MouseDown
    ' A Ctrl+click starts no move, leaving the click to add or remove the element from the
    ' selection.
    If Designer.ElementLock OrElse e.Control Then
      Exit Sub
    End If
    Dim tol = 3 / Designer.PixelsPerUnit()
    ' A press on any selected element moves all of them; the loop stops at the first hit.
    For Each d In ElementDescs
      Dim r = ContentDesigner.ElementRect(d)
      r.Inflate(tol, tol)
      If r.Contains(e.Pos) Then
        Command = New ElementMoveCommand(ContentDesigner, ElementDescs, e)
        Designer.ActiveCommand = Command
        Exit Sub
      End If
    Next
  End Sub

  ''' <summary>
  ''' No cursor changes here, since there are no handles to point at.
  ''' </summary>
  Public Sub MouseMove(e As DesignerMouseEventArgs) Implements IElementDesigner.MouseMove
    If Command IsNot Nothing Then
      Command.MouseMove(e)
    End If
  End Sub

  Public Sub MouseUp(e As DesignerMouseEventArgs) Implements IElementDesigner.MouseUp
    If Command IsNot Nothing Then
      ' Detached before committing, in the same order as in ElementDesigner.MouseUp.
      Dim c = Command
      Command = Nothing
      Designer.ActiveCommand = Nothing
      c.MouseUp(e)
    End If
  End Sub

  Public Sub MouseDoubleClick(e As DesignerMouseEventArgs) Implements IElementDesigner.MouseDoubleClick
  End Sub

  Public Sub KeyDown(e As KeyEventArgs) Implements IElementDesigner.KeyDown
    ' Arrows move all elements; Shift+arrows resize only when the list holds exactly one element.
    ElementDesigner.ElementKeys(ContentDesigner, ElementDescs, e)
  End Sub

  Public Sub KeyUp(e As KeyEventArgs) Implements IElementDesigner.KeyUp
  End Sub

  Public Sub CreateMenu(menu As ContextMenuStrip, element As Hashtable) Implements IElementDesigner.CreateMenu
    menu.Items.Add("コピー", Nothing, Sub() Copy())
    menu.Items.Add("切り取り", Nothing, Sub() Cut())
    menu.Items.Add("削除", Nothing, Sub() ContentDesigner.RemoveElements(ElementDescs))
  End Sub

  Public Function GetEditInfo() As String Implements IElementDesigner.GetEditInfo
    If Command IsNot Nothing Then
      Return Command.GetEditInfo()
    End If
    Return ElementDescs.Count & " 個の要素"
  End Function

  Public Function GetHelpInfo() As String Implements IElementDesigner.GetHelpInfo
    If Command IsNot Nothing Then
      Return Command.GetHelpInfo()
    End If
    Return "ドラッグまたは矢印キーでまとめて移動、Ctrl+クリックで選択の追加と解除"
  End Function

  Public Function AltMenuDisabled() As Boolean Implements IElementDesigner.AltMenuDisabled
    Return False
  End Function
End Class
