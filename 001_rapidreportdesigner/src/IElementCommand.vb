' Contract for an element edit command that draws itself, takes mouse move and mouse up events,
' and returns dynamic and F1 help strings.
Imports System.Windows.Forms
Imports System.Drawing
Public Interface IElementCommand
    'Component 描画
    Sub Render(g As Graphics)
    'MouseMove 
    Sub MouseMove(e As DesignerMouseEventArgs)
    'MouseUp 
    Sub MouseUp(e As DesignerMouseEventArgs)
    'Help（動的表示
    Function GetEditInfo() As String
    'Help（F1
    Function GetHelpInfo() As String
End Interface
