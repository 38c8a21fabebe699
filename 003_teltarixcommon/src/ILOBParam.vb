''' <summary>
''' バイナリーデータ取得識別用特殊パラメータの定義
''' </summary>
Public Interface ILOBParam
  ''' <summary>
  ''' Implementations turn a parameter name and value into a CSQLParam.
  ''' </summary>
  Function CreateParam(ByVal name As String, ByVal value As Object) As CSQLParam
End Interface
