' Contract that a control meets so a drop-down can attach to it, exposing its button area, its
' values and its key events.
Imports System.Windows.Forms
Imports System.Drawing

''' <summary>
''' ドロップダウンをアタッチできるコントロールの定義
''' </summary>
''' <remarks></remarks>
Public Interface IDropDownAttachable

  '''子コントロールを返す
  Function Control() As Control
  ''' <summary>
  ''' ボタン矩形を返す
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Function ButtonRect() As Rectangle

  Function Value() As Object
  Function KeyValue() As Object

  Sub SetValue(ByVal v As Object, ByVal decide As Boolean)
  Sub SetFocus()

  Event ValueChanged()
  ''' <summary>
  ''' The ByRef value lets a handler decide whether the key counts as input.
  ''' </summary>
  Event IsInputKey(ByVal key As Keys, ByRef value As Boolean)
  Event ProcessDialogKey(ByVal key As Keys, ByRef handled As Boolean)
End Interface
