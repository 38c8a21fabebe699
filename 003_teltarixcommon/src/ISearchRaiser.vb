''' <summary>
''' 検索の発生条件を確認するためのインターフェース
''' </summary>
''' <remarks></remarks>
Public Interface ISearchRaiser

  ''' <summary>
  ''' 検索が要求された場合応答をセットする
  ''' </summary>
  ''' <param name="key">要求されたキー</param>
  ''' <param name="input">検索対象 IInput</param>
  ''' <param name="defaultValue">デフォルトの応答（条件を満たさない場合に返す応答）</param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Function IsInputKey(ByVal key As Keys, ByVal input As IInput, ByVal defaultValue As Boolean) As Object

  ''' <summary>
  ''' 検索が要求されているかを応答する
  ''' </summary>
  ''' <param name="key">要求されたキー</param>
  ''' <param name="input">検索対象 IInput</param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Function ShouldRaise(ByVal key As Keys, ByVal input As IInput) As Object

End Interface
