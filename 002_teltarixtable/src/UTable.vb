' Partial WinForms table control covering column sizing, mouse-driven column resizing, the in-cell
' editor lifecycle and routing of mouse and keyboard input. Column widths come from measuring the
' visible fields of the header, body and footer contents, including nested child records. A column
' resize moves through two states: cursor_resizing is set while the pointer hovers a column edge
' in the header, resizing holds the pending width during a drag, and the width is applied on mouse
' up. Event handlers try sub-handlers in a fixed order, and the first one that returns True
' consumes the event. An editor exists only while _EditorContainer is set, and most state changes
' run inside a Using RenderBlock() scope.
Imports System.ComponentModel
Partial Public Class UTable
    Inherits Control

#Region "column size"
    ''' <summary>
    ''' Fits every column to its content by calling AdjustSize(col) for each index, all inside one
    ''' outer render block.
    ''' </summary>
    Public Sub AdjustSize()
        Using RenderBlock()
            For i As Integer = 0 To Cols.Count - 1
                AdjustSize(i)
            Next
        End Using
    End Sub
    ''' <summary>
    ''' Takes the largest measured width across header, body and footer, starting from 1 so a column
    ''' with no visible fields gets width 1, not 0. Example: header 40, body 120, footer 0 gives
    ''' 120. The width is overwritten, so a column can shrink.
    ''' </summary>
    Public Sub AdjustSize(ByVal col As Integer)
        Using RenderBlock()
            Dim maxw As Integer = 1

            Dim w As Integer = getAdjustColSize(col, HeaderContent)
            If w > maxw Then
                maxw = w
            End If

            w = getAdjustColSize(col, Content)
            If w > maxw Then
                maxw = w
            End If

            w = getAdjustColSize(col, FooterContent)
            If w > maxw Then
                maxw = w
            End If

            Cols(col).Size = maxw
        End Using
    End Sub
    ''' <summary>
    ''' Same as AdjustSize() but grows each column only, through ExtendSize(col).
    ''' </summary>
    Public Sub ExtendSize()
        Using RenderBlock()
            For i As Integer = 0 To Cols.Count - 1
                ExtendSize(i)
            Next
        End Using
    End Sub
    ''' <summary>
    ''' Measures like AdjustSize(col) but keeps the larger of the current and measured widths.
    ''' Example: current 150, measured 120, so the width stays 150.
    ''' </summary>
    Public Sub ExtendSize(ByVal col As Integer)
        Using RenderBlock()
            Dim maxw As Integer = 1

            Dim w As Integer = getAdjustColSize(col, HeaderContent)
            If w > maxw Then
                maxw = w
            End If

            w = getAdjustColSize(col, Content)
            If w > maxw Then
                maxw = w
            End If

            w = getAdjustColSize(col, FooterContent)
            If w > maxw Then
                maxw = w
            End If

            Cols(col).Size = Math.Max(Cols(col).Size, maxw)
        End Using
    End Sub
    ''' <summary>
    ''' Calls UpdateLayout first so LayoutCache.Visible is current, then scans each row of each
    ''' visible record. FindField returns Nothing when no field covers that row and column. The
    ''' width is the Col part of the field's adjusted size. Child contents are searched recursively,
    ''' hidden records and their children are skipped, and an empty content yields 0.
    ''' </summary>
    Private Function getAdjustColSize(ByVal col As Integer, ByVal content As CContent) As Integer
        Dim maxw As Integer = 0
        UpdateLayout()
        For Each record As CRecord In content.Records
            If record.LayoutCache.Visible Then
                For j As Integer = 0 To record.Rows.Count - 1
                    Dim f_field As CField = record.FindField(j, col)
                    If f_field IsNot Nothing Then
                        Dim w As Integer = f_field.GetAdjustSize(New CGrid.CPoint(j, col), False).Col
                        If w > maxw Then
                            maxw = w
                        End If
                    End If
                Next
                If record.Child IsNot Nothing Then
                    Dim w As Integer = getAdjustColSize(col, record.Child)
                    If w > maxw Then
                        maxw = w
                    End If
                End If
            End If
        Next
        Return maxw
    End Function
#End Region
#Region "Action"
    ''' <summary>
    ''' Grows by appending new grids owned by this table, or shrinks by removing from the end, one
    ''' column per pass until the count matches. The layout is marked stale on each step.
    ''' </summary>
    Public Sub TrimCols(ByVal cols_count As Integer)
        Using RenderBlock()
            While Cols.Count <> cols_count
                If Cols.Count < cols_count Then
                    Cols.Add(New CGrid(Me))
                Else
                    Cols.RemoveAt(Cols.Count - 1)
                End If
                LayoutCacheInvalid = True
            End While
        End Using
    End Sub
    ''' <summary>
    ''' Only appends columns and never removes any. Does nothing when the count is already large
    ''' enough.
    ''' </summary>
    Public Sub CreateCols(ByVal cols_count As Integer)
        Using RenderBlock()
            While Cols.Count < cols_count
                Cols.Add(New CGrid(Me))
                LayoutCacheInvalid = True
            End While
        End Using
    End Sub
#End Region
#Region "Column Fix"
    '---------------------------------------
    ' Col Fix
    '---------------------------------------
    Public Property FixedCols() As Integer
        Get
            Return _FixedCols
        End Get
        Set(ByVal Value As Integer)
            ' Changing the fixed column count shifts the scroll layout, so the layout cache is
            ' invalidated inside a render block.
            Using RenderBlock()
                _FixedCols = Value
                LayoutCacheInvalid = True
            End Using
        End Set
    End Property
    Public Property NotSelectableCols() As Integer
        Get
            Return _NotSelectableCols
        End Get
        Set(ByVal Value As Integer)
            ' Only marks the layout cache stale. No render block is opened here.
            _NotSelectableCols = Value
            LayoutCacheInvalid = True
        End Set
    End Property
#End Region
#Region "Cols resize mouse operation"
    '---------------------------------------
    ' Cols resize mouse operation
    '---------------------------------------
    Private Class CResizing
        ''' <summary>
        ''' Column index plus working width. Size is unset while hovering and is seeded with the
        ''' current width on mouse down.
        ''' </summary>
        Public Col As Integer
        Public Size As Integer
    End Class
    ''' <summary>
    ''' Set by resize_col while the pointer is within 3 px of a resizable column's right edge in the
    ''' header band. A left press then starts a drag.
    ''' </summary>
    Private cursor_resizing As CResizing ' resizableCursor
    ''' <summary>
    ''' Non-Nothing only during a drag. Its Size is the pending width, written to Cols only on mouse
    ''' up.
    ''' </summary>
    Private resizing As CResizing ' resizing Grids

    ''' <summary>
    ''' Promotes the hover state to a drag and seeds Size with the current width, so releasing
    ''' without moving keeps the width. Returning True stops focus and field handling for this
    ''' press.
    ''' </summary>
    Private Function cols_MouseDown(ByVal e As MouseEventArgs) As Boolean
        If e.Button = MouseButtons.Left AndAlso cursor_resizing IsNot Nothing Then
            resizing = cursor_resizing
            resizing.Size = Cols(resizing.Col).Size
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' A double-click on a column edge auto-fits that column when allowed. The column's own
    ''' UserAdjustable overrides the table setting unless it is INHERIT. Both resize states are
    ''' cleared so the drag started by the preceding mouse down does not apply a width. Returns
    ''' False otherwise, so edit double-click handling can run.
    ''' </summary>
    Private Function cols_MouseDoubleClick(ByVal e As MouseEventArgs) As Boolean
        Using RenderBlock()
            If cursor_resizing IsNot Nothing Then
                Dim col As Integer = cursor_resizing.Col
                Dim auto_resize As EAllow = Setting.UserColAdjustable
                If Cols(col).UserAdjustable <> EAllow.INHERIT Then
                    auto_resize = Cols(col).UserAdjustable
                End If
                If auto_resize = EAllow.ALLOW Then
                    AdjustSize(col)
                    resizing = Nothing
                    cursor_resizing = Nothing
                    Return True
                End If
            End If
        End Using
        Return False
    End Function

    ''' <summary>
    ''' Returns True only while a drag is in progress, so moves during a drag never reach the range
    ''' or field handlers.
    ''' </summary>
    Private Function cols_MouseMove(ByVal e As MouseEventArgs) As Boolean
        Return resize_col(e.Location, Cursors.VSplit)
    End Function

    ''' <summary>
    ''' Commits the pending width, clears both resize states and invalidates the layout. Returns
    ''' False when no drag is active.
    ''' </summary>
    Private Function cols_MouseUp(ByVal e As MouseEventArgs) As Boolean
        If resizing IsNot Nothing Then
            Using RenderBlock()
                Cols(resizing.Col).Size = resizing.Size
                resizing = Nothing
                cursor_resizing = Nothing
                LayoutCacheInvalid = True
            End Using
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Resets the cursor on every move to the hovered field's cursor or the table default. With an
    ''' editor open it returns False without edge detection. When not dragging, it recomputes
    ''' cursor_resizing from scratch, so moving away from an edge cancels the hover state. Only the
    ''' header band is checked, and every column is tested, so a later matching edge overwrites an
    ''' earlier one. UserResizeStarting can veto a column. Hover mode returns False so later
    ''' handlers still see the move.
    ''' </summary>
    Private Overloads Function resize_col(ByVal cursorPos As Point, ByVal resizableCursor As Cursor) As Boolean
        'get mouse cursor
        Dim hoverField As CField = Nothing
        If RenderCache IsNot Nothing Then
            Dim cache As CRenderCache.CField = RenderCache.FindField(cursorPos)
            If cache IsNot Nothing Then
                hoverField = cache.Field
            End If
        End If

        'set cursor
        If hoverField IsNot Nothing Then
            Cursor = hoverField.DynamicSetting().Cursor
        Else
            Cursor = Setting.Cursor
        End If

        If Me.Editor IsNot Nothing Then
            Return False
        End If

        If resizing Is Nothing Then
            cursor_resizing = Nothing
            If cursorPos.Y <= HeaderContent.LayoutCache.RowsSize Then
                For i As Integer = 0 To RenderCache.Cols.Count - 1
                    If RenderCache.Cols(i).Appeared AndAlso Math.Abs(cursorPos.X - RenderCache.Cols(i).To) <= 3 Then
                        Dim auto_resize As EAllow = Setting.UserColResizable
                        If Cols(i).UserResizable <> EAllow.INHERIT Then
                            auto_resize = Cols(i).UserResizable
                        End If
                        If auto_resize = EAllow.ALLOW Then
                            Dim cancel As Boolean = False
                            RaiseEvent UserResizeStarting(Me, i, cursorPos, cancel)
                            If cancel = False Then
                                Cursor = resizableCursor
                                cursor_resizing = New CResizing
                                cursor_resizing.Col = i
                            End If
                        End If
                    End If
                Next
            End If
            Return False
        End If

        Cursor = resizableCursor
        ' The drag width is the pointer X minus the column's left edge, at least 1. Example: the
        ' column starts at 100 and the pointer is at 250, so the width is 150.
        Dim size As Integer = Math.Max(cursorPos.X - RenderCache.Cols(resizing.Col).From, 1)
        size = Cols(resizing.Col).Regularize(size)
        ' A rejected width is ignored, so the last accepted width stays pending.
        If isSizeValid(size) Then
            Using RenderBlock()
                resizing.Size = size
            End Using
        End If
        Return True
    End Function

    ''' <summary>
    ''' Only fixed columns are limited. The fixed block with the new width must fit in the control
    ''' width minus the scrollbar. Example: width 500, scrollbar 17, fixed total 300 including this
    ''' column at 100. A new width of 300 gives 300 - 100 + 300 = 500, which is more than 483, so it
    ''' is rejected. Other columns always pass.
    ''' </summary>
    Private Function isSizeValid(ByVal size As Integer) As Boolean
        If resizing.Col < FixedCols Then
            Dim fixed_width As Integer = Cols.GetSize(0, FixedCols)
            If Me.Width - Me.ScrollBarWidth < fixed_width - Cols(resizing.Col).Size + size Then
                Return False
            End If
        End If
        Return True
    End Function
#End Region
#Region "Edit"
    '---------------------------------------
    ' Edit Operation
    '---------------------------------------
    Private _EditorContainer As CEditorContainer
    ''' <summary>
    ''' Any printable character starts editing and is passed to EditEnter. Returns True whenever an
    ''' editor is open afterwards, so the field KeyPress events are skipped.
    ''' </summary>
    Private Function edit_KeyPress(ByVal e As KeyPressEventArgs) As Boolean
        If Not Char.IsControl(e.KeyChar) Then
            _StartEdit(e.KeyChar, False)
        End If
        Return Me.Editor IsNot Nothing
    End Function
    ''' <summary>
    ''' Keys.ProcessKey signals IME input. Editing starts with clear=True, so the committed value is
    ''' not loaded into the editor.
    ''' </summary>
    Private Function edit_KeyDown(ByVal e As KeyEventArgs) As Boolean
        If e.KeyCode = Keys.ProcessKey Then
            ScrollTo(FocusField)
            _StartEdit(ControlChars.NullChar, True)
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' A double-click inside the focused field's rendered rectangle raises FieldSelected first, and
    ''' a cancel there blocks editing. Returns True when cancelled or when an editor opened.
    ''' </summary>
    Private Function edit_MouseDoubleClick(ByVal e As MouseEventArgs) As Boolean
        If RenderCache.FocusField IsNot Nothing AndAlso RenderCache.FocusField.Rect.Contains(e.Location) Then
            Dim cancel As Boolean = False
            If FocusField IsNot Nothing Then
                RaiseFieldSelected(FocusField, cancel)
            End If
            If cancel = True Then
                Return True
            Else
                Return StartEdit IsNot Nothing
            End If
        End If
        Return False
    End Function
    Public Function StartEdit() As IEditor
        Return _StartEdit(ControlChars.NullChar, False)
    End Function
    ''' <summary>
    ''' Returns an already open editor unchanged. Requires keyboard focus and no record drag.
    ''' Scrolls and renders before creating the editor so RenderCache.FocusField holds an on-screen
    ''' rectangle. If the field still isn't rendered, or the provider creates no editor, no editor
    ''' is opened and the result is Nothing.
    ''' </summary>
    Private Function _StartEdit(ByVal key As Char, ByVal clear As Boolean) As IEditor
        If Editor IsNot Nothing Then
            Return Editor
        End If
        If Me.Focused = False Then
            Return Nothing
        ElseIf DraggingRecord IsNot Nothing Then
            Return Nothing
        End If
        If FocusField IsNot Nothing Then
            Using RenderBlock()
                If FocusField.Editable() = EAllow.ALLOW Then
                    ScrollTo(FocusField)
                    Render()
                    If RenderCache.FocusField IsNot Nothing Then
                        Dim ed As IEditor = FocusField.Desc.Provider.CreateEditor()
                        If ed IsNot Nothing Then
                            ' Clears any range selection before editing starts.
                            SelectRange = Nothing
                            ed.Initialize(FocusField)
                            FocusField.Desc.Provider.EditorInitialize(FocusField, ed)
                            ' EVENT for customize Editor
                            RaiseEvent InitializeEditor(FocusField, ed)

                            With RenderCache.FocusField.Rect
                                ed.Control.Size = New System.Drawing.Size(.Width - 1, .Height - 1)

                                Dim v_diff As Integer = .Height - ed.Control.Size.Height
                                Dim top As Integer = 0
                                Select Case FocusField.DynamicSetting().VerticalAlignment
                                    Case EVAlign.TOP
                                        top = .Top
                                    Case EVAlign.MIDDLE
                                        top = CInt(.Top + v_diff / 2)
                                    Case EVAlign.BOTTOM
                                        top = .Top + v_diff
                                End Select
                                If top = .Top Then top += 1
                                ed.Control.Location = New System.Drawing.Point(.Left + 1, top)
                            End With
                            Me.Controls.Add(CType(ed, Control))
                            ' With clear=True (IME start) the editor keeps its initial value
                            ' instead of the committed value.
                            If clear = False Then
                                ed.Value = FocusField.CommittedValue

                            End If
                            ' Creating the container is what makes Editor() return non-Nothing.
                            ' The scrollbars stay disabled until FinishEdit.
                            _EditorContainer = New CEditorContainer(Me, ed)

                            VScrollBar.Enabled = False
                            HScrollBar.Enabled = False
                            raiseEditStart(FocusField, Editor)
                        End If
                    End If
                End If
            End Using
            ' Focus and the starting key are given to the editor only after the render block ends.
            ' The key is NullChar when editing starts without a keystroke.
            If Editor IsNot Nothing Then
                Editor.Control.Focus()
                Editor.EditEnter(key)
            End If
        End If
        Return Editor
    End Function
    Public Sub FinishEdit()
        FinishEdit(False)
    End Sub
    ''' <summary>
    ''' finishEdit_flg blocks re-entry while a finish is in progress and is reset in Finally even if
    ''' a handler throws. The modification record and the editor value are read before the editor is
    ''' removed and the container dropped. The value is committed, after provider regularization,
    ''' only when valueCommit is True. Scrollbars are re-enabled only if they have a scroll range.
    ''' </summary>
    Public Sub FinishEdit(ByVal valueCommit As Boolean)
        Try
            If finishEdit_flg Then
                Exit Sub
            End If
            finishEdit_flg = True
            Using RenderBlock()
                If Editor() IsNot Nothing Then
                    Dim field_modify As CFieldModify = _EditorContainer.FieldModify
                    Dim value As Object = Editor().Value
                    Me.Controls.Remove(CType(Editor(), Control))
                    _EditorContainer = Nothing
                    If valueCommit Then
                        FocusField.ValueCommit(FocusField.Desc.Provider.ValueRegularize(value, Nothing), field_modify)
                    End If
                    If VScrollBar.Maximum > VScrollBar.Minimum Then VScrollBar.Enabled = True
                    If HScrollBar.Maximum > HScrollBar.Minimum Then HScrollBar.Enabled = True
                    raiseEditFinished(FocusField)
                End If
            End Using
        Finally
            finishEdit_flg = False
        End Try
    End Sub
    '''----------------------------
    ''' after call editor.editLeave,focusing next item
    ''' usuull for editor call.
    '''----------------------------
    Public LeavingDirection As String
    'direction "Up","Down","Tab","Right","Left","Enter"
    Public Function LeaveEdit() As Boolean
        Return LeaveEdit(Nothing)
    End Function
    ''' <summary>
    ''' A cancel from EditLeaving returns False with the editor still open. The direction is stored
    ''' so KeyboardOperation can move focus after the editor's EditLeave, but only if the table
    ''' regains focus and the direction is not Nothing. Called with Nothing, it leaves without
    ''' moving focus. Returns True when no editor remains.
    ''' </summary>
    Public Function LeaveEdit(ByVal direction As String) As Boolean
        Dim cancel As Boolean = False
        RaiseEvent EditLeaving(FocusField, direction, cancel)
        If cancel = True Then
            Return False
        End If
        Try
            Me.LeavingDirection = direction

            Using RenderBlock()
                Using EditBlock()
                    If Editor() IsNot Nothing Then
                        Editor.EditLeave()
                        Me.Focus()
                        If Me.Focused AndAlso Me.LeavingDirection IsNot Nothing Then
                            Me.KeyboardOperation.LeaveEdit(Me.LeavingDirection, Me)
                        End If
                    End If
                End Using
            End Using
        Finally
            Me.LeavingDirection = Nothing
        End Try
        Return Editor Is Nothing
    End Function
    ''' <summary>
    ''' Nothing whenever no edit is in progress.
    ''' </summary>
    Public Function Editor() As IEditor
        If _EditorContainer IsNot Nothing Then
            Return _EditorContainer.Editor
        End If
        Return Nothing
    End Function

#End Region
#Region "Event"
    '---------------------------------------
    '   Event
    '---------------------------------------
    Private Sub UTable_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Click
        ' Taking focus on click lets the GotFocus logic pick or restore the focus field.
        Me.Focus()
    End Sub
    Private Sub UTable_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Enter
        Me.Focus()
    End Sub
    '---------------------------------------
    '   Ignore Keys
    '---------------------------------------
    Protected Overrides Function IsInputChar(ByVal charCode As Char) As Boolean
        ' Accepting every character lets all keystrokes reach KeyPress, where they can start
        ' editing.
        Return True
    End Function
    Protected Overrides Function IsInputKey(ByVal keyData As System.Windows.Forms.Keys) As Boolean
        If Editor() Is Nothing Then
            ' Without an editor, KeyboardOperation decides which keys the control receives, given
            ' the base result as its default.
            Return Me.KeyboardOperation.IsInputKey(keyData, Me, MyBase.IsInputKey(keyData))
        End If
        Return MyBase.IsInputKey(keyData)
    End Function
    Protected Overrides Function ProcessDialogKey(keyData As Keys) As Boolean
        ' KeyboardOperation gets the first chance at dialog keys only while not editing. True
        ' suppresses the base handling.
        If Editor Is Nothing AndAlso Me.KeyboardOperation.ProcessDialogKey(keyData, Me) Then
            Return True
        End If
        Return MyBase.ProcessDialogKey(keyData)
    End Function
    ''' <summary>
    ''' The field under the pointer at the last mouse down. MouseUp reports to it even if the button
    ''' is released elsewhere.
    ''' </summary>
    Public MouseDownField As CField
    ''' <summary>
    ''' With StrictMouseLocation on, events whose location differs from the live cursor position are
    ''' dropped. An open editor must be left first, and a cancelled leave ignores the click. Then
    ''' column resize, focus handling and field dispatch are tried in that order. Positions are made
    ''' relative to the field rectangle: a click at (130,45) on a field at (100,40) gives (30,5).
    ''' </summary>
    Private Sub UTable_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        If StrictMouseLocation = False OrElse PointToClient(Cursor.Position).Equals(e.Location) Then
            If Editor() Is Nothing OrElse LeaveEdit() Then
                If cols_MouseDown(e) Then
                ElseIf focus_MouseDown(e) Then
                ElseIf Editor() Is Nothing Then
                    Dim cache As CRenderCache.CField = RenderCache.FindField(e.Location)
                    If cache IsNot Nothing Then
                        MouseDownField = cache.Field
                        Dim cache_pos As Point = New Point(e.X - cache.Rect.Left, e.Y - cache.Rect.Top)
                        recordDrag_MouseDown(cache.Field, cache_pos, e)
                        cache.Field.raiseMouseDown(cache_pos, e)
                        RaiseEvent FieldMouseDown(cache.Field, cache_pos, e)
                    End If
                End If
            End If
        End If
    End Sub
    Private Sub UTable_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        ' Mouse up has no StrictMouseLocation check. A resize commit comes first, then range
        ' selection, then record drag and field events.
        If cols_MouseUp(e) Then
        ElseIf range_MouseUp(e) Then
        ElseIf Editor() Is Nothing Then
            recordDrag_MouseUp(e)
            If MouseDownField IsNot Nothing Then
                Dim cache As CRenderCache.CField = RenderCache.FindField(e.Location)
                Dim cache_pos As Point
                If cache IsNot Nothing AndAlso MouseDownField Is cache.Field Then
                    cache_pos = New Point(e.X - cache.Rect.Left, e.Y - cache.Rect.Top)
                Else
                    ' A release outside the pressed field is reported with position (-1,-1).
                    cache_pos = New Point(-1, -1)
                End If
                ' MouseDownField is cleared before the events are raised, so handlers never see a
                ' stale press.
                Dim field As CField = MouseDownField
                MouseDownField = Nothing
                field.raiseMouseUp(cache_pos, e)
                RaiseEvent FieldMouseUp(field, cache_pos, e)
            End If
        End If
    End Sub
    Private Sub UTable_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        If StrictMouseLocation = False OrElse PointToClient(Cursor.Position).Equals(e.Location) Then
            ' drag_MouseMove always returns False, so it only updates drag-scroll tracking and
            ' never blocks later handlers.
            If cols_MouseMove(e) Then
            ElseIf drag_MouseMove(e) Then
            ElseIf range_MouseMove(e) Then
            ElseIf Editor() Is Nothing Then
                recordDrag_MouseMove(e)
                Dim cache As CRenderCache.CField = RenderCache.FindField(e.Location)
                If cache IsNot Nothing Then
                    Dim cache_pos As Point = New Point(e.X - cache.Rect.Left, e.Y - cache.Rect.Top)
                    cache.Field.raiseMouseMove(cache_pos, e)
                    RaiseEvent FieldMouseMove(cache.Field, cache_pos, e)
                End If
            End If
        End If
    End Sub
    Private Sub UTable_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseClick
        If StrictMouseLocation = False OrElse PointToClient(Cursor.Position).Equals(e.Location) Then
            If Editor() Is Nothing Then
                Dim cache As CRenderCache.CField = RenderCache.FindField(e.Location)
                If cache IsNot Nothing Then
                    Dim cache_pos As Point = New Point(e.X - cache.Rect.Left, e.Y - cache.Rect.Top)
                    cache.Field.raiseClick(cache_pos, e)
                    RaiseEvent FieldClick(cache.Field, cache_pos, e)
                End If
            End If
        End If
    End Sub
    Private Sub UTable_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDoubleClick
        ' MouseDoubleClicking is set for the whole handler and reset in Finally, including the
        ' early exit. Order: column auto-fit, then editing, then the field double-click.
        Me.MouseDoubleClicking = True
        Try
            If StrictMouseLocation = True AndAlso PointToClient(Cursor.Position).Equals(e.Location) = False Then Exit Sub
            If cols_MouseDoubleClick(e) Then
            ElseIf edit_MouseDoubleClick(e) Then
            ElseIf Editor() Is Nothing Then
                Dim cache As CRenderCache.CField = RenderCache.FindField(e.Location)
                If cache IsNot Nothing Then
                    Dim cache_pos As Point = New Point(e.X - cache.Rect.Left, e.Y - cache.Rect.Top)
                    cache.Field.raiseDoubleClick(cache_pos, e)
                    RaiseEvent FieldDoubleClick(cache.Field, cache_pos, e)
                End If
            End If
        Finally
            Me.MouseDoubleClicking = False
        End Try
    End Sub
    Private Sub UTable_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' The IME key starts editing. Other keys reach the focus field only while not editing.
        If edit_KeyDown(e) Then
        ElseIf Editor() Is Nothing Then
            If FocusField IsNot Nothing Then
                FocusField.raiseKeyDown(e)
                RaiseEvent FieldKeyDown(FocusField, e)
            End If
        End If
    End Sub
    Private Sub UTable_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        If Editor() Is Nothing Then
            If FocusField IsNot Nothing Then
                FocusField.raiseKeyUp(e)
                RaiseEvent FieldKeyUp(FocusField, e)
            End If
        End If
    End Sub
    Private Sub UTable_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        ' While imeSetUpFlag is set, key presses are swallowed completely.
        If imeSetUpFlag Then
        ElseIf edit_KeyPress(e) Then
        ElseIf Editor() Is Nothing AndAlso FocusField IsNot Nothing Then
            FocusField.raiseKeyPress(e)
            RaiseEvent FieldKeyPress(FocusField, e)
        End If
    End Sub
    ''' <summary>
    ''' Forwards focus to an open editor, prepares IME state for the focus field, and picks
    ''' EnterContent's default field when nothing is focused.
    ''' </summary>
    Private Sub UTable_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.GotFocus
        Using RenderBlock()
            If Editor() IsNot Nothing Then
                Editor.Control.Focus()
            End If
            If FocusField IsNot Nothing Then
                imeSetUp(FocusField)
            End If
            If Setting.EnterContent IsNot Nothing AndAlso FocusField Is Nothing Then
                FocusField = Setting.EnterContent.DefaultField
            End If
        End Using
    End Sub
    Private Sub UTable_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LostFocus
        range_LostFocus(e)
        Render()
    End Sub
    ''' <summary>
    ''' Skipped while the form is minimized. An editor that refuses to leave is closed without
    ''' committing. The back buffer is reallocated at the new client size, and the old buffer and
    ''' graphics are disposed only after their replacements exist. Any exception is swallowed.
    ''' </summary>
    Private Sub UTable_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        If TypeOf Me.TopLevelControl Is Form Then
            If CType(Me.TopLevelControl, Form).WindowState = FormWindowState.Minimized Then Exit Sub
        End If
        Dim bgc As BufferedGraphicsContext = BufferedGraphicsManager.Current
        Try
            Using RenderBlock()
                If Me.Editor IsNot Nothing AndAlso Me.LeaveEdit = False Then
                    Me.FinishEdit()
                End If
                Dim old_buffer As BufferedGraphics = Me.BackBuffer
                Dim old_target As Graphics = backBufferTarget
                backBufferTarget = Me.CreateGraphics()
                Me.BackBuffer = bgc.Allocate(backBufferTarget, Me.ClientRectangle)
                If old_buffer IsNot Nothing Then old_buffer.Dispose()
                If old_target IsNot Nothing Then old_target.Dispose()
                LayoutCacheInvalid = True
            End Using
        Catch ex As System.Exception
        End Try
    End Sub
    Private Sub UTable_DraggingScroll(ByVal table As UTable, ByVal dx As Integer, ByVal dy As Integer) Handles Me.DraggingScroll
        ' Range selection claims the drag-scroll first. Otherwise a record drag handles it.
        If range_DraggingOverflow(dx, dy) Then
        Else
            recordDrag_DraggingOverflow(dx, dy)
        End If
    End Sub
    Private Sub draggingScrollTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles draggingScrollTimer.Tick
        With draggingScrollMove
            ' The timer keeps raising DraggingScroll for as long as the tracked offset is
            ' non-zero.
            If .dx <> 0 Or .dy <> 0 Then
                RaiseEvent DraggingScroll(Me, .dx, .dy)
            End If
        End With
    End Sub
    Private Function drag_MouseMove(ByVal e As MouseEventArgs) As Boolean
        draggingScrollMove.Update(Me, e.Location)
        Return False
    End Function
    Private Sub UTable_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Validating
        If Editor() IsNot Nothing Then
            ' Cancelling validation while editing keeps focus in this control.
            e.Cancel = True
        End If
    End Sub
#End Region
#Region "Clipboard"
    ''' <summary>
    ''' Nothing becomes an empty string. A value containing CR has its CRs removed, its quotes
    ''' doubled and is wrapped in quotes. Example: a, CR LF, b"c becomes "a, LF, b""c". Values
    ''' without CR are returned unchanged, even if they contain quotes.
    ''' </summary>
    Protected Shared Function _SanitizeClipboard(ByVal v As String) As String
        Dim ret As String = v
        If ret Is Nothing Then
            ret = ""
        End If
        If ret.Contains(vbCr) Then
            ret = ret.Replace(vbCr, "")
            ret = ret.Replace("""", """""")
            ret = """" & ret & """"
        End If
        Return ret
    End Function
#End Region
#Region "Event Defines"
    '
    Public Event RecordCreated As RecordCreatedEventHandler
    Public Event RecordAdded As RecordAddedEventHandler
    Public Event RecordMoved As RecordMovedEventHandler
    Public Event RecordRemoved As RecordRemovedEventHandler
    '
    Public Event RecordEnter As RecordEnterEventHandler
    Public Event ContentValidated As ContentValidatedEventHandler
    Public Event ContentEnter As ContentEnterEventHandler
    Public Event Sorted As SortedEventHandler
    '
    Public Event FieldValidating As FieldValidatingEventHandler
    Public Event FieldValidated As FieldValidatedEventHandler
    Public Event FieldValueChanged As FieldValueChangedEventHandler
    Public Event FieldEntering As FieldEnteringEventHandler
    Public Event FieldEnter As FieldEnterEventHandler
    Public Event FieldLeave As FieldLeaveEventHandler
    '
    Public Event FieldMouseDown As FieldMouseDownEventHandler
    Public Event FieldMouseUp As FieldMouseUpEventHandler
    Public Event FieldMouseMove As FieldMouseMoveEventHandler
    Public Event FieldClick As FieldClickEventHandler
    Public Event FieldDoubleClick As FieldDoubleClickEventHandler
    Public Event FieldKeyDown As FieldKeyDownEventHandler
    Public Event FieldKeyPress As FieldKeyPressEventHandler
    Public Event FieldKeyUp As FieldKeyUpEventHandler
    ''' <summary>
    ''' Raised before a double-click starts editing. Setting cancel blocks the edit.
    ''' </summary>
    Public Event FieldSelected As FieldSelectedEventHandler
    Public Event FieldButtonClick As FieldButtonClickEventHandler
    '
    Public Event EditStarting As EditStartingEventHandler
    Public Event EditStart As EditStartEventHandler
    Public Event EditLeaving As EditLeavingEventHandler ' cancelable
    Public Event EditFinished As EditFinishedEventHandler
    Public Event EditorValueChanged As EditorValueChangedEventHandler
    '
    Public Event InitializeEditor As InitializeEditorEventHandler
    Public Event LayoutUpdating As LayoutUpdatingEventHandler
    Public Event DecideScrollRect As DecideScrollRectEventHandler
    Public Event FocusNextField As FocusNextFieldEventHandler
    Public Event FocusNextControl As FocusNextControlEventHandler
    '
    Public Event CreatingCaption As CreatingCaptionEventHandler
    Public Event DraggingScroll As DraggingScrollEventHandler
    Public Event VerticalMergingBreak As VerticalMergingBreakEventHandler
    '
    Public Event UserResizeStarting As UserResizeStartingEventHandler
    Public Event RecordDragStarting As RecordDragStartingEventHandler
    Public Event RecordDragging As RecordDraggingEventHandler
    Public Event RecordDragFinished As RecordDragFinishedEventHandler
    '
    Public Event UndoFinished As UndoFinishedEventHandler
    Public Event RedoFinished As RedoFinishedEventHandler
    '
    Public Event SetupSetting As SetupSettingEventHandler
    Public Event SetupBoderSetting As SetupBoderSettingEventHandler
#End Region
#Region "Classes"
    '---------------------------------------
    'Table Settings 
    '---------------------------------------
    Public Cols As CGrids

    ''' <summary>
    ''' Header, footer and body are all measured by column auto-fit. The header's row height defines
    ''' the band where column edges can be grabbed.
    ''' </summary>
    Public HeaderContent As CContent
    Public FooterContent As CContent
    Public Content As CContent
#End Region

#Region "Optimize Layout"
    '---------------------------------------
    ' Optimize
    '---------------------------------------
    Public LayoutCache As CLayoutCache
    ''' <summary>
    ''' Rectangles from the last render, used for hit testing and for placing the editor.
    ''' </summary>
    Public RenderCache As CRenderCache
    ''' <summary>
    ''' Reallocated on every resize at the current client size.
    ''' </summary>
    Public BackBuffer As BufferedGraphics
    ''' <summary>
    ''' Graphics the back buffer was allocated against, kept so it can be disposed on the next
    ''' resize.
    ''' </summary>
    Private backBufferTarget As Graphics

    ''' <summary>
    ''' Decides input keys, handles dialog keys and moves focus after an edit is left.
    ''' </summary>
    Public KeyboardOperation As CKeyboardOperation
#End Region

#Region "Scrolling"
    '---------------------------------------
    ' Scrolling
    '---------------------------------------
#End Region
#Region "Sort"
    '---------------------------------------
    'sort operation
    '---------------------------------------
#End Region
#Region "FocusFieldDecorator"
#End Region

#Region "Undo Action"
    '---------------------------------------
    ' Undo Action
    '---------------------------------------
    Public UndoBuffer As List(Of List(Of CModifyContainer))
    Public RedoBuffer As List(Of List(Of CModifyContainer))
#End Region

#Region "class fields"
    '---------------------------------------
    'Class Fields
    '---------------------------------------
    Private _FocusField As CField
    Private _SelectRange As CRange
    ''' <summary>
    ''' While set, editing cannot start.
    ''' </summary>
    Public DraggingRecord As CRecord
    Private draggingEditBlock As CEditBlock
    Protected _RenderBlock As CRenderBlock

    Protected _EditBlock As CEditBlock

#End Region

End Class
