Imports jp.co.teltarix.report.component

''' <summary>
''' The component designer while a group is selected (from the component tree): the group's area
''' is framed.
''' </summary>
Public Class GroupDesigner
  Implements IComponentDesigner

  Public Designer As UDesigner
  Public GroupDesign As GroupDesign

  Public Sub New(designer As UDesigner, groupDesign As GroupDesign)
    Me.Designer = designer
    Me.GroupDesign = groupDesign
  End Sub

  ''' <summary>
  ''' Draws nothing when the group has no layout. Otherwise the group's rectangle is converted to
  ''' display coordinates and rounded, then framed with a 2-pixel pen that is darker while the
  ''' designer has focus.
  ''' </summary>
  Public Sub Render(g As Graphics) Implements IComponentDesigner.Render
    Dim gl = Designer.FindGroupLayout(GroupDesign)
    If gl IsNot Nothing Then
      Using p As New Pen(If(Designer.Focused, Color.DarkOrange, Color.Orange), 2)
        g.DrawRectangle(p, Rectangle.Round(Designer.ToDisplayRect(gl.Rect)))
      End Using
    End If
  End Sub

  ''' <summary>
  ''' All mouse and key handlers are empty, so a selected group cannot be moved, resized or edited
  ''' on the canvas; it is only framed.
  ''' </summary>
  Public Sub MouseDown(e As DesignerMouseEventArgs) Implements IComponentDesigner.MouseDown
  End Sub

  Public Sub MouseDownPre(e As DesignerMouseEventArgs) Implements IComponentDesigner.MouseDownPre
  End Sub

  Public Sub MouseUp(e As DesignerMouseEventArgs) Implements IComponentDesigner.MouseUp
  End Sub

  Public Sub MouseMove(e As DesignerMouseEventArgs) Implements IComponentDesigner.MouseMove
  End Sub

  Public Sub MouseDoubleClick(e As DesignerMouseEventArgs) Implements IComponentDesigner.MouseDoubleClick
  End Sub

  Public Sub KeyDown(e As KeyEventArgs) Implements IComponentDesigner.KeyDown
  End Sub

  Public Sub KeyUp(e As KeyEventArgs) Implements IComponentDesigner.KeyUp
  End Sub

  ''' <summary>
  ''' No cached state depends on the design, so there is nothing to refresh.
  ''' </summary>
  Public Sub DesignUpdated() Implements IComponentDesigner.DesignUpdated
  End Sub

  ''' <summary>
  ''' A group is not a content, so there is no content design to return.
  ''' </summary>
  Public Function ContentDesign() As ContentDesign Implements IComponentDesigner.ContentDesign
    Return Nothing
  End Function

  Public Function GetEditInfo() As String Implements IComponentDesigner.GetEditInfo
    ' The status text is the same caption the component tree uses for this group.
    Return "グループ: " & UComponentTree.GroupCaption(GroupDesign)
  End Function

  Public Function GetHelpInfo() As String Implements IComponentDesigner.GetHelpInfo
    Return "グループの設定はプロパティ欄で変更します"
  End Function

  ''' <summary>
  ''' The Alt menu stays available while a group is selected.
  ''' </summary>
  Public Function AltMenuDisabled() As Boolean Implements IComponentDesigner.AltMenuDisabled
    Return False
  End Function
End Class
