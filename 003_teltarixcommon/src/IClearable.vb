''' <summary>
''' クリア処理の定義
''' </summary>
Public Interface IClearable

  ''' <summary>
  ''' Unlike IValue.Clear, this takes no transaction parameter.
  ''' </summary>
  Sub Clear()
End Interface
