Imports teltarix.table

''' <summary>
''' 日付フォーマットを生成するファクトリー定義
''' </summary>
Public Interface IDateFormatterFactory

  '日付フォーマットを返す
  Function GetFormatter(ByVal valueType As EValueType) As UDateBox.CFormatter
End Interface
