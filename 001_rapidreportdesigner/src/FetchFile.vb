''' <summary>
''' Points a report at a tabular file, either through its DataSrcFile settings or through an
''' override of path, sheet and header position kept here, and turns that file into a report data
''' source. The four properties read the override when active and DataSrc otherwise; Set, Reset,
''' GetParam and the constructor write, clear, save and restore it. GetDataSource loads rows through
''' Fetch and wraps them in _DataSource, which finds columns by header name and counts the rows
''' below the header.
''' </summary>
Public Class FetchFile
    Public DataSrc As DataSrcFile
    ''' <summary>
    ''' A non-Nothing _Path is what activates the override; the other three fields are read only
    ''' while it is set.
    ''' </summary>
    Private _Path As String = Nothing
    Private _SheetName As String = Nothing
    Private _PosCol As Integer = 0
    Private _PosRow As Integer = 0
    Public Sub New(ByVal dataSrc As DataSrcFile, ByVal desc As Hashtable)
        Me.DataSrc = dataSrc
        ' desc("file") has the shape GetParam returns; a missing pos_col or pos_row converts from
        ' Nothing to 0.
        If desc IsNot Nothing AndAlso desc.ContainsKey("file") Then
            Dim fileDesc As Hashtable = desc("file")
            If fileDesc.ContainsKey("path") Then
                _Path = fileDesc("path")
                _SheetName = fileDesc("sheet_name")
                _PosCol = fileDesc("pos_col")
                _PosRow = fileDesc("pos_row")
            End If
        End If
    End Sub
    Public Sub [Set](ByVal path As String, ByVal sheetName As String _
     , ByVal posCol As Integer, ByVal posRow As Integer)
        ' Setting the values of DataSrc clears the override instead, so the settings fall back
        ' to DataSrc.
        If _Eq(Me.DataSrc.Path, path) And _Eq(Me.DataSrc.SheetName, sheetName) And _
            Me.DataSrc.PosCol.Equals(posCol) And Me.DataSrc.PosRow.Equals(posRow) Then
            Me.Reset()
            Return
        End If
        ' With a Nothing path the other values are stored but stay inactive, since every property
        ' tests _Path.
        _Path = path
        _SheetName = sheetName
        _PosCol = posCol
        _PosRow = posRow
    End Sub
    ''' <summary>
    ''' String.Equals is ordinal and case-sensitive; two Nothing values count as equal.
    ''' </summary>
    Private Function _Eq(ByVal v1 As String, ByVal v2 As String) As Boolean
        If v1 Is Nothing Then
            Return v2 Is Nothing
        End If
        Return v1.Equals(v2)
    End Function
    Public ReadOnly Property Path As String
        Get
            If _Path IsNot Nothing Then
                Return _Path
            End If
            Return Me.DataSrc.Path
        End Get
    End Property
    Public ReadOnly Property SheetName As String
        Get
            If _Path IsNot Nothing Then
                Return _SheetName
            End If
            Return Me.DataSrc.SheetName
        End Get
    End Property
    Public ReadOnly Property PosCol As Integer
        Get
            If _Path IsNot Nothing Then
                Return _PosCol
            End If
            Return Me.DataSrc.PosCol
        End Get
    End Property
    Public ReadOnly Property PosRow As Integer
        Get
            If _Path IsNot Nothing Then
                Return _PosRow
            End If
            Return Me.DataSrc.PosRow
        End Get
    End Property
    Public Sub Reset()
        _Path = Nothing
        _SheetName = Nothing
        _PosCol = 0
        _PosRow = 0
    End Sub
    Public Function GetParam() As Hashtable
        If _Path IsNot Nothing Then
            Return New Hashtable From {
             {"path", _Path},
             {"sheet_name", _SheetName},
             {"pos_col", _PosCol},
             {"pos_row", _PosRow}
             }
        End If
        Return Nothing
    End Function
    Public Function Modified() As Boolean
        Return _Path IsNot Nothing
    End Function
    Public Function GetDataSource() As jp.co.teltarix.report.data.IReportDataSource
        Dim data As List(Of List(Of Object)) = Nothing
        Dim type As DataSrcFile.EFileType = DataSrcFile.GetFileType(Me.Path)
        Select Case type
            Case DataSrcFile.EFileType.XLSX
                ' FileShare.ReadWrite lets the workbook be read while another program holds it
                ' open for writing; the whole sheet is read.
                Using fs As New System.IO.FileStream(Me.Path, System.IO.FileMode.Open, _
                    System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite)
                    Dim w As New NPOI.XSSF.UserModel.XSSFWorkbook(fs)
                    Dim s As NPOI.XSSF.UserModel.XSSFSheet = w.GetSheet(Me.SheetName)
                    data = Fetch.ReadXlsxSheet(s)
                End Using
            Case DataSrcFile.EFileType.CSV
                ' CSV files are decoded as Shift-JIS and read in full.
                Using r As New System.IO.StreamReader(Me.Path, System.Text.Encoding.GetEncoding("shift-jis"))
                    data = Fetch.ReadCsv(r)
                End Using
        End Select

        Return New _DataSource(Me, data)

    End Function
    Private Class _DataSource
        Implements jp.co.teltarix.report.data.IReportDataSource
        Private _FetchFile As FetchFile
        Private _Data As List(Of List(Of Object))
        Private _ColsMap As New Dictionary(Of String, Integer)
        Private _Size As Integer
        Public Sub New(ByVal fetchFile As FetchFile, ByVal data As List(Of List(Of Object)))
            Me._FetchFile = fetchFile
            Me._Data = data
            ' 列インデックスの確定
            Dim row As List(Of Object) = data(Me._FetchFile.PosRow)
            ' The row at PosRow is the header; from PosCol rightward, blank names are skipped and
            ' the first of duplicate names wins.
            For j As Integer = Me._FetchFile.PosCol To row.Count - 1
                Dim name As String = Fetch.NormalizeSymbol(row(j))
                If name IsNot Nothing AndAlso Not _ColsMap.ContainsKey(name) Then
                    Me._ColsMap.Add(name, j)
                End If
            Next
            ' 行数の確定
            Dim maxSize As Integer = System.Math.Max(Me._Data.Count - Me._FetchFile.PosRow - 1, 0)
            ' Size stops at the first row where any required column is Nothing, so later filled
            ' rows are never reached; a required name absent from the header gives size 0.
            If Me._FetchFile.DataSrc.Required.Count > 0 Then
                Dim i As Integer = 0
                While i < maxSize
                    For Each col As String In Me._FetchFile.DataSrc.Required
                        If Me.Get(i, col) Is Nothing Then GoTo OUT1
                    Next
                    i += 1
                End While
OUT1:
                Me._Size = i
            Else
                Me._Size = maxSize
            End If
        End Sub
        ''' <summary>
        ''' i counts data rows from zero, so i 0 reads row PosRow + 1; an unknown key gives Nothing.
        ''' </summary>
        Public Function [Get](ByVal i As Integer _
         , ByVal key As String) As Object Implements jp.co.teltarix.report.data.IReportDataSource.Get
            If Me._ColsMap.ContainsKey(key) Then
                Return Me._Data((i + Me._FetchFile.PosRow + 1))(Me._ColsMap(key))
            End If
            Return Nothing
        End Function

        Public Function Size() As Integer Implements jp.co.teltarix.report.data.IReportDataSource.Size
            Return Me._Size
        End Function

    End Class

End Class
