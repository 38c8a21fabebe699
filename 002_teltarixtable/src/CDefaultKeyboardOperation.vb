''' <summary>
''' Turns keystrokes on a UTable grid into focus moves, paging, editing and field clearing.
''' ProcessDialogKey handles keys while no editor is open. EditorProcessDialogKey handles them while
''' one is, ending the edit through table.LeaveEdit with the same "NEXT"/"PREV" strings that
''' LeaveEdit here switches on. Every focus move first sets table.FocusGrid to an edge of the
''' focused field's layout region and then searches from there, so FocusGrid is state that carries
''' between calls. Direction chooses whether next/prev scan across columns or down rows, and
''' LeaveOnLastField lets a scan that runs out of records pass focus to another control on the form.
''' </summary>
Public Class CDefaultKeyboardOperation
    Implements IKeyboardOperation

    Public Enum EDirection
        COL
        ROW
    End Enum
    ''' <summary>
    ''' COL makes next/prev walk along a grid row and wrap to the following row. ROW walks down a
    ''' column and wraps to the following column. Both continue into neighbouring records.
    ''' </summary>
    Public Direction As EDirection = EDirection.COL
    ''' <summary>
    ''' When False, Tab and Shift+Tab fall out of their Case blocks to Return False, so the form's
    ''' own tab handling applies.
    ''' </summary>
    Public NextAsTab As Boolean = False
    ''' <summary>
    ''' When a next/prev scan finds no further editable field in any record, focus moves to the next
    ''' or previous form control instead of staying on the current field.
    ''' </summary>
    Public LeaveOnLastField As Boolean = False

    ''' <summary>
    ''' Returns True when the table consumed the key and False to let default processing continue.
    ''' Shift+Return without a focused field, Tab keys with NextAsTab off, Delete and unlisted keys
    ''' all reach Return False.
    ''' </summary>
    Public Overridable Function ProcessDialogKey(ByVal key As Keys, ByVal table As UTable) As Boolean Implements IKeyboardOperation.ProcessDialogKey
        Select Case key
            Case Keys.Up, Keys.Down, Keys.Left, Keys.Right
                ' With no focused field, an arrow key only establishes the initial focus through
                ' EntryFocus and does not move anything.
                If table.FocusField Is Nothing Then
                    table.EntryFocus()
                Else
                    Select Case key
                        Case Keys.Up
                            prevRow(table)
                        Case Keys.Down
                            nextRow(table)
                        Case Keys.Left
                            prevCol(table)
                        Case Keys.Right
                            nextCol(table)
                    End Select
                End If

                Return True
            Case Keys.Home, Keys.End
                ' Home and End are reported as handled even when no field has focus.
                If Not table.FocusField Is Nothing Then
                    Select Case key
                        Case Keys.Home
                            startCol(table)
                        Case Keys.End
                            endCol(table)
                    End Select
                End If
                Return True
            Case Keys.Next
                ' Paging only scrolls by the vertical scrollbar's LargeChange; the focused field
                ' is not changed here.
                pageDown(table, table.VScrollBar)
                Return True
            Case Keys.Prior
                pageUp(table, table.VScrollBar)
                Return True
            Case Keys.Return
                ' If EntryFocus still leaves nothing focused, Return moves forward to the next
                ' control so the key is not lost inside the table.
                If table.FocusField Is Nothing Then
                    table.EntryFocus()
                    If table.FocusField Is Nothing Then
                        table.TopLevelControl.SelectNextControl(table, True, True, True, True)
                    End If
                Else
                    Dim cancel As Boolean = False
                    ' A handler can set cancel to True, which suppresses both opening an editor
                    ' and advancing to the next field.
                    table.RaiseFieldSelected(table.FocusField, cancel)

                    If Not cancel Then
                        ' A Nothing result is treated as no editor being opened, so Return then
                        ' behaves as a move to the next editable field.
                        If table.StartEditing(ChrW(0), False) Is Nothing Then
                            [next](table)
                        End If
                    End If
                End If
                Return True
            Case Keys.Shift Or Keys.Return
                ' Without a focused field this Case does not return, so Shift+Return falls through
                ' to Return False.
                If Not table.FocusField Is Nothing Then
                    prev(table)
                    If table.FocusField Is Nothing Then
                        table.TopLevelControl.SelectNextControl(table, False, True, True, True)
                    End If
                    Return True
                End If
            Case Keys.Tab
                If NextAsTab Then
                    If table.FocusField Is Nothing Then
                        table.EntryFocus()
                        If table.FocusField Is Nothing Then
                            table.TopLevelControl.SelectNextControl(table, True, True, True, True)
                        End If
                    Else
                        [next](table)
                    End If
                    Return True
                End If
            Case Keys.Shift Or Keys.Tab
                If NextAsTab Then
                    If Not table.FocusField Is Nothing Then
                        prev(table)
                        If table.FocusField Is Nothing Then
                            table.TopLevelControl.SelectNextControl(table, False, True, True, True)
                        End If
                        Return True
                    End If
                End If
            ' Clears the field only when RaiseEditStarting answers ALLOW. The key still returns
            ' False either way.
            Case Keys.Delete
                If Not table.FocusField Is Nothing Then
                    If table.RaiseEditStarting(table.FocusField) = UTable.CSetting.EEditable.ALLOW Then
                        table.FocusField.Clear()
                    End If
                End If
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Return and Shift+Return always end the edit, the Tab pair only when NextAsTab is set. Every
    ''' other key returns False, so the editor keeps it.
    ''' </summary>
    Public Overloads Function EditorProcessDialogKey(ByVal key As Keys, ByVal table As UTable) As Boolean Implements IKeyboardOperation.EditorProcessDialogKey
        Select Case key
            Case Keys.Return
                table.LeaveEdit("NEXT")
                Return True
            Case Keys.Shift Or Keys.Return
                table.LeaveEdit("PREV")
                Return True
            Case Keys.Tab
                If NextAsTab Then
                    table.LeaveEdit("NEXT")
                    Return True
                End If
            Case Keys.Shift Or Keys.Tab
                If NextAsTab Then
                    table.LeaveEdit("PREV")
                    Return True
                End If
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Any direction string other than these six leaves the focus where it is.
    ''' </summary>
    Public Overridable Overloads Sub LeaveEdit(ByVal direction As String, ByVal table As UTable) Implements IKeyboardOperation.LeaveEdit
        Select Case direction
            Case "UP"
                prevRow(table)
            Case "DOWN"
                nextRow(table)
            Case "LEFT"
                prevCol(table)
            Case "RIGHT"
                nextCol(table)
            Case "NEXT"
                [next](table)
            Case "PREV"
                prev(table)
        End Select
    End Sub

    Protected Overridable Sub nextRow(ByVal table As UTable)
        ' The search starts from the field's EndRow, so a field spanning several rows is left from
        ' its bottom edge and not re-found. The column already in FocusGrid is kept. When no field
        ' is found, focus stays put.
        table.FocusGrid.Row = table.FocusField.Desc.Layout.EndRow
        Dim field As UTable.CField = UTable.GetNextRowField(table.FocusGrid, table.FocusRecord)
        If Not field Is Nothing Then
            table.MoveFocusField(field)
        End If
    End Sub

    Protected Overridable Sub prevRow(ByVal table As UTable)
        ' Searches upward from the field's top row, so the step leaves the field's region.
        table.FocusGrid.Row = table.FocusField.Desc.Layout.Row
        Dim field As UTable.CField = UTable.GetPrevRowField(table.FocusGrid, table.FocusRecord)
        If Not field Is Nothing Then
            table.MoveFocusField(field)
        End If
    End Sub

    Protected Overridable Sub nextCol(ByVal table As UTable)
        ' Searches rightward from the field's EndCol, so a multi-column field is stepped past in
        ' one press.
        table.FocusGrid.Col = table.FocusField.Desc.Layout.EndCol
        Dim field As UTable.CField = UTable.GetNextColField(table.FocusGrid, table.FocusRecord)
        If Not field Is Nothing Then
            table.MoveFocusField(field)
        End If
    End Sub

    Protected Overridable Sub prevCol(ByVal table As UTable)
        ' Searches leftward from the field's first column.
        table.FocusGrid.Col = table.FocusField.Desc.Layout.Col
        Dim field As UTable.CField = UTable.GetPrevColField(table.FocusGrid, table.FocusRecord)
        If Not field Is Nothing Then
            table.MoveFocusField(field)
        End If
    End Sub

    Protected Overridable Sub startCol(ByVal table As UTable)
        table.FocusGrid.Col = table.FocusField.Desc.Layout.Col
        ' Searching forward from column -1, one before the first column, finds the first field in
        ' the current grid row.
        Dim field As UTable.CField = UTable.GetNextColField(New UTable.CGrid.CPoint(table.FocusGrid.Row, -1), table.FocusRecord)
        If Not field Is Nothing Then
            table.MoveFocusField(field)
        End If
    End Sub

    Protected Overridable Sub endCol(ByVal table As UTable)
        table.FocusGrid.Col = table.FocusField.Desc.Layout.Col
        ' Searching backward from Cols.Count, one past the last column, finds the last field in
        ' the current grid row.
        Dim field As UTable.CField = UTable.GetPrevColField(New UTable.CGrid.CPoint(table.FocusGrid.Row, table.Cols.Count), table.FocusRecord)
        If Not field Is Nothing Then
            table.MoveFocusField(field)
        End If
    End Sub

    Protected Overridable Sub pageDown(ByVal table As UTable, ByVal scrollBar As ScrollBar)
        ' Requests Value plus LargeChange, for example 40 + 10 = 50. Any limiting to the
        ' scrollbar's range is left to SetScrollValue.
        table.SetScrollValue(scrollBar, scrollBar.Value + scrollBar.LargeChange)
    End Sub

    Protected Overridable Sub pageUp(ByVal table As UTable, ByVal scrollBar As ScrollBar)
        table.SetScrollValue(scrollBar, scrollBar.Value - scrollBar.LargeChange)
    End Sub

    ''' <summary>
    ''' Scans cell by cell from the focused field toward later positions, crossing into following
    ''' records through LayoutCache.NextRecord. It focuses the first editable field found.
    ''' </summary>
    Protected Overridable Sub [next](ByVal table As UTable)
        Select Case Direction
            Case EDirection.COL
                ' Starts from the field's last column so the first increment leaves it. A field at
                ' Col 2 with Cols 3 sets column 4, and the scan begins at column 5.
                table.FocusGrid.Col = table.FocusField.Desc.Layout.Col + table.FocusField.Desc.Layout.Cols - 1
                Dim pos As UTable.CGrid.CPoint = New UTable.CGrid.CPoint(table.FocusGrid.Row, table.FocusGrid.Col)
                Dim record As UTable.CRecord = table.FocusRecord
                Do
                    pos.Col += 1
                    ' With 5 columns, position (0,4) steps to (1,0).
                    If pos.Col >= record.Table.Cols.Count Then
                        pos.Col = 0
                        pos.Row += 1
                    End If
                    ' Past the record's last row, the scan restarts at (0,0) of the next record.
                    ' If there is no next record, the check below ends the loop.
                    If pos.Row >= record.Rows.Count Then
                        pos.Col = 0
                        pos.Row = 0
                        record = record.LayoutCache.NextRecord
                    End If
                    If record Is Nothing Then
                        Exit Do
                    End If

                    ' Positions where FindEditableField returns Nothing, such as empty or
                    ' non-editable cells, are skipped and the scan continues.
                    Dim field As UTable.CField = UTable.FindEditableField(pos, record)
                    If Not field Is Nothing Then
                        table.FocusField = field
                        Return
                    End If
                Loop
            Case EDirection.ROW
                ' Mirrors the COL case with rows and columns swapped. It starts from the field's
                ' bottom row, and in a record with 3 rows, (2,1) steps to (0,2).
                table.FocusGrid.Row = table.FocusField.Desc.Layout.Row + table.FocusField.Desc.Layout.Rows - 1
                Dim pos As UTable.CGrid.CPoint = New UTable.CGrid.CPoint(table.FocusGrid.Row, table.FocusGrid.Col)
                Dim record As UTable.CRecord = table.FocusRecord
                Do
                    pos.Row += 1
                    If pos.Row >= record.Rows.Count Then
                        pos.Col += 1
                        pos.Row = 0
                    End If
                    If pos.Col >= record.Table.Cols.Count Then
                        pos.Col = 0
                        pos.Row = 0
                        record = record.LayoutCache.NextRecord
                    End If
                    If record Is Nothing Then
                        Exit Do
                    End If

                    Dim field As UTable.CField = UTable.FindEditableField(pos, record)
                    If Not field Is Nothing Then
                        table.FocusField = field
                        Return
                    End If
                Loop
        End Select

        ' Reached only when no later editable field exists. Focus stays on the current field
        ' unless LeaveOnLastField hands it forward.
        If Not table.TopLevelControl Is Nothing Then
            If LeaveOnLastField Then
                table.TopLevelControl.SelectNextControl(table, True, True, True, True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Mirrors next, scanning toward earlier positions and crossing into earlier records through
    ''' LayoutCache.PrevRecord.
    ''' </summary>
    Protected Overridable Sub prev(ByVal table As UTable)
        Select Case Direction
            Case EDirection.COL
                ' Starts from the field's first column so the first decrement leaves the field.
                table.FocusGrid.Col = table.FocusField.Desc.Layout.Col
                Dim pos As UTable.CGrid.CPoint = New UTable.CGrid.CPoint(table.FocusGrid.Row, table.FocusGrid.Col)
                Dim record As UTable.CRecord = table.FocusRecord
                Do
                    pos.Col -= 1
                    If pos.Col < 0 Then
                        ' With 5 columns, position (1,0) steps back to (0,4).
                        pos.Col = table.Cols.Count - 1
                        pos.Row -= 1
                    End If
                    If pos.Row < 0 Then
                        ' Before row 0, the scan continues at the last cell of the previous
                        ' record. If there is none, the loop ends.
                        record = record.LayoutCache.PrevRecord
                        If record Is Nothing Then
                            Exit Do
                        End If
                        pos.Col = table.Cols.Count - 1
                        pos.Row = record.Rows.Count - 1
                    End If

                    Dim field As UTable.CField = UTable.FindEditableField(pos, record)
                    If Not field Is Nothing Then
                        table.FocusField = field
                        Return
                    End If
                Loop
            Case EDirection.ROW
                table.FocusGrid.Row = table.FocusField.Desc.Layout.Row
                Dim pos As UTable.CGrid.CPoint = New UTable.CGrid.CPoint(table.FocusGrid.Row, table.FocusGrid.Col)
                Dim record As UTable.CRecord = table.FocusRecord
                Do
                    pos.Row -= 1
                    If pos.Row < 0 Then
                        ' Stepping above row 0 moves to the bottom of the previous column, using
                        ' the current record's row count.
                        pos.Col -= 1
                        pos.Row = record.Rows.Count - 1
                    End If
                    If pos.Col < 0 Then
                        record = record.LayoutCache.PrevRecord
                        If record Is Nothing Then
                            Exit Do
                        End If
                        pos.Col = table.Cols.Count - 1
                        pos.Row = record.Rows.Count - 1
                    End If

                    Dim field As UTable.CField = UTable.FindEditableField(pos, record)
                    If Not field Is Nothing Then
                        table.FocusField = field
                        Return
                    End If
                Loop
        End Select

        ' Reached only when no earlier editable field exists; LeaveOnLastField then moves focus to
        ' the preceding control.
        If LeaveOnLastField Then
            table.TopLevelControl.SelectNextControl(table, False, True, True, True)
        End If
    End Sub
End Class
