''' <summary>
''' テーブル定義の遅延取得プロパティ定義
''' </summary>
Public Interface IDBTableLateBindProperty

  Function Desc() As Hashtable
  Function SqlFactory() As CSQLFactory
  ''' <summary>
  ''' Supplies the IDBTableHandler that builds the user schema and DML WHERE clause.
  ''' </summary>
  Function DBTableHandler() As IDBTableHandler
End Interface
