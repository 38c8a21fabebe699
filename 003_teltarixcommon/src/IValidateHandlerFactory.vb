''' <summary>
''' バリデートハンドラを取得するファクトリー定義
''' </summary>
Public Interface IValidateHandlerFactory

  '指定されたコントロールを処理できるインスタンスを返す
  Function GetHandler(ByVal owner As IInput) As CValidateHandler
End Interface
