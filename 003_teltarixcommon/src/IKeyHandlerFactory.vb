''' <summary>
''' キーハンドラを取得するファクトリー定義
''' </summary>
Public Interface IKeyHandlerFactory

  '指定されたコントロールを処理できるインスタンスを返す
  Function GetHandler(ByVal owner As IInput) As CKeyHandler
End Interface
