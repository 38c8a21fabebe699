Imports jp.co.teltarix.report.data

''' <summary>
''' 元のデータソースから指定した行だけを取り出すデータソース
''' </summary>
Public Class FilterDataSource
    Implements IReportDataSource

    ''' <summary>
    ''' 元のデータソース
    ''' </summary>
    Public BaseDataSource As IReportDataSource

    ''' <summary>
    ''' 取り出す行の位置（元のデータソースでの位置）
    ''' </summary>
    Public Indexes As List(Of Integer)

    ''' <summary>
    ''' コンストラクタ
    ''' </summary>
    ''' <param name="baseDataSource">元のデータソース</param>
    ''' <param name="indexes">取り出す行の位置</param>
    Public Sub New(ByVal baseDataSource As IReportDataSource, ByVal indexes As List(Of Integer))
        Me.BaseDataSource = baseDataSource
        ' The list is held by reference, so changes the caller makes to it later change the rows
        ' this source shows.
        Me.Indexes = indexes
    End Sub

    Public Function [Get](ByVal i As Integer, ByVal key As String) As Object Implements IReportDataSource.Get
        ' Row i reads base row Indexes(i): with Indexes {4, 1, 4}, rows 0 and 2 both read base row
        ' 4; order and duplicates are kept, and the indexes are not checked against the base size.
        Return Me.BaseDataSource.Get(Me.Indexes(i), key)
    End Function

    Public Function Size() As Integer Implements IReportDataSource.Size
        ' The size is the number of indexes, not the size of the base source.
        Return Me.Indexes.Count
    End Function

End Class
