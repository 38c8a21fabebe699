Imports System.ComponentModel

Partial Public Class UTable
    Inherits Control

#Region "focus"
    ''' <summary>
    ''' Setting it leaves the old field and enters the new one: Entering may cancel, then Leave,
    ''' RecordEnter and ContentEnter when they change, Enter. The selected range is dropped and the
    ''' field scrolled into view.
    ''' </summary>
    Public Property FocusField() As CField
        Get
            Return _FocusField
        End Get
        Set(ByVal value As CField)
            setFocusField(value, True)
        End Set
    End Property

    ''' <summary>
    ''' Moves the focus like FocusField, but keeps the row and column of FocusGrid, the cell the
    ''' keyboard moves from, where the new field covers them, so that moving up and down through a
    ''' wide field comes back to the remembered column.
    ''' </summary>
    Public Sub MoveFocusField(ByVal field As CField)
        setFocusField(field, False)
    End Sub

    Private Sub setFocusField(ByVal value As CField, ByVal resetGrid As Boolean)
        If value Is _FocusField Then Return
        Using RenderBlock()
            If Me.Editor IsNot Nothing Then FinishEdit()
            If value IsNot Nothing Then
                Dim cancel As Boolean = False
                value.raiseEntering(cancel)
                RaiseEvent FieldEntering(value, cancel)
                If cancel Then Return
            End If
            Dim old As CField = _FocusField
            If old IsNot Nothing Then
                old.raiseLeave()
                RaiseEvent FieldLeave(old)
            End If
            _FocusField = value
            _SelectRange = Nothing
            If value IsNot Nothing Then
                Dim l As CGrid.CRegion = value.Desc.Layout
                If l IsNot Nothing Then
                    If resetGrid OrElse FocusGrid.Row < l.Row OrElse FocusGrid.Row > l.BottomRow Then FocusGrid.Row = l.Row
                    If resetGrid OrElse FocusGrid.Col < l.Col OrElse FocusGrid.Col > l.RightCol Then FocusGrid.Col = l.Col
                End If
                If old Is Nothing OrElse old.Record IsNot value.Record Then raiseRecordEnter(value.Record)
                If old Is Nothing OrElse old.Content IsNot value.Content Then value.Content.raiseEnter()
                value.raiseEnter()
                RaiseEvent FieldEnter(value)
                ScrollTo(value)
                If Me.Focused Then imeSetUp(value)
            End If
        End Using
    End Sub

    Public Function FocusRecord() As CRecord
        If _FocusField Is Nothing Then Return Nothing
        Return _FocusField.Record
    End Function

    ''' <summary>
    ''' A press on a focusable field other than the focused one moves the focus there and is used
    ''' up (False is returned only for a press on the focused field, which then reaches the field's
    ''' own handlers). Shift with the left button selects the range from the focused field.
    ''' </summary>
    Private Function focus_MouseDown(ByVal e As MouseEventArgs) As Boolean
        Dim cache As CRenderCache.CField = RenderCache.FindField(e.Location)
        If cache Is Nothing OrElse Not cache.Field.Focusable Then Return False
        Dim field As CField = cache.Field
        If e.Button = MouseButtons.Left AndAlso (Control.ModifierKeys And Keys.Shift) = Keys.Shift _
            AndAlso Setting.UserRangeSelectable AndAlso FocusField IsNot Nothing _
            AndAlso field.TopLevelContent Is FocusField.TopLevelContent Then
            SelectRange = CreateRange(FocusField, field)
            _RangeDragging = True
            Return True
        End If
        If e.Button = MouseButtons.Left AndAlso Setting.UserRangeSelectable Then _RangeDragging = True
        If field Is FocusField Then
            SelectRange = Nothing
            Return False
        End If
        FocusField = field
        Return True
    End Function

    ''' <summary>
    ''' Sets the input method for the field. The IME context calls of MAPI are Windows-only and
    ''' are not made elsewhere.
    ''' </summary>
    Private Sub imeSetUp(ByVal field As CField)
        imeSetUpFlag = True
        Try
            Dim mode As ImeMode = field.Desc.Provider.ImeMode()
            If Me.ImeMode <> mode Then Me.ImeMode = mode
        Catch ex As Exception
        Finally
            imeSetUpFlag = False
        End Try
    End Sub
#End Region

#Region "range"
    ''' <summary>
    ''' Setting it re-renders; Nothing drops the range.
    ''' </summary>
    Public Property SelectRange() As CRange
        Get
            Return _SelectRange
        End Get
        Set(ByVal value As CRange)
            Using RenderBlock()
                _SelectRange = value
            End Using
        End Set
    End Property

    ''' <summary>
    ''' A range is a rectangle of cells of one top-level content, counted in its selectable rows
    ''' and the table's selectable columns; start is where it was begun, end where it was extended
    ''' to.
    ''' </summary>
    Public Class CRange
        Public Table As UTable
        Public TopContent As CContent
        Public StartRow, StartCol, EndRow, EndCol As Integer
        Public TopRow, BottomRow, LeftCol, RightCol As Integer
        Private _matrix As List(Of List(Of CField))
        Private _included As HashSet(Of CField)

        Public Sub New(ByVal content As CContent, ByVal startRow As Integer, ByVal startCol As Integer, ByVal endRow As Integer, ByVal endCol As Integer)
            Me.TopContent = content.TopLevelContent()
            Me.Table = content.Table
            Me.StartRow = startRow : Me.StartCol = startCol
            Me.EndRow = endRow : Me.EndCol = endCol
            Me.TopRow = Math.Min(startRow, endRow) : Me.BottomRow = Math.Max(startRow, endRow)
            Me.LeftCol = Math.Min(startCol, endCol) : Me.RightCol = Math.Max(startCol, endCol)
        End Sub

        ''' <summary>
        ''' The fields of the range row by row. A field covering several cells is listed once, at
        ''' its first cell; the other cells hold Nothing, as do cells without a field.
        ''' </summary>
        Public Function FieldMatrix() As List(Of List(Of CField))
            If _matrix Is Nothing Then
                _matrix = New List(Of List(Of CField))()
                _included = New HashSet(Of CField)()
                Dim rows As List(Of CGrid) = TopContent.LayoutCache.SelectableRows
                Dim cols As List(Of CGrid) = Table.LayoutCache.SelectableCols
                For r As Integer = TopRow To Math.Min(BottomRow, rows.Count - 1)
                    Dim line As New List(Of CField)()
                    Dim rec As CRecord = rows(r).Record
                    Dim ri As Integer = rows(r).Index()
                    For c As Integer = LeftCol To Math.Min(RightCol, cols.Count - 1)
                        Dim f As CField = rec.FindField(ri, cols(c).Index())
                        If f IsNot Nothing AndAlso _included.Add(f) Then
                            line.Add(f)
                        Else
                            line.Add(Nothing)
                        End If
                    Next
                    _matrix.Add(line)
                Next
            End If
            Return _matrix
        End Function

        Public Function IsInclude(ByVal field As CField) As Boolean
            FieldMatrix()
            Return _included.Contains(field)
        End Function

        ''' <summary>
        ''' Clears the focusable, editable fields of the range as one undo step.
        ''' </summary>
        Public Sub FieldsClear()
            Using Table.RenderBlock()
                Using Table.EditBlock()
                    For Each line As List(Of CField) In FieldMatrix()
                        For Each f As CField In line
                            If f IsNot Nothing AndAlso f.Focusable AndAlso f.Editable = EAllow.ALLOW Then
                                f.Clear()
                            End If
                        Next
                    Next
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' The end cell, in the top-level content's coordinates.
        ''' </summary>
        Public Function EndRect() As Rectangle
            Dim rows As List(Of CGrid) = TopContent.LayoutCache.SelectableRows
            Dim cols As List(Of CGrid) = Table.LayoutCache.SelectableCols
            If EndRow < 0 OrElse EndRow >= rows.Count OrElse EndCol < 0 OrElse EndCol >= cols.Count Then Return New Rectangle()
            Dim row As CGrid = rows(EndRow)
            Dim col As CGrid = cols(EndCol)
            Return New Rectangle(Table.Cols.GetLocation(col.Index()), TopContent.LayoutCache.SelectableRowsPos(EndRow), col.Size, row.Size)
        End Function

        Public Sub ScrollToEnd()
            If TopContent Is Table.Content Then
                Table.ScrollTo(EndRect())
            Else
                Table.HScrollTo(EndRect())
            End If
        End Sub
    End Class

    Public Function CreateRange(ByVal content As CContent, ByVal startRow As Integer, ByVal startCol As Integer, ByVal endRow As Integer, ByVal endCol As Integer) As CRange
        UpdateLayout()
        Return New CRange(content, startRow, startCol, endRow, endCol)
    End Function

    ''' <summary>
    ''' The cells of the field.
    ''' </summary>
    Public Function CreateRange(ByVal field As CField) As CRange
        Return CreateRange(field, field)
    End Function

    ''' <summary>
    ''' From the first cell of field1 to the last cell of field2 (or the reverse when field2 lies
    ''' before field1). Nothing when either is not shown.
    ''' </summary>
    Public Function CreateRange(ByVal field1 As CField, ByVal field2 As CField) As CRange
        If field1 Is Nothing OrElse field2 Is Nothing OrElse field1.Desc.Layout Is Nothing OrElse field2.Desc.Layout Is Nothing Then Return Nothing
        UpdateLayout()
        Dim s1 As Point = cellIndex(field1, False)
        Dim e1 As Point = cellIndex(field1, True)
        Dim s2 As Point = cellIndex(field2, False)
        Dim e2 As Point = cellIndex(field2, True)
        If s1.X < 0 OrElse s2.X < 0 OrElse s1.Y < 0 OrElse s2.Y < 0 Then Return Nothing
        Dim sr As Integer = s1.Y, er As Integer = e2.Y, sc As Integer = s1.X, ec As Integer = e2.X
        If s2.Y < s1.Y Then sr = e1.Y : er = s2.Y
        If s2.X < s1.X Then sc = e1.X : ec = s2.X
        Return New CRange(field1.TopLevelContent, sr, sc, er, ec)
    End Function

    ''' <summary>
    ''' All cells of the record's rows.
    ''' </summary>
    Public Function CreateRange(ByVal record As CRecord) As CRange
        UpdateLayout()
        Dim rows As List(Of CGrid) = record.TopLevelContent.LayoutCache.SelectableRows
        Dim first As Integer = -1, last As Integer = -1
        For Each g As CGrid In record.Rows
            Dim i As Integer = rows.IndexOf(g)
            If i >= 0 Then
                If first < 0 Then first = i
                last = i
            End If
        Next
        If first < 0 OrElse LayoutCache.SelectableCols.Count = 0 Then Return Nothing
        Return New CRange(record.TopLevelContent, first, 0, last, LayoutCache.SelectableCols.Count - 1)
    End Function

    ''' <summary>
    ''' All cells of the content.
    ''' </summary>
    Public Function CreateRange(ByVal content As CContent) As CRange
        UpdateLayout()
        Dim top As CContent = content.TopLevelContent
        If top.LayoutCache.SelectableRows.Count = 0 OrElse LayoutCache.SelectableCols.Count = 0 Then Return Nothing
        Return New CRange(top, 0, 0, top.LayoutCache.SelectableRows.Count - 1, LayoutCache.SelectableCols.Count - 1)
    End Function

    ''' <summary>
    ''' The selectable column (X) and row (Y) of the field's first or last shown cell; -1 when it
    ''' has none.
    ''' </summary>
    Private Function cellIndex(ByVal field As CField, ByVal last As Boolean) As Point
        Dim rows As List(Of CGrid) = field.TopLevelContent.LayoutCache.SelectableRows
        Dim cols As List(Of CGrid) = LayoutCache.SelectableCols
        Dim l As CGrid.CRegion = field.Desc.Layout
        Dim r As Integer = -1, c As Integer = -1
        For i As Integer = 0 To l.Rows - 1
            Dim k As Integer = If(last, l.Row + l.Rows - 1 - i, l.Row + i)
            If k < field.Record.Rows.Count Then r = rows.IndexOf(field.Record.Rows(k))
            If r >= 0 Then Exit For
        Next
        For i As Integer = 0 To l.Cols - 1
            Dim k As Integer = If(last, l.Col + l.Cols - 1 - i, l.Col + i)
            If k < Me.Cols.Count Then c = cols.IndexOf(Me.Cols(k))
            If c >= 0 Then Exit For
        Next
        Return New Point(c, r)
    End Function

    ''' <summary>
    ''' While the left button is held after a press on a field, the range follows the pointer.
    ''' </summary>
    Private Function range_MouseMove(ByVal e As MouseEventArgs) As Boolean
        If Not _RangeDragging OrElse e.Button <> MouseButtons.Left OrElse FocusField Is Nothing Then Return False
        Dim cache As CRenderCache.CField = RenderCache.FindField(e.Location)
        If cache Is Nothing OrElse cache.Field.TopLevelContent IsNot FocusField.TopLevelContent Then Return True
        rangeTo(cache.Field)
        Return True
    End Function

    Private Sub rangeTo(ByVal field As CField)
        If field Is FocusField AndAlso SelectRange Is Nothing Then Return
        Dim r As CRange = CreateRange(FocusField, field)
        If r Is Nothing Then Return
        If field Is FocusField Then r = Nothing
        If SelectRange Is Nothing OrElse r Is Nothing OrElse SelectRange.EndRow <> r.EndRow OrElse SelectRange.EndCol <> r.EndCol OrElse SelectRange.StartRow <> r.StartRow OrElse SelectRange.StartCol <> r.StartCol Then
            SelectRange = r
        End If
    End Sub

    ''' <summary>
    ''' Ends the range drag; True (the release is used up) when a range was made.
    ''' </summary>
    Private Function range_MouseUp(ByVal e As MouseEventArgs) As Boolean
        If Not _RangeDragging Then Return False
        _RangeDragging = False
        Return SelectRange IsNot Nothing AndAlso e.Button = MouseButtons.Left
    End Function

    Private Sub range_LostFocus(ByVal e As EventArgs)
        _RangeDragging = False
    End Sub

    ''' <summary>
    ''' While a range is dragged beyond the shown area, scrolls by dx, dy steps and extends the
    ''' range to the field under the pointer.
    ''' </summary>
    Private Function range_DraggingOverflow(ByVal dx As Integer, ByVal dy As Integer) As Boolean
        If Not _RangeDragging OrElse FocusField Is Nothing OrElse (Control.MouseButtons And MouseButtons.Left) = 0 Then Return False
        Using RenderBlock()
            If dy <> 0 AndAlso FocusField.TopLevelContent Is Content Then SetVScrollValue(VScrollBar.Value + dy * VScrollBar.SmallChange)
            If dx <> 0 Then SetHScrollValue(HScrollBar.Value + dx * HScrollBar.SmallChange)
        End Using
        Dim p As Point = PointToClient(Control.MousePosition)
        p.X = Math.Max(0, Math.Min(p.X, contentColSize() - 1))
        p.Y = Math.Max(HeaderContent.LayoutCache.RowsSize, Math.Min(p.Y, HeaderContent.LayoutCache.RowsSize + contentRowSize() - 1))
        Dim cache As CRenderCache.CField = RenderCache.FindField(p)
        If cache IsNot Nothing AndAlso cache.Field.TopLevelContent Is FocusField.TopLevelContent Then rangeTo(cache.Field)
        Return True
    End Function
#End Region

#Region "record drag"
    ''' <summary>
    ''' A left press on a draggable field starts dragging its record; RecordDragStarting may
    ''' cancel. The moves made while dragging become one undo step.
    ''' </summary>
    Private Sub recordDrag_MouseDown(ByVal field As CField, ByVal location As Point, ByVal e As MouseEventArgs)
        If e.Button <> MouseButtons.Left OrElse Not field.Desc.Provider.Draggable() Then Return
        If field.TopLevelContent Is HeaderContent Then Return
        Dim cancel As Boolean = False
        RaiseEvent RecordDragStarting(field.Record, cancel)
        If cancel Then Return
        Using RenderBlock()
            DraggingRecord = field.Record
            draggingEditBlock = EditBlock()
        End Using
    End Sub

    Private Sub recordDrag_MouseMove(ByVal e As MouseEventArgs)
        If DraggingRecord Is Nothing Then Return
        Dim cache As CRenderCache.CField = RenderCache.FindField(e.Location)
        If cache IsNot Nothing Then recordDragTo(cache.Field.Record)
    End Sub

    ''' <summary>
    ''' Moves the dragged record to the place of target when target is a record of the same
    ''' content (or holds one below it).
    ''' </summary>
    Private Sub recordDragTo(ByVal target As CRecord)
        Dim r As CRecord = target
        While r IsNot Nothing AndAlso r.Content IsNot DraggingRecord.Content
            r = r.Content.ParentRecord
        End While
        If r Is Nothing OrElse r Is DraggingRecord Then Return
        Dim i As Integer = r.Index()
        DraggingRecord.Content.MoveRecord(DraggingRecord, i)
        RaiseEvent RecordDragging(DraggingRecord, i)
    End Sub

    Private Sub recordDrag_MouseUp(ByVal e As MouseEventArgs)
        If DraggingRecord Is Nothing Then Return
        Dim record As CRecord = DraggingRecord
        Using RenderBlock()
            DraggingRecord = Nothing
            If draggingEditBlock IsNot Nothing Then
                draggingEditBlock.Dispose()
                draggingEditBlock = Nothing
            End If
        End Using
        RaiseEvent RecordDragFinished(record)
    End Sub

    Private Sub recordDrag_DraggingOverflow(ByVal dx As Integer, ByVal dy As Integer)
        If DraggingRecord Is Nothing OrElse dy = 0 Then Return
        SetVScrollValue(VScrollBar.Value + dy * VScrollBar.SmallChange)
        Dim p As Point = PointToClient(Control.MousePosition)
        p.Y = Math.Max(HeaderContent.LayoutCache.RowsSize, Math.Min(p.Y, HeaderContent.LayoutCache.RowsSize + contentRowSize() - 1))
        Dim cache As CRenderCache.CField = RenderCache.FindField(p)
        If cache IsNot Nothing Then recordDragTo(cache.Field.Record)
    End Sub
#End Region

#Region "clipboard"
    ''' <summary>
    ''' Copies the selected range (cells by tab, rows by CR LF) or else the focused field.
    ''' </summary>
    Public Sub ClipboardCopy()
        If SelectRange IsNot Nothing Then
            Dim text As String = ClipboardText(SelectRange)
            If text.Length > 0 Then System.Windows.Forms.Clipboard.SetText(text)
        ElseIf FocusField IsNot Nothing Then
            FocusField.ClipboardCopy()
        End If
    End Sub

    ''' <summary>
    ''' The text ClipboardCopy puts on the clipboard for range.
    ''' </summary>
    Public Shared Function ClipboardText(ByVal range As CRange) As String
        Dim sb As New System.Text.StringBuilder()
        For Each line As List(Of CField) In range.FieldMatrix()
            Dim cells As New List(Of String)()
            For Each f As CField In line
                If f Is Nothing Then
                    cells.Add("")
                Else
                    cells.Add(_SanitizeClipboard(f.Desc.Provider.Clipboard(f)))
                End If
            Next
            sb.Append(String.Join(ControlChars.Tab, cells)).Append(ControlChars.CrLf)
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Pastes the clipboard text from the first cell of the selected range, or of the focused
    ''' field, on across and down. Only focusable, editable fields take a value. With addRecord,
    ''' records are added to the content when the text has more lines than there are rows.
    ''' </summary>
    Public Sub ClipboardPaste(ByVal addRecord As Boolean)
        If Not System.Windows.Forms.Clipboard.ContainsText Then Exit Sub
        ClipboardPaste(System.Windows.Forms.Clipboard.GetText(), addRecord)
    End Sub

    Public Sub ClipboardPaste(ByVal text As String, ByVal addRecord As Boolean)
        Dim values As List(Of List(Of String)) = _ParseClipboard(text)
        If values.Count = 0 Then Exit Sub
        Dim range As CRange = SelectRange
        If range Is Nothing Then range = CreateRange(FocusField)
        If range Is Nothing Then Exit Sub
        Using RenderBlock()
            Using EditBlock()
                Dim top As CContent = range.TopContent
                For i As Integer = 0 To values.Count - 1
                    Dim r As Integer = range.TopRow + i
                    If r >= top.LayoutCache.SelectableRows.Count Then
                        If Not addRecord OrElse top.RecordProvider Is Nothing Then Exit For
                        If top.AddRecord() Is Nothing Then Exit For
                        UpdateLayout()
                        If r >= top.LayoutCache.SelectableRows.Count Then Exit For
                    End If
                    Dim grid As CGrid = top.LayoutCache.SelectableRows(r)
                    Dim cols As List(Of CGrid) = LayoutCache.SelectableCols
                    For j As Integer = 0 To values(i).Count - 1
                        Dim c As Integer = range.LeftCol + j
                        If c >= cols.Count Then Exit For
                        Dim f As CField = grid.Record.FindField(grid.Index(), cols(c).Index())
                        If f IsNot Nothing AndAlso f.Focusable AndAlso f.Editable = EAllow.ALLOW Then
                            f.Desc.Provider.Clipboard(f) = values(i)(j)
                        End If
                    Next
                Next
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Splits clipboard text into lines (CR LF or LF) and cells (tab). A cell starting with a quote
    ''' runs to the closing quote, may hold line breaks, and has "" for a quote. A last empty line
    ''' is dropped, so "a" + CR LF is one line of one cell.
    ''' </summary>
    Protected Shared Function _ParseClipboard(ByVal text As String) As List(Of List(Of String))
        Dim ret As New List(Of List(Of String))()
        If String.IsNullOrEmpty(text) Then Return ret
        Dim line As New List(Of String)()
        Dim cell As New System.Text.StringBuilder()
        Dim i As Integer = 0
        Dim cellStart As Boolean = True
        While i < text.Length
            Dim ch As Char = text(i)
            If cellStart AndAlso ch = """"c Then
                i += 1
                While i < text.Length
                    If text(i) = """"c Then
                        If i + 1 < text.Length AndAlso text(i + 1) = """"c Then
                            cell.Append(""""c) : i += 2
                        Else
                            i += 1 : Exit While
                        End If
                    Else
                        cell.Append(text(i)) : i += 1
                    End If
                End While
                cellStart = False
                Continue While
            End If
            cellStart = False
            If ch = ControlChars.Tab Then
                line.Add(cell.ToString()) : cell.Clear() : cellStart = True
            ElseIf ch = ControlChars.Cr OrElse ch = ControlChars.Lf Then
                If ch = ControlChars.Cr AndAlso i + 1 < text.Length AndAlso text(i + 1) = ControlChars.Lf Then i += 1
                line.Add(cell.ToString()) : cell.Clear() : cellStart = True
                ret.Add(line) : line = New List(Of String)()
            Else
                cell.Append(ch)
            End If
            i += 1
        End While
        If Not cellStart OrElse line.Count > 0 Then
            line.Add(cell.ToString())
            ret.Add(line)
        End If
        Return ret
    End Function
#End Region

End Class
