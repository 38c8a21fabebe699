Imports teltarix.table

''' <summary>
''' 入力系コントロールのためのプロバイダを生成するファクトリー定義
''' </summary>
Public Interface IInputProviderFactory

  '入力系コントロールを生成するプロバイダを返す
  Function [Get](ByVal schema As CInputSchema, ByVal controlType As EControlType, Optional ByVal nested As Boolean = False) As IInputProvider
End Interface
