Imports jp.co.teltarix.report.component

''' <summary>
''' The component designer while the report itself is selected: the printable area is framed and
''' mouse and keys do nothing more.
''' </summary>
Public Class ReportDesigner
  Implements IComponentDesigner

  Public Designer As UDesigner

  Public Sub New(designer As UDesigner)
    Me.Designer = designer
  End Sub

  Public Sub Render(g As Graphics) Implements IComponentDesigner.Render
    ' The frame is drawn 2 pixels wide, red while the designer has focus and IndianRed otherwise.
    Using p As New Pen(If(Designer.Focused, Color.Red, Color.IndianRed), 2)
      ' Printable is turned into display coordinates and rounded to whole pixels, so the frame
      ' follows the designer's scale.
      g.DrawRectangle(p, Rectangle.Round(Designer.ToDisplayRect(Designer.Printable)))
    End Using
  End Sub

  ''' <summary>
  ''' All mouse and key handlers are empty, so input reaches nothing here.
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

  Public Sub DesignUpdated() Implements IComponentDesigner.DesignUpdated
  End Sub

  ''' <summary>
  ''' With the report selected there is no content, so callers get Nothing.
  ''' </summary>
  Public Function ContentDesign() As ContentDesign Implements IComponentDesigner.ContentDesign
    Return Nothing
  End Function

  Public Function GetEditInfo() As String Implements IComponentDesigner.GetEditInfo
    ' The label is followed by the page size, e.g. "レポート  210 x 297" for a width of 210 and a
    ' height of 297.
    Return "レポート  " & Designer.PageWidth & " x " & Designer.PageHeight
  End Function

  Public Function GetHelpInfo() As String Implements IComponentDesigner.GetHelpInfo
    ' The hint tells the user to click a content or an element to select it.
    Return "コンテントまたは要素をクリックして選択します"
  End Function

  Public Function AltMenuDisabled() As Boolean Implements IComponentDesigner.AltMenuDisabled
    ' The Alt menu is left enabled while the report is selected.
    Return False
  End Function
End Class
