''' <summary>
''' 入力系によるノルマル検索の条件保持
''' </summary>
''' <remarks></remarks>
Public Interface ICondition
  ''' <summary>
  ''' Conditions are written into the DML passed in, not returned, so pass the DML that will be
  ''' executed.
  ''' </summary>
  Sub [Set](ByVal dml As CDBTableDML)

End Interface
