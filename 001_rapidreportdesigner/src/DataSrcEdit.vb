Imports System.Collections.Generic
Imports jp.co.teltarix.report.data
Imports jp.co.teltarix.report

''' <summary>
''' Serves rows typed in by hand through param("edit")("data"). Load and GetDesc keep no settings,
''' so nothing of this source is saved.
''' </summary>
Public Class DataSrcEdit
    ''' <summary>
    ''' Adapts a list of row lists to IReportDataSource, looking values up by column name.
    ''' </summary>
    Private Class _DataSource
        Implements IReportDataSource

        Private _ColsMap As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)()
        Private _Data As ArrayList

        ''' <summary>
        ''' Maps each column name to its position; a duplicate name makes Dictionary.Add throw.
        ''' </summary>
        Public Sub New(ByVal cols As Fetch.Cols, ByVal data As ArrayList)
            For i As Integer = 0 To cols.Count - 1
                Me._ColsMap.Add(cols(i).Name, i)
            Next
            Me._Data = data
        End Sub

        ''' <summary>
        ''' i is the row index. A name that is not among the columns gives Nothing instead of an
        ''' error.
        ''' </summary>
        Function [Get](ByVal i As Integer, ByVal key As String) As Object Implements IReportDataSource.Get
            If Me._ColsMap.ContainsKey(key) Then
                ' Row i must be a list holding a value at the column's position.
                Return Me._Data(i)(Me._ColsMap(key))
            Else
                Return Nothing
            End If
        End Function

        Function Size() As Integer Implements IReportDataSource.Size
            Return Me._Data.Count
        End Function

    End Class

    '-----------------------------------------------------------------------------
    ' 機能     : プロパティを読み込む
    ' 戻り値   : なし
    ' 引き数   : ARG1 - 設定Hashtable
    ' 機能説明 : 
    ' 備考     : 
    '-----------------------------------------------------------------------------
    Public Sub Load(ByVal desc As Hashtable)
    End Sub

    '-----------------------------------------------------------------------------
    ' 機能     : プロパティ情報を取得する
    ' 戻り値   : プロパティHashtable
    ' 引き数   : なし
    ' 機能説明 : 
    ' 備考     : 
    '-----------------------------------------------------------------------------
    Public Function GetDesc() As Hashtable
        Return New Hashtable()
    End Function

    '-----------------------------------------------------------------------------
    ' 機能     : データソースを生成する
    ' 戻り値   : データソース
    ' 引き数   : ARG1 - Runner
    ' 　       : ARG2 - パラメータ
    ' 機能説明 : 
    ' 備考     : 
    '-----------------------------------------------------------------------------
    Public Function GetDataSource(ByVal runner As Runner, _
                      ByVal param As Hashtable _
                      ) As IReportDataSource
        ' Without param or an "edit" entry the result is an empty source (Size 0) that still knows
        ' the columns.
        Dim data As ArrayList = New ArrayList
        If param IsNot Nothing AndAlso param.ContainsKey("edit") Then
            For Each row As ArrayList In param("edit")("data")
                Dim data_row As ArrayList = New ArrayList
                For Each value As Object In row
                    ' Each cell is cast to String and then converted by Fetch.ParseValue.
                    data_row.Add(Fetch.ParseValue(CType(value, String)))
                Next
                data.Add(data_row)
            Next
        End If

        ' Columns come from runner.Instance.Cols, so each row's values must follow that column
        ' order.
        Return New _DataSource(runner.Instance.Cols, data)
    End Function

End Class
