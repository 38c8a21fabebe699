''' <summary>
''' 検索ハンドラを取得するファクトリー定義
''' </summary>
Public Interface ISearchHandlerFactory

  '指定されたコントロールを処理できるインスタンスを返す
  Function GetHandler(ByVal owner As IInput) As CSearchHandlerBase
End Interface
