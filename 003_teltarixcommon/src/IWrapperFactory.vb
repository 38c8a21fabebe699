''' <summary>
''' ラッパーを取得するためのファクトリーインターフェース
''' </summary>
''' <remarks></remarks>
Public Interface IWrapperFactory

  ''' <summary>
  ''' キーを返す
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Function GetKey() As Object

  ''' <summary>
  ''' ラッパーインスタンスを取得する
  ''' </summary>
  ''' <param name="insides"></param>
  ''' <param name="condition"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Function GetWrapper(ByVal insides As List(Of IValue), ByVal condition As ICondition) As CWrapperInput

End Interface
