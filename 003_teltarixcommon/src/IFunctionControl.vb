Imports teltarix.table

''' <summary>
''' ファンクションキーに割り当てられたコントロール
''' </summary>
Public Interface IFunctionControl

  ''' <summary>
  ''' Select is a Visual Basic keyword, so it needs brackets.
  ''' </summary>
  Sub [Select]()
End Interface
