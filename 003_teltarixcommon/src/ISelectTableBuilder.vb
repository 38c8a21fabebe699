Imports System.Data

''' <summary>
''' 検索テーブル構築 I/F
''' </summary>
''' <remarks></remarks>
Public Interface ISelectTableBuilder
  ''' <summary>
  ''' Returns a DataTable, the same type IInputProvider members accept as selectTable.
  ''' </summary>
  Function CreateSelectTable(ByVal schema As CInputSchema) As DataTable
End Interface
