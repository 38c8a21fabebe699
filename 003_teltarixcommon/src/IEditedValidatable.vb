''' <summary>
''' 編集された場合にのみ行われる Validate 定義
''' </summary>
''' <remarks></remarks>
Public Interface IEditedValidatable

  ''' <summary>
  ''' 処理を行った場合 True を返す
  ''' </summary>
  Function RaiseEditedValidate() As Boolean
End Interface
