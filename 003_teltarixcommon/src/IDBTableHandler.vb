''' <summary>
''' ユーザースキーマを組み立てるためのインターフェース
''' </summary>
''' <remarks></remarks>
Public Interface IDBTableHandler
  ''' <summary>
  ''' ユーザースキーマを組み立てる
  ''' </summary>
  ''' <param name="fieldDesc"></param>
  ''' <param name="schema"></param>
  ''' <remarks></remarks>
  Sub CreateSchema(ByVal fieldDesc As Hashtable, ByVal schema As CInputSchema)

  ''' <summary>
  ''' ユーザー DML によるWHERE句セットを行う
  ''' </summary>
  ''' <param name="dml"></param>
  ''' <remarks></remarks>
  Sub CreateDML(ByVal dml As CDBTableDML)
End Interface
