' Contract for a designer of one report component: it draws with a Graphics, takes mouse events as
' DesignerMouseEventArgs (with a separate MouseDownPre step) and key events. It is told through
' DesignUpdated when the design changes, exposes its ContentDesign, and supplies dynamic and F1
' help text and whether the Alt menu is disabled.
Imports System.Windows.Forms
Imports System.Drawing
Imports jp.co.teltarix.report.component


Public Interface IComponentDesigner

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
    '初期化
    Sub DesignUpdated()
    'デザイン要素
    Function ContentDesign() As ContentDesign
    'Help（動的表示
    Function GetEditInfo() As String
    'Help（F1
    Function GetHelpInfo() As String
    'アルトメニュー無効可否
    Function AltMenuDisabled() As Boolean
End Interface
