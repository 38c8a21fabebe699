Imports System.Drawing
Imports teltarix.table.UTable

''' <summary>
''' 入力フィールドレンダラー定義
''' </summary>
''' <remarks></remarks>
Public Interface IInputFieldRenderer

  ''' <summary>
  ''' 入力フィールドの背景を描画する
  ''' </summary>
  ''' <param name="g"></param>
  ''' <param name="field"></param>
  ''' <param name="s"></param>
  ''' <param name="rect"></param>
  ''' <param name="alter"></param>
  ''' <remarks></remarks>
  Sub RenderBackground(ByVal g As Graphics, ByVal field As CInputField, ByVal s As CDynamicSetting, ByVal rect As Rectangle, ByVal alter As Boolean, ByRef handled As Boolean)

  ''' <summary>
  ''' 入力フィールドの前景に対する描画
  ''' </summary>
  ''' <param name="g"></param>
  ''' <param name="field"></param>
  ''' <param name="s"></param>
  ''' <param name="rect"></param>
  ''' <param name="alter"></param>
  ''' <remarks></remarks>
  Sub RenderForeground(ByVal g As Graphics, ByVal field As CInputField, ByVal s As CDynamicSetting, ByVal rect As Rectangle, ByVal alter As Boolean, ByRef handled As Boolean)
End Interface
