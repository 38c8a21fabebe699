''' <summary>
''' Load 処理の定義
''' </summary>
Public Interface ILoadable

  ''' <summary>
  ''' Unlike IInnerControl.Load, this takes no provider or select table.
  ''' </summary>
  Sub Load()
End Interface
