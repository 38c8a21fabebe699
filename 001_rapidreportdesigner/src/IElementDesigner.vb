' Contract for a designer of one element: it draws with a Graphics and takes mouse events as
' DesignerMouseEventArgs (with a separate MouseDownPre step) and key events. CreateMenu fills a
' ContextMenuStrip for an element passed as a Hashtable, and the designer also supplies help text
' and whether the Alt menu is disabled.
Imports System.Drawing
Imports System.Windows.Forms
Imports jp.co.teltarix.report.component

Public Interface IElementDesigner

    'Component 描画
    Sub Render(g As Graphics)
    'MouseDown 
    Sub MouseDown(e As DesignerMouseEventArgs)
    'MouseDown.Pre 
    Sub MouseDownPre(e As DesignerMouseEventArgs)
    'MouseUp 
    Sub MouseUp(e As DesignerMouseEventArgs)
    'MouseMove 
    Sub MouseMove(e As DesignerMouseEventArgs)
    'MouseDoubleClick
    Sub MouseDoubleClick(e As DesignerMouseEventArgs)
    'KeyDown
    Sub KeyDown(e As KeyEventArgs)
    'KeyUp
    Sub KeyUp(e As KeyEventArgs)
    'ContextMenu 作成
    Sub CreateMenu(menu As ContextMenuStrip, element As Hashtable)
    'Help（動的表示
    Function GetEditInfo() As String
    'Help（F1
    Function GetHelpInfo() As String
    'アルトメニュー無効可否
    Function AltMenuDisabled() As Boolean
End Interface
