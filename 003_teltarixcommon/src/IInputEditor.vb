''' <summary>
''' 入力系コントロールの内部で利用可能なエディター定義
''' </summary>
Public Interface IInputEditor
  Inherits IInnerControl, teltarix.table.IEditor

  ''' <summary>
  ''' This is separate from the Fill event inherited through IInnerControl, and both carry only the
  ''' sender.
  ''' </summary>
  Event EditorFill(ByVal sender As Object)
End Interface
