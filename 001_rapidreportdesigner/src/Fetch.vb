' Turns CSV text and XLSX worksheets into one table shape: a list of rows, where each row is a
' list of cell values. ReadCsv pulls records from _ReadLineCsv, which splits the fields and passes
' each raw field to ParseValue to become a Date, a Decimal or a String. ReadXlsxSheet walks the
' sheet rows through _GetCellValue and then pads every row to the widest one. Col and Cols hold
' column names, captions and types and convert to and from Hashtable and ArrayList descriptions,
' and Cols also keeps a lookup by name.
Imports System.Text
Public Module Fetch
    Public Function ReadCsv(ByVal r As System.IO.StreamReader) As List(Of List(Of Object))
        Return ReadCsv(r, 0)
    End Function
    ' 指定件数取得
    Public Function ReadCsv(ByVal r As System.IO.StreamReader _
     , ByVal limit As Integer) As List(Of List(Of Object))

        Dim rtn As New List(Of List(Of Object))
        ' Reading stops when _ReadLineCsv returns Nothing at end of stream, or, for a positive
        ' limit, once limit records are collected; limit 3 on a ten-line file returns three
        ' records and leaves the reader at line four.
        Do
            Dim record As List(Of Object) = _ReadLineCsv(r)
            If record Is Nothing Then Exit Do
            rtn.Add(record)
        Loop While limit <= 0 OrElse rtn.Count <> limit
        Return rtn

    End Function
    ' 一行ずつCSV取得
    Private Function _ReadLineCsv(ByVal r As System.IO.StreamReader) As List(Of Object)

        ' The first character is read here so that end of stream at the start of a record yields
        ' Nothing rather than an empty record.
        Dim ci As Integer = r.Read()
        If ci = -1 Then Return Nothing

        Dim rec As List(Of Object) = New List(Of Object)

        Dim sb As StringBuilder = New StringBuilder()

        ' inQuotes means inside a quoted section. quoteSeen means a quote was just seen inside it,
        ' which either closes the section or, if another quote follows at once, stands for one
        ' literal quote.
        Dim inQuotes As Boolean = False
        Dim quoteSeen As Boolean = False
        ' cr remembers that the previous character was a carriage return; the CR itself is never
        ' stored.
        Dim cr As Boolean = False

        While ci <> -1
            ' A quote opens a quoted section even mid-field and is not kept; inside one, a doubled
            ' quote gives one literal quote, so "a""b" becomes a"b.
            If ci = &H22 Then
                If Not inQuotes Then
                    inQuotes = True
                ElseIf Not quoteSeen Then
                    quoteSeen = True
                Else
                    sb.Append(ControlChars.Quote)
                    quoteSeen = False
                End If
            ElseIf ci = AscW(ControlChars.Cr) Then
                cr = True
            Else
                ' Any non-quote character after a single quote inside a section closes the section
                ' before being handled, so the comma in "x",y splits fields.
                If quoteSeen Then
                    inQuotes = False
                    quoteSeen = False
                End If
                ' Only CR LF outside quotes ends the record; the LF is consumed, so the next call
                ' starts on the following line.
                If (Not inQuotes And cr And ci = AscW(ControlChars.Lf)) Then
                    Exit While
                End If
                cr = False
                If Not inQuotes And ci = &H2C Then
                    rec.Add(ParseValue(sb.ToString()))
                    sb = New StringBuilder()
                ElseIf ci = AscW(ControlChars.Lf) Then
                    If inQuotes Then
                        sb.Append(ControlChars.CrLf)
                    End If
                Else
                    sb.Append(System.Convert.ToChar(ci))
                End If
            End If
            ci = r.Read()
        End While

        ' The last field is added when the record ends or the stream runs out, so every record has
        ' at least one field.
        rec.Add(ParseValue(sb.ToString))

        Return rec

    End Function
    Private Function _IsNumberType(ByVal type As System.Type) As Boolean

        Return type Is GetType(Integer) OrElse _
         type Is GetType(UInt16) OrElse type Is GetType(UInteger) OrElse _
         type Is GetType(ULong) OrElse type Is GetType(Long) OrElse _
         type Is GetType(Short) OrElse type Is GetType(Single) OrElse _
         type Is GetType(Double) OrElse type Is GetType(Decimal) OrElse _
         type Is GetType(Byte) OrElse type Is GetType(SByte)

    End Function
    'CSV文字列をオブジェクトに変換
    Public Function ParseValue(ByVal v As String) As Object

        ' Checks run in order: a leading apostrophe forces text and is stripped, so '0012 stays
        ' the string 0012; then the two date patterns, then the number pattern; anything else
        ' returns unchanged.
        If v Is Nothing Then Return Nothing

        Try

            If v.StartsWith("'") Then Return v.Substring(1)

            Dim d As Date
            ' _DateFormatInfo is a fresh, culture-independent DateTimeFormatInfo, so parsing
            ' ignores regional settings; M, d, H, m and s accept one or two digits.
            If Date.TryParseExact(v, "yyyy/M/d", _DateFormatInfo, _
                Globalization.DateTimeStyles.None, d) Then
                Return d
            ElseIf Date.TryParseExact(v, "yyyy/M/d H:m:s", _DateFormatInfo, _
                Globalization.DateTimeStyles.None, d) Then
                Return d
            ElseIf _NumRegex.IsMatch(v) Then
                Return Decimal.Parse(v)
            End If

        Catch ex As Exception
            ' do nothing
        End Try

        Return v

    End Function
    Private _NumRegex As New System.Text.RegularExpressions.Regex("^-?\d+(\.\d*)?$")

    Private _DateFormatInfo As New System.Globalization.DateTimeFormatInfo()
    Public Function ReadXlsxSheet(ByVal sheet As NPOI.XSSF.UserModel.XSSFSheet) As List(Of List(Of Object))
        Return ReadXlsxSheet(sheet, 0)
    End Function
    Public Function ReadXlsxSheet(ByVal sheet As NPOI.XSSF.UserModel.XSSFSheet _
     , ByVal limit As Integer) As List(Of List(Of Object))

        Dim rtn As New List(Of List(Of Object))
        Dim colLen As Integer = 0

        ' Rows are visited from index 0, so rows before FirstRowNum or missing rows still give
        ' empty records and positions match sheet rows; zero-height rows are dropped, shifting
        ' later positions down.
        For i As Integer = 0 To sheet.LastRowNum
            Dim record As New List(Of Object)
            Dim hidden As Boolean = False
            If i >= sheet.FirstRowNum Then
                Dim row As NPOI.SS.UserModel.IRow = sheet.GetRow(i)
                If row IsNot Nothing Then
                    If row.ZeroHeight Then
                        hidden = True
                    Else
                        ' LastCellNum is one past the last cell index, so it is both loop bound
                        ' and width: cells up to index 4 give 5.
                        colLen = Math.Max(colLen, row.LastCellNum)
                        For j As Integer = 0 To row.LastCellNum - 1
                            Dim cell As NPOI.SS.UserModel.ICell = row.GetCell(j)
                            If cell Is Nothing Then
                                record.Add(Nothing)
                            Else
                                record.Add(_GetCellValue(cell))
                            End If
                        Next
                    End If
                End If
            End If
            If Not hidden Then
                rtn.Add(record)
            End If
            ' The check follows handling of row i, so limit 3 examines sheet rows 0 through 3.
            If limit > 0 And i = limit Then Exit For
        Next

        ' Padding with Nothing makes any column index below the widest row's width exist in every
        ' record.
        For Each record As List(Of Object) In rtn
            While record.Count < colLen
                record.Add(Nothing)
            End While
        Next

        Return rtn

    End Function
    Private Function _GetCellValue(ByVal cell As NPOI.SS.UserModel.ICell) As Object

        Dim type As NPOI.SS.UserModel.CellType

        type = cell.CellType
        ' Formulas are not recalculated; their cached result is used. Numbers become Double, or
        ' Date when date-formatted; blanks and errors give Nothing.
        Select Case type.ToString()
            Case "Blank"
                Return Nothing
            Case "String"
                Return cell.StringCellValue
            Case "Formula"
                type = cell.CachedFormulaResultType
                Select Case type
                    Case NPOI.SS.UserModel.CellType.String
                        Return cell.StringCellValue
                    Case NPOI.SS.UserModel.CellType.Numeric
                        If NPOI.SS.UserModel.DateUtil.IsCellDateFormatted(cell) Then
                            Return cell.DateCellValue
                        Else
                            Return cell.NumericCellValue
                        End If
                    Case NPOI.SS.UserModel.CellType.Boolean
                        Return cell.BooleanCellValue
                    Case Else
                        Return Nothing
                End Select
            Case "Numeric"
                If NPOI.SS.UserModel.DateUtil.IsCellDateFormatted(cell) Then
                    Return cell.DateCellValue
                Else
                    Return cell.NumericCellValue
                End If
            Case "Boolean"
                Return cell.BooleanCellValue
            Case Else
                Return Nothing
        End Select

    End Function
    Public Function NormalizeSymbol(ByVal colName As Object) As String

        ' Header cells become column keys here: ends are trimmed and CR and LF removed anywhere,
        ' so Unit, line break, Price gives UnitPrice; an empty result gives Nothing.
        If colName Is Nothing Then Return Nothing

        Dim rtn As String = colName.ToString().Trim().Replace(ControlChars.Cr, "").Replace(ControlChars.Lf, "")

        If rtn.Length = 0 Then Return Nothing

        Return rtn

    End Function
    ''' <summary>
    ''' 列の型
    ''' </summary>
    Public Enum EType
        ''' <summary>不明</summary>
        UNKNOWN
        ''' <summary>文字列</summary>
        [STRING]
        ''' <summary>数値</summary>
        [NUMBER]
        ''' <summary>日付</summary>
        [DATE]
    End Enum
    ''' <summary>
    ''' 列の定義
    ''' </summary>
    Public Class Col
        ''' <summary>列名</summary>
        Public Name As String
        ''' <summary>キャプション</summary>
        Public Caption As String
        ''' <summary>型</summary>
        Public Type As EType
        Public Sub New(ByVal name As String, ByVal type As EType)
            Me.Name = name
            Me.Caption = Me.Name
            Me.Type = type
        End Sub
        ''' <summary>
        ''' A type string other than string, number or date, unknown included, leaves Type at its
        ''' default UNKNOWN, so GetDesc output reads back unchanged.
        ''' </summary>
        Public Sub New(ByVal desc As Hashtable)
            Me.Name = desc("name")
            Me.Caption = desc("caption")
            Select Case desc("type")
                Case "string"
                    Me.Type = EType.STRING
                Case "number"
                    Me.Type = EType.NUMBER
                Case "date"
                    Me.Type = EType.DATE
            End Select
        End Sub
        Public Function GetTypeName() As String
            Select Case Me.Type
                Case EType.STRING
                    Return "文字列"
                Case EType.NUMBER
                    Return "数値"
                Case EType.DATE
                    Return "日付"
                Case Else
                    Return "---"
            End Select
        End Function
        Public Function GetDesc() As Hashtable
            Dim rtn As New Hashtable
            rtn("name") = Me.Name
            rtn("caption") = Me.Caption
            Select Case Me.Type
                Case EType.STRING
                    rtn("type") = "string"
                Case EType.NUMBER
                    rtn("type") = "number"
                Case EType.DATE
                    rtn("type") = "date"
                Case EType.UNKNOWN
                    rtn("type") = "unknown"
            End Select
            Return rtn
        End Function
    End Class
    ''' <summary>
    ''' 列一覧
    ''' </summary>
    Public Class Cols
        Inherits List(Of Col)
        ''' <summary>
        ''' Only AddCol keeps _Map in step with the list; inherited List members such as Add or
        ''' Remove bypass it, and GetByName and ContainsName then miss those changes.
        ''' </summary>
        Private _Map As New Dictionary(Of String, Col)
        Public Sub New()
        End Sub
        Public Sub New(ByVal desc As ArrayList)
            For Each cd As Object In desc
                AddCol(New Col(cd))
            Next
        End Sub
        ''' <summary>
        ''' Date gives DATE, types accepted by _IsNumberType give NUMBER, and everything else,
        ''' Boolean and Nothing included, gives STRING.
        ''' </summary>
        Public Sub AddCol(ByVal name As String, ByVal type As System.Type)
            Dim t As EType
            If type Is GetType(Date) Then
                t = EType.DATE
            ElseIf Fetch._IsNumberType(type) Then
                t = EType.NUMBER
            Else
                t = EType.STRING
            End If
            AddCol(name, t)
        End Sub
        Public Sub AddCol(ByVal name As String)
            AddCol(name, EType.UNKNOWN)
        End Sub
        Public Sub AddCol(ByVal name As String, ByVal type As EType)
            AddCol(New Col(name, type))
        End Sub
        ''' <summary>
        ''' Dictionary.Add throws for a duplicate or Nothing name, so column names must be unique
        ''' and non-Nothing.
        ''' </summary>
        Public Sub AddCol(ByVal col As Col)
            MyBase.Add(col)
            _Map.Add(col.Name, col)
        End Sub
        Public Function GetByName(ByVal name As String) As Col
            If _Map.ContainsKey(name) Then
                Return _Map(name)
            Else
                Return Nothing
            End If
        End Function
        Public Function ContainsName(ByVal name As String) As Boolean
            Return _Map.ContainsKey(name)
        End Function
        Public Function CreateDesignData() As Hashtable
            Return Me.CreateDesignData(New ArrayList)
        End Function
        ''' <summary>
        ''' データセット編集時の画面用データを返す
        ''' </summary>
        Public Function CreateDesignData(ByVal data As ArrayList) As Hashtable
            ' The key cols lists column names in list order; data holds the given rows, an empty
            ' ArrayList by default.
            Dim rtn As New Hashtable
            Dim cols As New ArrayList
            For Each col As Col In Me
                cols.Add(col.Name)
            Next
            rtn("cols") = cols
            rtn("data") = data
            Return rtn
        End Function
        Public Function GetDesc()
            Dim rtn As New ArrayList
            For Each col As Col In Me
                rtn.Add(col.GetDesc)
            Next
            Return rtn
        End Function
        ''' <summary>
        ''' 列のキャプションのみ引き継ぐ
        ''' </summary>
        Public Sub Preserve(ByVal cols As Cols)
            ' Captions flow into the argument: each column of cols whose name is also here takes
            ' this list's caption; types and this list stay unchanged.
            For Each col1 As Col In cols
                Dim col2 As Col = Me.GetByName(col1.Name)
                If col2 IsNot Nothing Then
                    col1.Caption = col2.Caption
                End If
            Next
        End Sub
    End Class
End Module
