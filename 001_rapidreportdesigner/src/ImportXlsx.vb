Imports NPOI.SS.UserModel
Imports NPOI.XSSF.UserModel

Namespace Global.rapidreport.importxlsx

    ''' <summary>
    ''' Takes an Excel sheet in as a report template: each non-empty cell (or merged range) up to the
    ''' sheet's last used row and column becomes a text element placed by the column widths and row
    ''' heights in points, with the cell's font size, bold, horizontal alignment and a frame when the
    ''' cell has borders. The paper follows the sheet's print setup (A3/A4/A5/B4/B5, landscape).
    ''' </summary>
    Public Class ImportXlsx

        ''' <summary>
        ''' Every side of the generated paper margin gets this value.
        ''' </summary>
        Public Const MARGIN As Integer = 20

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Builds a report descriptor with a caption, paper settings and one group that holds one
        ''' content. It first finds the used extent, then builds the edge tables and maps the merged
        ''' ranges, and then turns the cells into elements.
        ''' </summary>
        Public Function Import(ByVal workbook As XSSFWorkbook, ByVal sheet As XSSFSheet) As Hashtable
            Dim elements As New ArrayList
            Dim lastRow As Integer = sheet.LastRowNum
            ' Stays -1 when no row has cells; then xs holds only 0 and no cell is visited.
            Dim lastCol As Integer = -1
            For r As Integer = 0 To lastRow
                Dim row As IRow = sheet.GetRow(r)
                If row IsNot Nothing AndAlso row.LastCellNum > 0 Then
                    ' LastCellNum is one past the last cell index. For example, a row with cells A
                    ' to D gives 4, so lastCol becomes 3.
                    lastCol = Math.Max(lastCol, row.LastCellNum - 1)
                End If
            Next

            ' Left edge of each column and top edge of each row, in points.
            Dim xs As New List(Of Single) From {0}
            For c As Integer = 0 To lastCol
                ' 0.75 converts pixels to points at 96 dpi, so a 64-pixel column is 48 pt wide. xs
                ' ends with lastCol + 2 entries, which makes xs(c2 + 1) valid for the last column.
                xs.Add(xs(c) + sheet.GetColumnWidthInPixels(c) * 0.75F)
            Next
            Dim ys As New List(Of Single) From {0}
            For r As Integer = 0 To lastRow
                Dim row As IRow = sheet.GetRow(r)
                ' A row that was never created takes the sheet's default height.
                Dim h As Single = If(row IsNot Nothing, row.HeightInPoints, sheet.DefaultRowHeightInPoints)
                ys.Add(ys(r) + h)
            Next

            ' The first cell of a merged range stands for the whole range; the others are skipped.
            Dim merged As New Dictionary(Of String, NPOI.SS.Util.CellRangeAddress)
            Dim covered As New HashSet(Of String)
            For i As Integer = 0 To sheet.NumMergedRegions - 1
                Dim m = sheet.GetMergedRegion(i)
                ' Keys are "row,col" text; each merged range is looked up by its top-left cell.
                merged(m.FirstRow & "," & m.FirstColumn) = m
                For r As Integer = m.FirstRow To m.LastRow
                    For c As Integer = m.FirstColumn To m.LastColumn
                        If r <> m.FirstRow OrElse c <> m.FirstColumn Then
                            covered.Add(r & "," & c)
                        End If
                    Next
                Next
            Next

            Dim formatter As New DataFormatter()
            For r As Integer = 0 To lastRow
                Dim row As IRow = sheet.GetRow(r)
                If row Is Nothing Then
                    Continue For
                End If
                For c As Integer = 0 To lastCol
                    ' Non-top-left cells of a merged range were marked covered above and produce
                    ' nothing.
                    If covered.Contains(r & "," & c) Then
                        Continue For
                    End If
                    Dim cell As ICell = row.GetCell(c)
                    If cell Is Nothing Then
                        Continue For
                    End If
                    Dim text As String = _CellText(cell, formatter)
                    Dim framed As Boolean = _HasBorder(cell.CellStyle)
                    ' A cell with neither text nor border yields no element. An empty bordered
                    ' cell still becomes an empty framed box.
                    If String.IsNullOrEmpty(text) AndAlso Not framed Then
                        Continue For
                    End If
                    Dim r2 As Integer = r, c2 As Integer = c
                    If merged.ContainsKey(r & "," & c) Then
                        ' The far corner is clamped to the used extent so that xs and ys stay in
                        ' range. For example, a B2:D3 merge gives r=1, c=1, r2=2 and c2=3, so the
                        ' element spans xs(1) to xs(4) and ys(1) to ys(3).
                        r2 = Math.Min(lastRow, merged(r & "," & c).LastRow)
                        c2 = Math.Min(lastCol, merged(r & "," & c).LastColumn)
                    End If
                    elements.Add(_Element(workbook, cell, text, framed, xs(c), ys(r), xs(c2 + 1), ys(r2 + 1)))
                Next
            Next

            Dim paper As New Hashtable
            paper("type") = _PaperType(sheet.PrintSetup.PaperSize)
            paper("landscape") = sheet.PrintSetup.Landscape
            paper("margin") = New Hashtable From {{"top", MARGIN}, {"left", MARGIN}, {"bottom", MARGIN}, {"right", MARGIN}}
            Dim content As New Hashtable
            content("caption") = sheet.SheetName
            ' With no elements, the key is left out rather than set to an empty list.
            If elements.Count > 0 Then
                content("elements") = elements
            End If
            Dim report As New Hashtable
            report("caption") = sheet.SheetName
            report("paper") = paper
            report("group") = New Hashtable From {{"contents", New ArrayList From {content}}}
            Return report
        End Function

        ''' <summary>
        ''' For formulas, the cached result is used and nothing is recalculated. A cached number is
        ''' shown through Double.ToString, not through the cell's number format. Error or blank
        ''' results give Nothing, and so does any exception, which makes the cell count as empty.
        ''' </summary>
        Private Function _CellText(ByVal cell As ICell, ByVal formatter As DataFormatter) As String
            Try
                If cell.CellType = CellType.Formula Then
                    Select Case cell.CachedFormulaResultType
                        Case CellType.String
                            Return cell.StringCellValue
                        Case CellType.Numeric
                            Return cell.NumericCellValue.ToString()
                        Case CellType.Boolean
                            Return cell.BooleanCellValue.ToString()
                        Case Else
                            Return Nothing
                    End Select
                End If
                ' Other cell types are shown as DataFormatter renders them with the cell's data
                ' format.
                Return formatter.FormatCellValue(cell)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' A border on any one of the four sides counts as framed.
        ''' </summary>
        Private Function _HasBorder(ByVal style As ICellStyle) As Boolean
            If style Is Nothing Then
                Return False
            End If
            Return style.BorderTop <> BorderStyle.None OrElse style.BorderBottom <> BorderStyle.None OrElse
                   style.BorderLeft <> BorderStyle.None OrElse style.BorderRight <> BorderStyle.None
        End Function

        Private Function _Element(ByVal workbook As XSSFWorkbook, ByVal cell As ICell, ByVal text As String, ByVal framed As Boolean,
                                  ByVal x1 As Single, ByVal y1 As Single, ByVal x2 As Single, ByVal y2 As Single) As Hashtable
            Dim e As New Hashtable
            e("type") = "text"
            e("layout") = New Hashtable From {
                {"x1", _Round(x1)}, {"y1", _Round(y1)}, {"x2", _Round(x2)}, {"y2", _Round(y2)}
            }
            If Not String.IsNullOrEmpty(text) Then
                e("text") = text
            End If
            ' Every element is vertically centred, whatever the cell's vertical alignment.
            e("valign") = "center"
            Dim style As ICellStyle = cell.CellStyle
            If style IsNot Nothing Then
                Select Case style.Alignment
                    Case HorizontalAlignment.Center, HorizontalAlignment.CenterSelection
                        e("halign") = "center"
                    Case HorizontalAlignment.Right
                        e("halign") = "right"
                    ' Under General alignment, numeric cells are right-aligned; other cells get no
                    ' halign key.
                    Case HorizontalAlignment.General
                        If cell.CellType = CellType.Numeric Then
                            e("halign") = "right"
                        End If
                End Select
                Dim font As IFont = workbook.GetFontAt(style.FontIndex)
                If font IsNot Nothing Then
                    Dim f As New Hashtable
                    ' Size 11 is left out, so only sizes different from it are written.
                    If font.FontHeightInPoints > 0 AndAlso font.FontHeightInPoints <> 11 Then
                        f("size") = font.FontHeightInPoints
                    End If
                    If font.IsBold Then
                        f("bold") = True
                    End If
                    If f.Count > 0 Then
                        e("font") = f
                    End If
                End If
            End If
            If framed Then
                ' An empty rect table requests a frame; no border style or width is taken from the
                ' cell.
                e("rect") = New Hashtable
            End If
            Return e
        End Function

        Private Function _Round(ByVal v As Single) As Double
            ' Rounds to one decimal with .NET's default to-even rule, so 48.25 becomes 48.2.
            Return Math.Round(v, 1)
        End Function

        ''' <summary>The paper type from the print setup's paper size code; A4 otherwise.</summary>
        Private Function _PaperType(ByVal size As Short) As String
            ' Only the listed codes change the paper; any other code gives a4.
            Select Case size
                Case 8
                    Return "a3"
                Case 11
                    Return "a5"
                Case 12
                    Return "b4"
                Case 13
                    Return "b5"
                Case Else
                    Return "a4"
            End Select
        End Function

    End Class

End Namespace
