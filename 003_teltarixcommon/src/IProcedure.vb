''' <summary>
''' 処理の定義
''' </summary>
Public Interface IProcedure

  ''' <summary>
  ''' obj is untyped, so each implementer must check and cast it itself.
  ''' </summary>
  Sub Proc(ByVal obj As Object)
End Interface
