Imports System.Data

''' <summary>
''' サジェストテーブルを構築するインターフェース
''' </summary>
''' <remarks></remarks>
Public Interface ISuggestTableBuilder

  ''' <summary>
  ''' サジェストテーブルを生成する
  ''' </summary>
  ''' <param name="autoSuggest"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Function CreateSuggestTable(ByVal autoSuggest As CAutoSuggest) As DataTable

End Interface
