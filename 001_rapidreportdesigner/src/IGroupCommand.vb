' Contract for a group command that draws itself, takes mouse move and mouse up events, and gives
' only dynamic help text.
Imports System.Windows.Forms
Imports System.Drawing

Public Interface IGroupCommand

    'GroupComponent 描画
    Sub Render(g As Graphics)
    'MouseMove 
    Sub MouseMove(e As DesignerMouseEventArgs)
    'MouseUp 
    Sub MouseUp(e As DesignerMouseEventArgs)

    'Help（動的表示
    Function GetEditInfo() As String

End Interface
