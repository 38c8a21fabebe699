Imports jp.co.teltarix.report.data

''' <summary>
''' 帳票に渡すデータ一式（データソースとグローバル変数）
''' </summary>
Public Class DataCompound

    ''' <summary>
    ''' データソース
    ''' </summary>
    Public DataSource As IReportDataSource

    ''' <summary>
    ''' グローバル変数（"key" と "value" を持つ Hashtable の一覧）
    ''' </summary>
    Public GlobalScope As ArrayList

    ''' <summary>
    ''' コンストラクタ
    ''' </summary>
    ''' <param name="dataSource">データソース</param>
    ''' <param name="globalScope">グローバル変数</param>
    Public Sub New(ByVal dataSource As IReportDataSource, ByVal globalScope As ArrayList)
        Me.DataSource = dataSource
        Me.GlobalScope = globalScope
    End Sub

End Class
