' Stand-in for the outside report engine library (jp.co.teltarix.report.data): the data source a
' report is filled from.

Namespace jp.co.teltarix.report.data

    ''' <summary>Records by index (0 .. Size-1), values by column name.</summary>
    Public Interface IReportDataSource
        Function [Get](ByVal i As Integer, ByVal key As String) As Object
        Function Size() As Integer
    End Interface

    ''' <summary>A DataTable as a data source; DBNull and unknown columns give Nothing.</summary>
    Public Class ReportDataSource
        Implements IReportDataSource

        Public DataTable As DataTable

        Public Sub New(ByVal dataTable As DataTable)
            Me.DataTable = dataTable
        End Sub

        Public Function [Get](ByVal i As Integer, ByVal key As String) As Object Implements IReportDataSource.Get
            If key Is Nothing OrElse Not Me.DataTable.Columns.Contains(key) Then Return Nothing
            Dim v As Object = Me.DataTable.Rows(i)(key)
            If TypeOf v Is DBNull Then Return Nothing
            Return v
        End Function

        Public Function Size() As Integer Implements IReportDataSource.Size
            Return Me.DataTable.Rows.Count
        End Function
    End Class

End Namespace
