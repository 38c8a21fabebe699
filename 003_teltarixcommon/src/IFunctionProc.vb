' A command bound to a function key: Proc runs it against the form, and the properties describe
' its button.
Imports teltarix.table

''' <summary>
''' ファンクションキーへ設定するコマンドの定義
''' </summary>
Public Interface IFunctionProc

  Sub Proc(ByVal form As UForm)
  ReadOnly Property Caption() As String
  ReadOnly Property CauseValidation() As Boolean
  ReadOnly Property StyleClass() As String
  ReadOnly Property TabStop() As Boolean
  ReadOnly Property Selectable() As Boolean
  Property Enabled() As Boolean
End Interface
