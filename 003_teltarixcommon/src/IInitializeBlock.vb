''' <summary>
''' 初期化処理用
''' </summary>
''' <remarks></remarks>
Public Interface IInitializeBlock
  ''' <summary>
  ''' Returning IDisposable lets callers scope the block with a Using statement.
  ''' </summary>
  Function GetInitializeBlock() As IDisposable
End Interface
