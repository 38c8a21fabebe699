''' <summary>
''' Translates keystrokes on a UTable into focus moves, range selection, delete, clipboard and
''' undo/redo actions, with the public fields switching each feature on or off. The host passes keys
''' through IsInputKey and ProcessDialogKey. ProcessDialogKey tries three handlers in turn: a
''' field-selected handler for Enter, then the start-edit key, then the key map in processKey.
''' LeaveEdit runs the same moves when an editor hands focus back. Moves read and write the table's
''' FocusField, FocusGrid and SelectRange. The row and column searches walk the grid one position at
''' a time and cross into neighbouring records through each record's layout cache. Field and control
''' moves first raise table events, and a handler that sets the handled flag replaces the built-in
''' step.
''' </summary>
Public Class CKeyboardOperation

    ''' <summary>
    ''' Behaviors for Enter and Tab. The last three names are aliases that share the values of NONE,
    ''' NEXT_CONTROL and NEXT_RECORD, so Select Case treats each alias exactly like its target. NONE
    ''' matches no branch in tabEnter or tabEnterPrev, so once a focus field exists the key is
    ''' consumed without moving focus.
    ''' </summary>
    Public Enum EBehavior
        [NONE]
        NEXT_FIELD
        NEXT_EDITABLE_FIELD
        NEXT_RECORD
        NEXT_CONTROL
        LEAVE_SELECT = [NONE]
        Move2Control = NEXT_CONTROL
        ROW = NEXT_RECORD
    End Enum

    ''' <summary>
    ''' With the default NEXT_RECORD, Enter jumps to the same field key in the following record, and
    ''' Shift+Enter goes to the same field in the previous record.
    ''' </summary>
    Public EnterBehavior As EBehavior = EBehavior.NEXT_RECORD
    Public TabBehavior As EBehavior = EBehavior.NEXT_FIELD
    ''' <summary>
    ''' Compared against the whole key value including modifiers, so Shift+F2 does not match the
    ''' default F2.
    ''' </summary>
    Public StartEditKey As System.Windows.Forms.Keys = System.Windows.Forms.Keys.F2

    ''' <summary>
    ''' When a next or previous field search finds nothing, True hands focus to the neighbouring
    ''' form control and False leaves focus where it is.
    ''' </summary>
    Public LeaveFromLastField As Boolean = True
    Public ClearByDelete As Boolean = True
    Public ClipboardPaste As Boolean = True
    ''' <summary>
    ''' Passed straight to table.ClipboardPaste on Ctrl+V; ClipboardEnabled does not change it.
    ''' </summary>
    Public ClipboardPasteAddRecord As Boolean = False
    Public ClipboardCopy As Boolean = True
    Public ClipboardCut As Boolean = True
    Public Undo As Boolean = True
    Public Redo As Boolean = True

    Public WriteOnly Property ClipboardEnabled() As Boolean
        Set(ByVal value As Boolean)
            ' Sets only copy, cut and paste; ClipboardPasteAddRecord keeps its own value. The
            ' property is write-only, so there is no combined value to read back.
            Me.ClipboardCopy = value
            Me.ClipboardCut = value
            Me.ClipboardPaste = value
        End Set
    End Property

    Public WriteOnly Property UndoRedoEnabled() As Boolean
        Set(ByVal value As Boolean)
            ' processKey checks the two flags separately for Ctrl+Z and Ctrl+Y; this setter only
            ' assigns them together.
            Me.Undo = value
            Me.Redo = value
        End Set
    End Property

    ''' <summary>
    ''' While a range is selected, Shift+arrow is reported as not an input key, so Windows Forms
    ''' routes it to ProcessDialogKey, where processKey extends the range. Every other key, and
    ''' Shift+arrow with no range, returns the host's own defaultValue.
    ''' </summary>
    Public Overridable Function IsInputKey(ByVal key As System.Windows.Forms.Keys, ByVal table As UTable, ByVal defaultValue As Boolean) As Boolean
        Select Case key
            Case System.Windows.Forms.Keys.Shift Or System.Windows.Forms.Keys.Left, System.Windows.Forms.Keys.Shift Or System.Windows.Forms.Keys.Up, System.Windows.Forms.Keys.Shift Or System.Windows.Forms.Keys.Right, System.Windows.Forms.Keys.Shift Or System.Windows.Forms.Keys.Down
                ' キー定義をIsInputKeyに伝達
                If Not table.SelectRange Is Nothing Then Return False
        End Select
        Return defaultValue
    End Function

    ''' <summary>
    ''' Returns True when the key was consumed. Enter is first offered to the FieldSelected handler,
    ''' so a handler that claims it stops the Enter navigation in processKey. The start-edit key is
    ''' checked before the key map.
    ''' </summary>
    Public Overridable Function ProcessDialogKey(ByVal key As System.Windows.Forms.Keys, ByVal table As UTable) As Boolean
        If Me.processFieldSelected(key, table) Then
            Return True
        End If
        If Me.processStartEdit(key, table) Then
            Return True
        End If
        ' キー定義を実施
        Return Me.processKey(key, table)
    End Function

    ''' <summary>
    ''' Maps the direction words an editor passes on leave to the same moves the keys use; any other
    ''' string does nothing. The row and column moves read FocusField without a check, so a focus
    ''' field must already be set.
    ''' </summary>
    Public Overridable Sub LeaveEdit(ByVal direction As String, ByVal table As UTable)
        Select Case direction
            Case "UP"
                Me.prevRow(table)
            Case "DOWN"
                Me.nextRow(table)
            Case "LEFT"
                Me.prevCol(table)
            Case "RIGHT"
                Me.nextCol(table)
            Case "ENTER"
                Me.tabEnter(table, EnterBehavior)
            Case "ENTER_PREV"
                Me.tabEnterPrev(table, EnterBehavior)
            Case "TAB"
                Me.tabEnter(table, TabBehavior)
            Case "TAB_PREV"
                Me.tabEnterPrev(table, TabBehavior)
        End Select
    End Sub

    Protected Overridable Function processFieldSelected(ByVal key As System.Windows.Forms.Keys, ByVal table As UTable) As Boolean
        Dim result As Boolean = False
        ' result starts False and is returned as it stands after RaiseFieldSelected, so only a
        ' handler that sets it to True claims the key. And evaluates both tests, but the event is
        ' raised only when a field has focus.
        If key.Equals(System.Windows.Forms.Keys.Enter) And Not table.FocusField Is Nothing Then table.RaiseFieldSelected(table.FocusField, result)
        Return result
    End Function

    Protected Overridable Function processStartEdit(ByVal key As System.Windows.Forms.Keys, ByVal table As UTable) As Boolean
        ' A Nothing from StartEdit means no editor opened, so the key falls through to processKey.
        ' processKey has no case for F2 and returns False for it.
        If (key.Equals(StartEditKey) AndAlso Not table.StartEdit() Is Nothing) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns True only for keys it acts on. Several cases return only inside an If. When the
    ''' feature flag is off, or no focus field or range selection is allowed, control leaves the
    ''' Select and the key is reported unhandled, so the host can process it.
    ''' </summary>
    Protected Overridable Function processKey(ByVal key As System.Windows.Forms.Keys, ByVal table As UTable) As Boolean
        ' キー定義を実施
        Select Case key
            Case System.Windows.Forms.Keys.Left, System.Windows.Forms.Keys.Up, System.Windows.Forms.Keys.Right, System.Windows.Forms.Keys.Down
                ' With nothing focused, the first arrow press only places focus on the content's
                ' default field without moving, and the key still counts as handled.
                If table.FocusField Is Nothing Then
                    table.FocusField = table.Content.DefaultField()
                Else
                    Select Case key
                        Case System.Windows.Forms.Keys.Up : Me.prevRow(table)
                        Case System.Windows.Forms.Keys.Down : Me.nextRow(table)
                        Case System.Windows.Forms.Keys.Left : Me.prevCol(table)
                        Case System.Windows.Forms.Keys.Right : Me.nextCol(table)
                    End Select
                End If
                Return True
            Case System.Windows.Forms.Keys.Home, System.Windows.Forms.Keys.End
                ' Home and End move within the focused field's row. With no focus field they are
                ' still swallowed.
                If Not table.FocusField Is Nothing Then
                    Select Case key
                        Case System.Windows.Forms.Keys.Home : Me.startCol(table)
                        Case System.Windows.Forms.Keys.End : Me.endCol(table)
                    End Select
                End If
                Return True
            Case System.Windows.Forms.Keys.PageDown
                Me.pageDown(table)
                Return True
            Case System.Windows.Forms.Keys.PageUp
                Me.pageUp(table)
                Return True
            Case System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Home
                Me.startContent(table)
                Return True
            Case System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.End
                Me.endContent(table)
                Return True
            Case System.Windows.Forms.Keys.Enter
                Me.tabEnter(table, EnterBehavior)
                Return True
            Case System.Windows.Forms.Keys.Shift Or System.Windows.Forms.Keys.Enter
                Me.tabEnterPrev(table, EnterBehavior)
                Return True
            Case System.Windows.Forms.Keys.Tab
                Me.tabEnter(table, TabBehavior)
                Return True
            Case System.Windows.Forms.Keys.Shift Or System.Windows.Forms.Keys.Tab
                Me.tabEnterPrev(table, TabBehavior)
                Return True
            Case System.Windows.Forms.Keys.Delete
                ' With a range selected, the whole range is cleared. Otherwise only a focused
                ' field whose Editable is ALLOW is cleared. With ClearByDelete off, Delete is
                ' returned unhandled.
                If ClearByDelete Then
                    If Not table.SelectRange Is Nothing Then
                        table.SelectRange.FieldsClear()
                    ElseIf Not table.FocusField Is Nothing Then
                        If table.FocusField.Editable.Equals(UTable.EAllow.ALLOW) Then
                            table.FocusField.Clear()
                        End If
                    End If
                    Return True
                End If
            Case System.Windows.Forms.Keys.Shift Or System.Windows.Forms.Keys.Up, System.Windows.Forms.Keys.Shift Or System.Windows.Forms.Keys.Down, System.Windows.Forms.Keys.Shift Or System.Windows.Forms.Keys.Left, System.Windows.Forms.Keys.Shift Or System.Windows.Forms.Keys.Right, System.Windows.Forms.Keys.Shift Or System.Windows.Forms.Keys.Home, System.Windows.Forms.Keys.Shift Or System.Windows.Forms.Keys.End, System.Windows.Forms.Keys.Shift Or System.Windows.Forms.Keys.Prior, System.Windows.Forms.Keys.Shift Or System.Windows.Forms.Keys.Next, System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.A, System.Windows.Forms.Keys.Shift Or System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.End, System.Windows.Forms.Keys.Shift Or System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Home
                ' Range keys need a focus field and UserRangeSelectable. Shift+Ctrl+Home and
                ' Shift+Ctrl+End are listed in the outer case but have no inner branch, so, like a
                ' rejected range key, they reach the final Return False.
                If Not table.FocusField Is Nothing AndAlso table.Setting.UserRangeSelectable Then
                    Select Case key
                        Case System.Windows.Forms.Keys.Shift Or System.Windows.Forms.Keys.Up
                            Me.rangeUp(table)
                            Return True
                        Case System.Windows.Forms.Keys.Shift Or System.Windows.Forms.Keys.Down
                            Me.rangeDown(table)
                            Return True
                        Case System.Windows.Forms.Keys.Shift Or System.Windows.Forms.Keys.Left
                            Me.rangeLeft(table)
                            Return True
                        Case System.Windows.Forms.Keys.Shift Or System.Windows.Forms.Keys.Right
                            Me.rangeRight(table)
                            Return True
                        Case System.Windows.Forms.Keys.Shift Or System.Windows.Forms.Keys.Home
                            ' ※WindowsXPでのShift+End受け取り不可のため追加
                            Me.rangeStartCol(table)
                            Return True
                        Case System.Windows.Forms.Keys.Shift Or System.Windows.Forms.Keys.End
                            ' ※WindowsXPでのShift+End受け取り不可のため追加
                            Me.rangeEndCol(table)
                            Return True
                        Case System.Windows.Forms.Keys.Shift Or System.Windows.Forms.Keys.Prior
                            Me.rangePageUp(table)
                            Return True
                        Case System.Windows.Forms.Keys.Shift Or System.Windows.Forms.Keys.Next
                            Me.rangePageDown(table)
                            Return True
                        Case System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.A
                            Me.rangeAll(table)
                            Return True
                    End Select
                End If
            Case System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.V
                If Me.ClipboardPaste Then
                    table.ClipboardPaste(Me.ClipboardPasteAddRecord)
                    Return True
                End If
            Case System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.C
                If Me.ClipboardCopy Then
                    table.ClipboardCopy()
                    Return True
                End If
            Case System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.X
                ' Cut is a copy followed by the same clearing rule as Delete: the range first,
                ' else an editable focused field. It runs even when ClearByDelete is off.
                If Me.ClipboardCut Then
                    table.ClipboardCopy()
                    If Not table.SelectRange Is Nothing Then
                        table.SelectRange.FieldsClear()
                    ElseIf Not table.FocusField Is Nothing AndAlso table.FocusField.Editable = UTable.EAllow.ALLOW Then
                        table.FocusField.Clear()
                    End If
                    Return True
                End If
            Case System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Z
                If Me.Undo Then
                    table.Undo()
                    Return True
                End If
            Case System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Y
                If Me.Redo Then
                    table.Redo()
                    Return True
                End If
        End Select
        Return False
    End Function

    Protected Overridable Sub nextRow(ByVal table As UTable)
        ' Anchors the remembered grid row on the focused field's bottom row and keeps the
        ' remembered column. For a field spanning rows 2 to 3, the search starts at row 4 in that
        ' column. If no focusable field lies below, even in later records, focus stays put.
        table.FocusGrid.Row = table.FocusField.Desc.Layout.BottomRow
        Dim req As UTable.CField = Me.nextRowField(table.FocusGrid, table.FocusRecord)
        If Not req Is Nothing Then
            table.MoveFocusField(req)
        End If
    End Sub

    Protected Overridable Sub prevRow(ByVal table As UTable)
        ' Uses the field's top row, so the upward search starts just above a field that spans
        ' several rows.
        table.FocusGrid.Row = table.FocusField.Desc.Layout.Row
        Dim req As UTable.CField = Me.prevRowField(table.FocusGrid, table.FocusRecord)
        If Not req Is Nothing Then
            table.MoveFocusField(req)
        End If
    End Sub

    Protected Overridable Sub nextCol(ByVal table As UTable)
        ' Starts from the field's rightmost column, so a field spanning several columns is stepped
        ' over; the row stays the remembered one.
        table.FocusGrid.Col = table.FocusField.Desc.Layout.RightCol
        Dim req As UTable.CField = Me.nextColField(table.FocusGrid, table.FocusRecord)
        If Not req Is Nothing Then
            table.MoveFocusField(req)
        End If
    End Sub

    Protected Overridable Sub prevCol(ByVal table As UTable)
        table.FocusGrid.Col = table.FocusField.Desc.Layout.Col
        Dim req As UTable.CField = Me.prevColField(table.FocusGrid, table.FocusRecord)
        If Not req Is Nothing Then
            table.MoveFocusField(req)
        End If
    End Sub

    Protected Overridable Sub startCol(ByVal table As UTable)
        table.FocusGrid.Col = table.FocusField.Desc.Layout.Col
        ' A column of -1 makes nextColField start at column 0, which gives the leftmost focusable
        ' field in the remembered row of the same record. FocusGrid.Col is first aligned with the
        ' current field's left column.
        Dim req As UTable.CField = Me.nextColField(New UTable.CGrid.CPoint(table.FocusGrid.Row, -1), table.FocusRecord)
        If Not req Is Nothing Then
            table.MoveFocusField(req)
        End If
    End Sub

    Protected Overridable Sub endCol(ByVal table As UTable)
        table.FocusGrid.Col = table.FocusField.Desc.Layout.Col
        ' A column equal to Cols.Count makes prevColField start at the last column, which gives
        ' the rightmost focusable field in that row.
        Dim req As UTable.CField = Me.prevColField(New UTable.CGrid.CPoint(table.FocusGrid.Row, table.Cols.Count), table.FocusRecord)
        If Not req Is Nothing Then
            table.MoveFocusField(req)
        End If
    End Sub

    Protected Overridable Sub pageDown(ByVal table As UTable)
        ' Only scrolls, and only when focus is in the main content rather than the header or
        ' footer; focus itself is not moved. With Value 100 and LargeChange 40, SetVScrollValue is
        ' asked for 140.
        If Not table.FocusField Is Nothing AndAlso (table.FocusField.TopLevelContent Is table.Content) Then
            table.SetVScrollValue(table.VScrollBar.Value + table.VScrollBar.LargeChange)
        End If
    End Sub

    Protected Overridable Sub pageUp(ByVal table As UTable)
        If Not table.FocusField Is Nothing AndAlso (table.FocusField.TopLevelContent Is table.Content) Then
            table.SetVScrollValue(table.VScrollBar.Value - table.VScrollBar.LargeChange)
        End If
    End Sub

    Protected Overridable Sub startContent(ByVal table As UTable)
        If Not table.FocusField Is Nothing Then
            ' Goes to the default field of the first record in whichever top-level content holds
            ' focus, so in the header or footer the jump stays within that part.
            Dim firstRec As UTable.CRecord = table.FocusField.TopLevelContent.LayoutCache.TopRecord
            If Not firstRec Is Nothing Then
                Dim field As UTable.CField = firstRec.DefaultField()
                If Not field Is Nothing Then
                    table.FocusField = field
                End If
            End If
        End If
    End Sub

    Protected Overridable Sub endContent(ByVal table As UTable)
        If Not table.FocusField Is Nothing Then
            ' Mirrors startContent, using the last record and that record's last field.
            Dim lastRec As UTable.CRecord = table.FocusField.TopLevelContent.LayoutCache.LastRecord
            If Not lastRec Is Nothing Then
                Dim field As UTable.CField = lastRec.LastField()
                If Not field Is Nothing Then
                    table.FocusField = field
                End If
            End If
        End If
    End Sub

    Protected Sub tabEnter(ByVal table As UTable, ByVal behavior As EBehavior)
        ' An unfocused table first gets the content's default field. If there is still none, the
        ' key leaves the table for the next control whatever the behavior.
        If table.FocusField Is Nothing Then
            table.FocusField = table.Content.DefaultField()
        End If
        If table.FocusField Is Nothing Then
            Me.doNextControl(table)
        Else
            Select Case behavior
                Case EBehavior.NEXT_FIELD
                    Me.doNextField(table, False)
                Case EBehavior.NEXT_EDITABLE_FIELD
                    Me.doNextField(table, True)
                Case EBehavior.NEXT_RECORD
                    Me.nextRecord(table)
                Case EBehavior.NEXT_CONTROL
                    Me.doNextControl(table)
            End Select
        End If
    End Sub

    ''' <summary>
    ''' The same behavior value picks the backward move here, so NEXT_RECORD means the previous
    ''' record and NEXT_FIELD the previous field.
    ''' </summary>
    Protected Sub tabEnterPrev(ByVal table As UTable, ByVal behavior As EBehavior)
        If table.FocusField Is Nothing Then
            table.FocusField = table.Content.DefaultField()
        End If
        If table.FocusField Is Nothing Then
            Me.doPrevControl(table)
        Else
            Select Case behavior
                Case EBehavior.NEXT_FIELD
                    Me.doPrevField(table, False)
                Case EBehavior.NEXT_EDITABLE_FIELD
                    Me.doPrevField(table, True)
                Case EBehavior.NEXT_RECORD
                    Me.prevRecord(table)
                Case EBehavior.NEXT_CONTROL
                    Me.doPrevControl(table)
            End Select
        End If
    End Sub

    Protected Sub doNextField(ByVal table As UTable, ByVal editableOnly As Boolean)
        Dim handled As Boolean = False
        ' A handler that sets handled to True takes over the move, and the built-in step is
        ' skipped.
        table.raiseFocusNextField(table.FocusField, True, handled)
        If Not handled Then Me.nextField(table, editableOnly)
    End Sub

    Protected Sub doPrevField(ByVal table As UTable, ByVal editableOnly As Boolean)
        Dim handled As Boolean = False
        ' The second argument False marks the backward direction for the same event that
        ' doNextField raises.
        table.raiseFocusNextField(table.FocusField, False, handled)
        If Not handled Then Me.prevField(table, editableOnly)
    End Sub

    Protected Overridable Sub nextField(ByVal table As UTable, ByVal editableOnly As Boolean)
        Dim req As UTable.CField
        If editableOnly Then
            req = table.FocusField.NextEditableField()
        Else
            req = table.FocusField.NextField()
        End If
        ' When the current top-level content has no further field, focus crosses from the header
        ' to the main content's default field, or from the main content to the footer's default
        ' field, each only if that part is Enabled. From the footer there is nowhere to cross, so
        ' LeaveFromLastField decides between leaving the table and staying.
        If req Is Nothing Then
            If table.FocusField.TopLevelContent Is table.HeaderContent Then
                If table.Content.Enabled Then req = table.Content.DefaultField()
            ElseIf table.FocusField.TopLevelContent Is table.Content Then
                If table.FooterContent.Enabled Then req = table.FooterContent.DefaultField()
            End If
        End If
        If Not req Is Nothing Then
            table.FocusField = req
        ElseIf Me.LeaveFromLastField Then
            Me.doNextControl(table)
        End If
    End Sub

    Protected Overridable Sub prevField(ByVal table As UTable, ByVal editableOnly As Boolean)
        Dim req As UTable.CField
        If editableOnly Then
            req = table.FocusField.PrevEditableField()
        Else
            req = table.FocusField.PrevField()
        End If
        ' Crossing backward lands on the last field: from the content into the header, and from
        ' the footer into the content. From the header, or when the neighbour is disabled,
        ' LeaveFromLastField again decides between leaving and staying.
        If req Is Nothing Then
            If table.FocusField.TopLevelContent Is table.Content Then
                If table.HeaderContent.Enabled Then req = table.HeaderContent.LastField()
            ElseIf table.FocusField.TopLevelContent Is table.FooterContent Then
                If table.Content.Enabled Then req = table.Content.LastField()
            End If
        End If
        If Not req Is Nothing Then
            table.FocusField = req
        ElseIf Me.LeaveFromLastField Then
            Me.doPrevControl(table)
        End If
    End Sub

    Protected Overridable Sub nextRecord(ByVal table As UTable)
        ' Keeps the same column by field key. If the next record has a field with the focused
        ' field's key, that field is chosen; otherwise that record's default field is chosen. On
        ' the last record nothing happens.
        Dim rec As UTable.CRecord = table.FocusRecord.LayoutCache.NextRecord
        If Not rec Is Nothing Then
            If (rec.Fields.ContainsKey(table.FocusField.Key)) Then
                table.FocusField = rec.Fields(table.FocusField.Key)
            Else
                table.FocusField = rec.DefaultField()
            End If
        End If
    End Sub

    Protected Overridable Sub prevRecord(ByVal table As UTable)
        ' Backward mirror of nextRecord; on the first record nothing happens.
        Dim rec As UTable.CRecord = table.FocusRecord.LayoutCache.PrevRecord
        If Not rec Is Nothing Then
            If (rec.Fields.ContainsKey(table.FocusField.Key)) Then
                table.FocusField = rec.Fields(table.FocusField.Key)
            Else
                table.FocusField = rec.DefaultField()
            End If
        End If
    End Sub

    Protected Sub doNextControl(ByVal table As UTable)
        Dim handled As Boolean = False
        ' The event is raised only when a field is focused; with none, the built-in move always
        ' runs.
        If Not table.FocusField Is Nothing Then table.raiseFocusNextControl(table.FocusField, True, handled)
        If Not handled Then Me.nextControl(table)
    End Sub

    Protected Sub doPrevControl(ByVal table As UTable)
        Dim handled As Boolean = False
        If Not table.FocusField Is Nothing Then table.raiseFocusNextControl(table.FocusField, False, handled)
        If Not handled Then Me.prevControl(table)
    End Sub

    Protected Overridable Sub nextControl(ByVal table As UTable)
        If Not table.TopLevelControl Is Nothing Then
            ' The SelectNextControl arguments mean: the given direction, tab-stop controls only,
            ' nested children included, and wrap around at the end of the tab order. Nothing
            ' happens if the table has no top-level control.
            table.TopLevelControl.SelectNextControl(table, True, True, True, True)
        End If
    End Sub

    Protected Overridable Sub prevControl(ByVal table As UTable)
        If Not table.TopLevelControl Is Nothing Then
            table.TopLevelControl.SelectNextControl(table, False, True, True, True)
        End If
    End Sub

    Protected Function findFocusableField(ByVal record As UTable.CRecord, ByVal point As UTable.CGrid.CPoint) As UTable.CField
        ' A field qualifies only if the point lies inside the record's rows and the table's
        ' columns, the record, row and column are all visible, and the field found there is
        ' Focusable. The bounds test sits before AndAlso, so the Rows and Cols indexers in the
        ' visibility test are never reached with an out-of-range point.
        If (point.Row >= 0 And point.Row < record.Rows.Count And point.Col >= 0 And point.Col < record.Table.Cols.Count) AndAlso (record.LayoutCache.Visible And record.Rows(point.Row).Visible And record.Table.Cols(point.Col).Visible) Then
            Dim req As UTable.CField = record.FindField(point)
            If Not req Is Nothing AndAlso req.Focusable Then
                Return req
            End If
        End If
        Return Nothing
    End Function

    Protected Function nextColField(ByVal point As UTable.CGrid.CPoint, ByVal record As UTable.CRecord) As UTable.CField
        ' Scans rightward from the column after point, in the same row of one record. Returns the
        ' first focusable field or Nothing, and never crosses into another record.
        Dim g As New UTable.CGrid.CPoint(point.Row, point.Col + 1)
        While g.Col < record.Table.Cols.Count
            Dim req As UTable.CField = Me.findFocusableField(record, g)
            If Not req Is Nothing Then
                Return req
            End If
            g.Col += 1
        End While
        Return Nothing
    End Function

    Protected Function prevColField(ByVal point As UTable.CGrid.CPoint, ByVal record As UTable.CRecord) As UTable.CField
        ' Leftward mirror: starts one column to the left and stops after column 0.
        Dim g As New UTable.CGrid.CPoint(point.Row, point.Col - 1)
        While g.Col >= 0
            Dim req As UTable.CField = Me.findFocusableField(record, g)
            If Not req Is Nothing Then
                Return req
            End If
            g.Col -= 1
        End While
        Return Nothing
    End Function

    Protected Function nextRowField(ByVal point As UTable.CGrid.CPoint, ByVal record As UTable.CRecord) As UTable.CField
        ' For each lower row, tries the exact column, then columns to its right, then columns to
        ' its left, so the nearest row wins over the nearest column. From row 1, column 3, it
        ' tests row 2 column 3, then columns 4 and up, then columns 2 down to 0, then moves to row
        ' 3. When the record runs out, it recurses into the next record at row -1, which the +1
        ' turns into row 0.
        Dim g As New UTable.CGrid.CPoint(point.Row + 1, point.Col)
        While g.Row < record.Rows.Count
            Dim req As UTable.CField = Me.findFocusableField(record, g)
            If Not req Is Nothing Then
                Return req
            End If
            req = Me.nextColField(g, record)
            If Not req Is Nothing Then
                Return req
            End If
            req = Me.prevColField(g, record)
            If Not req Is Nothing Then
                Return req
            End If
            g.Row += 1
        End While
        If Not record.LayoutCache.NextRecord Is Nothing Then
            Return Me.nextRowField(New UTable.CGrid.CPoint(-1, point.Col), record.LayoutCache.NextRecord)
        End If
        Return Nothing
    End Function

    Protected Function prevRowField(ByVal point As UTable.CGrid.CPoint, ByVal record As UTable.CRecord) As UTable.CField
        ' Upward mirror of nextRowField. The previous record is entered at a row equal to its row
        ' count, so the search starts at its last row.
        Dim g As New UTable.CGrid.CPoint(point.Row - 1, point.Col)
        While g.Row >= 0
            Dim req As UTable.CField = Me.findFocusableField(record, g)
            If Not req Is Nothing Then
                Return req
            End If
            req = Me.nextColField(g, record)
            If Not req Is Nothing Then
                Return req
            End If
            req = Me.prevColField(g, record)
            If Not req Is Nothing Then
                Return req
            End If
            g.Row -= 1
        End While
        If Not record.LayoutCache.PrevRecord Is Nothing Then
            Dim r As UTable.CRecord = record.LayoutCache.PrevRecord
            Return Me.prevRowField(New UTable.CGrid.CPoint(r.Rows.Count, point.Col), r)
        End If
        Return Nothing
    End Function

    Protected Overridable Sub rangeUp(ByVal table As UTable)
        ' Range changes run inside the Using block on RenderBlock, which disposes that block even
        ' if a step throws. With no range, one is first made from the focus field. The start
        ' corner stays fixed and only the end row moves, stopping at row 0, so an EndRow of 0
        ' stays 0.
        Using table.RenderBlock()
            If table.SelectRange Is Nothing Then table.SelectRange = table.CreateRange(table.FocusField)
            Dim orig As UTable.CRange = table.SelectRange
            If Not orig Is Nothing Then
                Dim r As Integer = orig.EndRow
                If r > 0 Then r -= 1
                table.SelectRange = table.CreateRange(orig.TopContent, orig.StartRow, orig.StartCol, r, orig.EndCol)
                table.SelectRange.ScrollToEnd()
            End If
        End Using
    End Sub

    Protected Overridable Sub rangeDown(ByVal table As UTable)
        Using table.RenderBlock()
            If table.SelectRange Is Nothing Then table.SelectRange = table.CreateRange(table.FocusField)
            Dim orig As UTable.CRange = table.SelectRange
            If Not orig Is Nothing Then
                Dim r As Integer = orig.EndRow
                ' The end row stops at the last selectable row of the range's top content; with 10
                ' selectable rows it stops at index 9.
                If r < (orig.TopContent.LayoutCache.SelectableRows.Count - 1) Then r += 1
                table.SelectRange = table.CreateRange(orig.TopContent, orig.StartRow, orig.StartCol, r, orig.EndCol)
                table.SelectRange.ScrollToEnd()
            End If
        End Using
    End Sub

    Protected Overridable Sub rangeLeft(ByVal table As UTable)
        Using table.RenderBlock()
            If table.SelectRange Is Nothing Then table.SelectRange = table.CreateRange(table.FocusField)
            Dim orig As UTable.CRange = table.SelectRange
            If Not orig Is Nothing Then
                Dim c As Integer = orig.EndCol
                ' The end column moves left and stops at column 0; the start corner is unchanged.
                If c > 0 Then c -= 1
                table.SelectRange = table.CreateRange(orig.TopContent, orig.StartRow, orig.StartCol, orig.EndRow, c)
                table.SelectRange.ScrollToEnd()
            End If
        End Using
    End Sub

    Protected Overridable Sub rangeRight(ByVal table As UTable)
        Using table.RenderBlock()
            If table.SelectRange Is Nothing Then table.SelectRange = table.CreateRange(table.FocusField)
            Dim orig As UTable.CRange = table.SelectRange
            If Not orig Is Nothing Then
                Dim c As Integer = orig.EndCol
                ' The column limit comes from the table's layout cache rather than the content's;
                ' with 6 selectable columns the end column stops at 5.
                If c < (orig.TopContent.Table.LayoutCache.SelectableCols.Count - 1) Then c += 1
                table.SelectRange = table.CreateRange(orig.TopContent, orig.StartRow, orig.StartCol, orig.EndRow, c)
                table.SelectRange.ScrollToEnd()
            End If
        End Using
    End Sub

    Protected Overridable Sub rangeStartCol(ByVal table As UTable)
        Using table.RenderBlock()
            If table.SelectRange Is Nothing Then table.SelectRange = table.CreateRange(table.FocusField)
            Dim orig As UTable.CRange = table.SelectRange
            If Not orig Is Nothing Then
                ' The end column jumps to 0, while the start row, start column and end row are
                ' kept.
                table.SelectRange = table.CreateRange(orig.TopContent, orig.StartRow, orig.StartCol, orig.EndRow, 0)
                table.SelectRange.ScrollToEnd()
            End If
        End Using
    End Sub

    Protected Overridable Sub rangeEndCol(ByVal table As UTable)
        Using table.RenderBlock()
            If table.SelectRange Is Nothing Then table.SelectRange = table.CreateRange(table.FocusField)
            Dim orig As UTable.CRange = table.SelectRange
            If Not orig Is Nothing Then
                ' The end column jumps to the last selectable column index of the table.
                Dim c As Integer = orig.TopContent.Table.LayoutCache.SelectableCols.Count - 1
                table.SelectRange = table.CreateRange(orig.TopContent, orig.StartRow, orig.StartCol, orig.EndRow, c)
                table.SelectRange.ScrollToEnd()
            End If
        End Using
    End Sub

    Protected Overridable Sub rangePageUp(ByVal table As UTable)
        Using table.RenderBlock()
            ' Works only in the main content. The FocusField access relies on the non-null check
            ' in processKey.
            If table.FocusField.TopLevelContent Is table.Content Then
                If table.SelectRange Is Nothing Then table.SelectRange = table.CreateRange(table.FocusField)
                Dim orig As UTable.CRange = table.SelectRange
                If Not orig Is Nothing Then
                    ' eh is a pixel target one page above the top edge of the range end. r starts
                    ' at TopRow and steps up while that row's position is still below eh, stopping
                    ' at row 0. With Top 300 and LargeChange 200, eh is 100, so r stops at the
                    ' first row upward whose position is at most 100.
                    Dim eh As Integer = orig.EndRect.Top - table.VScrollBar.LargeChange
                    Dim r As Integer = orig.TopRow
                    While r > 0 AndAlso (eh < orig.TopContent.LayoutCache.SelectableRowsPos(r))
                        r -= 1
                    End While
                    table.SelectRange = table.CreateRange(orig.TopContent, orig.StartRow, orig.StartCol, r, orig.EndCol)
                    table.SelectRange.ScrollToEnd()
                End If
            End If
        End Using
    End Sub

    Protected Overridable Sub rangePageDown(ByVal table As UTable)
        Using table.RenderBlock()
            If table.FocusField.TopLevelContent Is table.Content Then
                If table.SelectRange Is Nothing Then table.SelectRange = table.CreateRange(table.FocusField)
                Dim orig As UTable.CRange = table.SelectRange
                If Not orig Is Nothing Then
                    ' Mirror of rangePageUp: eh is one page below the end's bottom edge. r steps
                    ' down from TopRow while the row's position is above eh, capped at the last
                    ' selectable row.
                    Dim eh As Integer = orig.EndRect.Bottom + table.VScrollBar.LargeChange
                    Dim r As Integer = orig.TopRow
                    While r < (orig.TopContent.LayoutCache.SelectableRows.Count - 1) AndAlso eh > orig.TopContent.LayoutCache.SelectableRowsPos(r)
                        r += 1
                    End While
                    table.SelectRange = table.CreateRange(orig.TopContent, orig.StartRow, orig.StartCol, r, orig.EndCol)
                    table.SelectRange.ScrollToEnd()
                End If
            End If
        End Using
    End Sub

    Protected Overridable Sub rangeAll(ByVal table As UTable)
        Using table.RenderBlock()
            ' Replaces any range with one covering the whole top-level content that holds focus,
            ' so Ctrl+A in the header selects only the header.
            table.SelectRange = table.CreateRange(table.FocusField.TopLevelContent)
        End Using
    End Sub

End Class
