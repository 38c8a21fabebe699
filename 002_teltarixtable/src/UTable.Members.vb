' Holds the core state of the table control and the operations that rebuild or change it. The
' constructor and ResetAll create fresh header, body and footer contents, the column grids and the
' caches. CreateCaption builds caption records from the chain of record providers. The raise*
' wrappers pass each notification to the field-level handler first and then to the table-level
' event. Edits are recorded into grouped undo/redo stacks, and an active edit block batches them
' into a single undo step. CField adds measuring and auto-extend logic that enlarges rows or
' columns to fit a field's content.
Option Strict On

Imports System.ComponentModel

Partial Public Class UTable
    Inherits Control

#Region "resizing cursor"
#End Region

    Private finishEdit_flg As Boolean = False

    Public MouseDoubleClicking As Boolean = False

    Private draggingScrollMove As New CDraggingScrollMove()
    ''' <summary>
    ''' Fires every 50 ms from construction onward; it is stopped and disposed when the window
    ''' handle is destroyed.
    ''' </summary>
    Private WithEvents draggingScrollTimer As New Timer()
    Public FocusGrid As New CGrid.CPoint()
    Private imeSetUpFlag As Boolean = False

    Private _RangeDragging As Boolean = False

    Private render_flg As Boolean = False

    Public ScrollBarWidth As Integer = 16

#Region "property"

    Public Setting As New CGlobalSetting()

    Public LayoutCacheInvalid As Boolean = False

    Public DefaultGridSize As New CGrid.CSize()

    Public AutoExtend As New CAutoExtend

    Public WithEvents VScrollBar As ScrollBar = New CVScrollBar()
    Public WithEvents HScrollBar As ScrollBar = New CHScrollBar()

    Public SortState As New CSortState

    Public Comparer As New CComparer

    Public FocusFieldDecorator As IFieldDecorator = New CFocusDecorator
    Public StrictMouseLocation As Boolean = True

    ''' <summary>
    ''' When addModify pushes a group beyond this count, the oldest groups are dropped from the
    ''' front of UndoBuffer.
    ''' </summary>
    Public UndoBufferMax As Integer = 100
    Private _UndoBufferEnabled As Boolean = False
    Private _FixedCols As Integer = 0 ' VScrollBar領域を考慮していない.
    Private _NotSelectableCols As Integer = 0
    Private scrollPlaceHolderPanel As New Panel()
    ''' <summary>
    ''' Set only while Undo or Redo replays changes, so the modifications they cause are not
    ''' recorded again and do not clear RedoBuffer.
    ''' </summary>
    Private _ignoreUndoBufferEnabled As Boolean = False
#End Region


    ''' <summary>
    ''' Uses a default CKeyboardOperation, so the parameterless and explicit constructors follow the
    ''' same setup path.
    ''' </summary>
    Public Sub New()
        Me.New(New CKeyboardOperation)
    End Sub
    Public Sub New(ByVal operation As CKeyboardOperation)
        MyBase.New()
        ' ResetAll runs before the defaults below are applied, so the contents, column grids and
        ' caches exist when those later lines touch the table.
        ResetAll()
        DefaultGridSize.Row = 20
        DefaultGridSize.Col = 100
        AutoExtend.Row = False
        AutoExtend.Col = False
        Me.BackColor = Color.Black
        Me.KeyboardOperation = operation
        VScrollBar.TabStop = False
        HScrollBar.TabStop = False
        scrollPlaceHolderPanel.Visible = False ' この状態だととても長い。
        Me.Controls.Add(VScrollBar)
        Me.Controls.Add(HScrollBar)
        Me.Controls.Add(scrollPlaceHolderPanel)
        DoubleBuffered = True

        ' After ResetAll, the entry content is set explicitly to the main body content, whatever
        ' ResetAll left it pointing at.
        Setting.EnterContent = Content
        draggingScrollTimer.Interval = 50
        draggingScrollTimer.Enabled = True
    End Sub
    Private Sub UTable_HandleDestroyed(ByVal sender As Object, ByVal e As EventArgs) Handles Me.HandleDestroyed
        ' The null check and the reset to Nothing let this handler run again without disposing the
        ' timer twice.
        If Not draggingScrollTimer Is Nothing Then
            draggingScrollTimer.Enabled = False
            draggingScrollTimer.Dispose()
            draggingScrollTimer = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Replaces all three contents, the column grids and both caches, inside one RenderBlock scope.
    ''' The active edit is finished and the focus is cleared first, while the old contents still
    ''' exist.
    ''' </summary>
    Public Sub ResetAll()
        Using Me.RenderBlock
            FinishEdit()
            FocusField = Nothing
            FixedCols = 0
            ClearUndoBuffer()

            ' Each flag records whether the entry content pointed at the outgoing content object.
            ' If it did, the entry is moved to the replacement, so Setting never keeps a discarded
            ' content.
            Dim flg As Boolean = (Setting.EnterContent Is HeaderContent)
            HeaderContent = New CContent()
            HeaderContent.Table = Me
            If flg Then
                Setting.EnterContent = HeaderContent
            End If

            flg = (Setting.EnterContent Is FooterContent)
            FooterContent = New CContent()
            FooterContent.Table = Me
            If flg Then
                Setting.EnterContent = FooterContent
            End If

            flg = (Setting.EnterContent Is Content)
            Content = New CContent()
            Content.Table = Me
            If flg Then
                Setting.EnterContent = Content
            End If

            Cols = New CGrids()
            LayoutCache = New CLayoutCache()
            RenderCache = New CRenderCache()
            DraggingRecord = Nothing ' content bind 中の どこのタイミングで ResetAll() が呼ばれるか注意。 
            draggingEditBlock = Nothing
            VScrollBar.Visible = False
            HScrollBar.Visible = False
        End Using
    End Sub
    ''' <summary>
    ''' Example: column sizes 50, 100 (hidden), 30 and 40, with FixedCols=1 and NotSelectableCols=1.
    ''' The results are FixedColsSize=50, ColsSize=120, SelectableColsPos=[80,120] and
    ''' SelectableColsRev=[-1,-1,0,1]. Hidden columns add no size.
    ''' </summary>
    Private Sub updateLayoutCache()
        LayoutCache.ColsSize = 0
        LayoutCache.FixedColsSize = 0
        LayoutCache.SelectableCols = New List(Of CGrid)
        LayoutCache.SelectableColsPos = New List(Of Integer)
        LayoutCache.SelectableColsRev = New List(Of Integer)
        Dim selectableColsPos As Integer = 0
        For i As Integer = 0 To Cols.Count - 1
            If Cols.Item(i).Visible Then
                If i < FixedCols Then
                    LayoutCache.FixedColsSize += Cols.Item(i).Size
                End If
                ' The running position counts every visible column, including non-selectable ones.
                ' Each SelectableColsPos entry is therefore the right edge of that column measured
                ' from the table's left edge.
                selectableColsPos += Cols.Item(i).Size
                LayoutCache.ColsSize += Cols.Item(i).Size
                If i >= NotSelectableCols Then
                    LayoutCache.SelectableCols.Add(Cols.Item(i))
                    LayoutCache.SelectableColsPos.Add(selectableColsPos)

                End If
            End If
            ' Added for every column, whether hidden or not. It maps a column index to the index
            ' of the last selectable column at or before it, or -1 when there is none yet.
            LayoutCache.SelectableColsRev.Add(LayoutCache.SelectableCols.Count - 1)
        Next
    End Sub

    Public Sub CreateCaption()
        CreateCaption(EHAlign.DEFAULT)
    End Sub
    ''' <summary>
    ''' Gathers the provider chain by following ChildRecordProvider from the body content's
    ''' provider, so each nesting level gets its own caption level.
    ''' </summary>
    Public Sub CreateCaption(ByVal halign As EHAlign)
        Dim pl As New List(Of CRecordProvider)
        Dim p As CRecordProvider = Content.RecordProvider
        Do While p IsNot Nothing
            pl.Add(p)
            p = p.ChildRecordProvider
        Loop
        CreateCaption(halign, pl.ToArray)
    End Sub

    Public Sub CreateCaption(ByVal halign As EHAlign, ByVal ParamArray recordProviders() As CRecordProvider)
        Using Me.RenderBlock
            Dim captionContent As CContent = HeaderContent
            Dim i As Integer
            ' Each level's caption record goes into the current content. The next level is built
            ' as the child of that content's first record, which mirrors the provider nesting.
            For i = 0 To recordProviders.Length - 1
                createCaption_aux(captionContent, recordProviders(i), halign)
                captionContent = captionContent.Records(0).CreateChild()
            Next
            HeaderContent.LayoutCacheInvalid = True
        End Using
    End Sub
    ''' <summary>
    ''' Adds one caption record and fills it with a caption field for each field desc flagged
    ''' CreateCaption.
    ''' </summary>
    Private Sub createCaption_aux(ByVal caption_content As CContent, ByVal recordProvider As CRecordProvider, ByVal halign As EHAlign)
        Dim caption_record As CRecord = caption_content.AddRecord()

        Dim key As Object
        For Each key In recordProvider.FieldDescs.Keys
            If recordProvider.FieldDescs(key).CreateCaption Then
                Dim layout As CGrid.CRegion
                ' With MergeCaption set, the provider returns a layout that spans the key and its
                ' merge target, so one caption can cover several data fields.
                If recordProvider.FieldDescs(key).MergeCaption Is Nothing Then
                    layout = recordProvider.Layout(key)
                Else
                    layout = recordProvider.Layout(key, recordProvider.FieldDescs(key).MergeCaption)
                End If
                If layout IsNot Nothing Then
                    ' Cloned so that changes to the caption's layout do not alter the data field's
                    ' layout object. A Nothing layout is passed through unchanged.
                    layout = layout.Clone()
                End If
                Dim desc As New CFieldDesc(CCaptionFieldProvider.FromDesc(recordProvider.FieldDescs(key)), layout)
                ' DEFAULT leaves the alignment taken from the provider's desc untouched.
                If halign <> EHAlign.DEFAULT Then
                    desc.Setting.HorizontalAlignment = halign
                End If
                Dim handled As Boolean = False
                ' Handlers can set handled to True to stop this caption field from being added,
                ' for example after adding their own.
                RaiseEvent CreatingCaption(key, desc, handled)
                If Not handled Then
                    ' The key is wrapped so caption fields live in their own key space, apart from
                    ' the data keys they label.
                    caption_record.AddField(UTable.CaptionKey(key), desc)
                End If
            End If
        Next key
    End Sub
    Public Shared Function CaptionKey(ByVal key As Object) As Object
        Return New CCaptionKey(key)
    End Function
    ''' <summary>
    ''' Unwraps a caption key back to its data key. Any other key, including Nothing, is returned as
    ''' it is.
    ''' </summary>
    Public Shared Function InnerKey(ByVal key As Object) As Object
        If TypeOf key Is CCaptionKey Then
            Return DirectCast(key, CCaptionKey).key
        End If
        Return key
    End Function

    ''' <summary>
    ''' Defaults to a recursive clear of the header, body and footer contents.
    ''' </summary>
    Public Sub Clear()
        Me.Clear(True)
    End Sub
    Public Sub Clear(ByVal recursive As Boolean)
        Using Me.RenderBlock
            HeaderContent.Clear(recursive)
            Content.Clear(recursive)
            FooterContent.Clear(recursive)
        End Using
    End Sub

    ''' <summary>
    ''' Creates the header record on first request, so callers always get a record back.
    ''' </summary>
    Public Function CaptionRecord() As CRecord
        If HeaderContent.Records.Count = 0 Then
            HeaderContent.AddRecord()
        End If
        Return HeaderContent.Records(0)
    End Function

    ''' <summary>
    ''' The field's own handler runs first and can set handled before the table-level FieldSelected
    ''' event sees it.
    ''' </summary>
    Public Sub RaiseFieldSelected(ByVal field As CField, Optional ByRef handled As Boolean = False)
        field.raiseSelected(handled)
        RaiseEvent FieldSelected(field, handled)
    End Sub

    Friend Sub raiseFieldValidating(ByVal field As CField, ByVal e As CancelEventArgs)

        field.RaiseValidating(e)
        RaiseEvent FieldValidating(field, e)
    End Sub
    Friend Sub raiseFieldValidated(ByVal field As CField)
        field.raiseValidated()
        RaiseEvent FieldValidated(field)
        ' While an edit block is open and not yet disposing, validated fields are collected in the
        ' block. Outside a block, the content's validated notification is raised at once for this
        ' field's key.
        If _EditBlock IsNot Nothing AndAlso Not _EditBlock.Disposing Then
            _EditBlock.AddEditedField(field)
        Else
            field.Content.raiseValidated(field.Key)
        End If
    End Sub
    Friend Sub raiseFieldValueChanged(ByVal field As CField)
        field.raiseValueChanged()
        RaiseEvent FieldValueChanged(field)
    End Sub
    Friend Sub raiseEditorValueChanged(ByVal field As CField)
        field.raiseEditorValueChanged()
        RaiseEvent EditorValueChanged(field)
    End Sub
    Friend Sub raiseFieldButtonClick(ByVal field As CField)
        field.raiseButtonClick()
        RaiseEvent FieldButtonClick(field)
    End Sub
    ''' <summary>
    ''' The editable value flows ByRef through the field handler and then the table handler, so
    ''' table-level handlers see and can override the field's decision.
    ''' </summary>
    Friend Sub raiseEditStarting(ByVal field As CField, ByRef editable As EAllow)
        field.raiseEditStarting(editable)
        RaiseEvent EditStarting(field, editable)
    End Sub
    Friend Sub raiseEditStart(ByVal field As CField, ByVal editor As IEditor)
        field.RaiseEditStart(editor)
        RaiseEvent EditStart(field, editor)
    End Sub
    Friend Sub raiseEditFinished(ByVal field As CField)
        field.RaiseEditFinished()
        RaiseEvent EditFinished(field)
    End Sub
    Friend Sub raiseRecordCreated(ByVal record As CRecord)
        RaiseEvent RecordCreated(record)
    End Sub
    Friend Sub raiseRecordAdded(ByVal record As CRecord)
        RaiseEvent RecordAdded(record)
    End Sub
    Friend Sub raiseRecordMoved(ByVal record As CRecord)
        RaiseEvent RecordMoved(record)
    End Sub
    Friend Sub raiseRecordRemoved(ByVal record As CRecord)
        RaiseEvent RecordRemoved(record)
    End Sub
    Friend Sub raiseRecordEnter(ByVal record As CRecord)
        RaiseEvent RecordEnter(record)
    End Sub
    Friend Sub raiseContentValidated(ByVal targetContent As CContent, ByVal key As Object)
        RaiseEvent ContentValidated(targetContent, key)
    End Sub
    Friend Sub raiseContentEnter(ByVal targetContent As CContent)
        RaiseEvent ContentEnter(targetContent)
    End Sub
    Friend Sub raiseSorted(ByVal targetContent As CContent, ByVal key As Object)
        RaiseEvent Sorted(targetContent, key)
    End Sub

    ''' <summary>
    ''' Both the field handler and the table handler share one handled flag, so either can claim the
    ''' focus move.
    ''' </summary>
    Friend Sub raiseFocusNextField(ByVal field As CField, ByVal forward As Boolean, ByRef handled As Boolean)
        field.raiseFocusNextField(forward, handled)
        RaiseEvent FocusNextField(field, forward, handled)
    End Sub

    Friend Sub raiseFocusNextControl(ByVal field As CField, ByVal forward As Boolean, ByRef handled As Boolean)
        field.raiseFocusNextControl(forward, handled)
        RaiseEvent FocusNextControl(field, forward, handled)
    End Sub

    Friend Sub raiseVerticalMergingBreak(ByVal field1 As CField, ByVal field2 As CField, ByRef break As Boolean)
        RaiseEvent VerticalMergingBreak(field1, field2, break)
    End Sub

    Friend Sub raiseSetupSetting(ByVal field As CField, ByRef fieldSetting As CSetting)
        RaiseEvent SetupSetting(field, fieldSetting)
    End Sub
    Friend Sub raiseSetupBorderSetting(ByVal record As CRecord, ByRef borderSetting As CBorderSetting)
        RaiseEvent SetupBoderSetting(record, borderSetting)
    End Sub

    ''' <summary>
    ''' Returns a new block only when none is active. A nested call returns Nothing, so callers must
    ''' allow for Nothing.
    ''' </summary>
    Public Function EditBlock() As CEditBlock
        If _EditBlock Is Nothing Then
            Dim result As CEditBlock = createEditBlock()
            _EditBlock = result
            Return result
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Overridable, so a derived table can supply its own CEditBlock type.
    ''' </summary>
    Protected Overridable Function createEditBlock() As CEditBlock
        Return New CEditBlock(Me)
    End Function

    Public Sub ClearUndoBuffer()
        If UndoBuffer IsNot Nothing Then
            UndoBuffer.Clear()
        End If
        If RedoBuffer IsNot Nothing Then
            RedoBuffer.Clear()
        End If
    End Sub
    ''' <summary>
    ''' Enabling creates the buffers only if they are missing, which keeps any existing history.
    ''' Disabling discards both buffers and all history.
    ''' </summary>
    Public Property UndoBufferEnabled() As Boolean
        Get
            Return _UndoBufferEnabled
        End Get
        Set(ByVal value As Boolean)
            _UndoBufferEnabled = value
            If UndoBufferEnabled Then
                If UndoBuffer Is Nothing Then
                    UndoBuffer = New List(Of List(Of CModifyContainer))
                End If
                If RedoBuffer Is Nothing Then
                    RedoBuffer = New List(Of List(Of CModifyContainer))
                End If
            Else
                UndoBuffer = Nothing
                RedoBuffer = Nothing
            End If
        End Set
    End Property

    ''' <summary>
    ''' Inside an edit block, the change joins the block's container list and becomes part of one
    ''' undo step. Outside a block, it is wrapped as a single-entry group and pushed at once.
    ''' </summary>
    Friend Sub addModify(ByVal targetContent As CContent, ByVal modify As IModify)
        If _ignoreUndoBufferEnabled OrElse UndoBuffer Is Nothing Then
            Return
        End If
        If _EditBlock IsNot Nothing Then
            _EditBlock.ModifyContainers.Add(New CModifyContainer(targetContent, modify))
        Else
            Dim modifyContainers As New List(Of UTable.CModifyContainer)
            modifyContainers.Add(New CModifyContainer(targetContent, modify))
            addModify(modifyContainers)
        End If
    End Sub
    ''' <summary>
    ''' Pushing a new group clears RedoBuffer. The count is then trimmed, for example with
    ''' UndoBufferMax=100 and 101 groups, RemoveRange(0,1) drops the oldest group.
    ''' </summary>
    Friend Sub addModify(ByVal modifyContainers As List(Of CModifyContainer))
        If _ignoreUndoBufferEnabled OrElse UndoBuffer Is Nothing Then
            Return
        End If
        UndoBuffer.Add(modifyContainers)
        RedoBuffer.Clear()
        If UndoBuffer.Count > UndoBufferMax Then
            UndoBuffer.RemoveRange(0, UndoBuffer.Count - UndoBufferMax)
        End If
    End Sub

    ''' <summary>
    ''' Undoes the newest group in reverse order of recording, so later changes are undone before
    ''' the ones they built on. The group then moves to RedoBuffer.
    ''' </summary>
    Public Sub Undo()
        If UndoBuffer Is Nothing OrElse UndoBuffer.Count = 0 Then
            Return
        End If
        _ignoreUndoBufferEnabled = True
        Try
            Dim i As Integer = UndoBuffer.Count - 1
            Dim modifyContainers = UndoBuffer.Item(i)
            Using Me.RenderBlock
                Dim j As Integer
                For j = modifyContainers.Count - 1 To 0 Step -1
                    Dim modifyContainer = modifyContainers(j)
                    modifyContainer.Modify.Undo(modifyContainer.Content)
                Next
                ' The group moves between the stacks only after every step succeeds. If a step
                ' throws, the group stays in UndoBuffer and RedoBuffer is left unchanged.
                RedoBuffer.Add(modifyContainers)
                UndoBuffer.RemoveAt(i)
            End Using
            RaiseEvent UndoFinished(Me, modifyContainers)
        Finally
            ' Reset in Finally, so recording resumes even if an undo step throws.
            _ignoreUndoBufferEnabled = False
        End Try
    End Sub

    ''' <summary>
    ''' Reapplies the newest redo group in the original recording order, then moves it back onto
    ''' UndoBuffer.
    ''' </summary>
    Public Sub Redo()
        If RedoBuffer Is Nothing OrElse RedoBuffer.Count = 0 Then
            Return
        End If
        _ignoreUndoBufferEnabled = True
        Try
            Dim i As Integer = RedoBuffer.Count - 1
            Dim modifyContainers = RedoBuffer.Item(i)
            Using Me.RenderBlock
                Dim j As Integer
                For j = 0 To modifyContainers.Count - 1
                    Dim modifyContainer = modifyContainers(j)
                    modifyContainer.Modify.Redo(modifyContainer.Content)
                Next
                UndoBuffer.Add(modifyContainers)
                RedoBuffer.RemoveAt(i)
            End Using
            RaiseEvent RedoFinished(Me, modifyContainers)
        Finally
            _ignoreUndoBufferEnabled = False
        End Try
    End Sub

    Partial Public Class CField
        Public Decorator As IFieldDecorator = Nothing

        ''' <summary>
        ''' Measures against the bottom-right grid cell of the field's layout, without column
        ''' fixing.
        ''' </summary>
        Public Function GetAdjustSize() As CGrid.CSize
            Dim layout As CGrid.CRegion = Desc.Layout
            Return GetAdjustSize(New CGrid.CPoint(layout.Row + layout.Rows - 1, layout.Col + layout.Cols - 1), False)
        End Function
        ''' <summary>
        ''' Returns an empty size when there is no back buffer, because there is no Graphics to
        ''' measure with. Otherwise the provider's pixel size is converted into the grid size that
        ''' the row at point.Row and the column at point.Col would need for the whole span to fit.
        ''' </summary>
        Public Function GetAdjustSize(ByVal point As CGrid.CPoint, ByVal colFix As Boolean) As CGrid.CSize
            If Table.BackBuffer Is Nothing Then
                Return New CGrid.CSize()
            End If
            Dim fieldDesc As CFieldDesc = Me.Desc
            Dim pixelSize As Size = fieldDesc.Provider.GetAdjustSize(Table.BackBuffer.Graphics, Me, colFix)
            Return New CGrid.CSize(Record.Rows.GetSizeByEntireSize(fieldDesc.Layout.Row, fieldDesc.Layout.Rows, point.Row, pixelSize.Height), Table.Cols.GetSizeByEntireSize(fieldDesc.Layout.Col, fieldDesc.Layout.Cols, point.Col, pixelSize.Width))
        End Function
        ''' <summary>
        ''' Runs only when the field has a layout and at least one AutoExtend direction is on. It
        ''' only ever enlarges a grid, never shrinks one.
        ''' </summary>
        Private Sub extend_on_setValue()
            If Desc.Layout IsNot Nothing And (Table.AutoExtend.Col Or Table.AutoExtend.Row) Then
                Dim layout As CGrid.CRegion = Desc.Layout
                Dim adjustSize As CGrid.CSize = GetAdjustSize(New CGrid.CPoint(layout.Row + layout.Rows - 1, layout.Col + layout.Cols - 1), True)
                If Table.AutoExtend.Row Then
                    Dim bottom_row As CGrid = Me.BottomRow()
                    ' Rows belong to the record, so growing one invalidates the layout cache of
                    ' the top-level content.
                    If bottom_row IsNot Nothing AndAlso bottom_row.Size < adjustSize.Row Then
                        bottom_row.Size = adjustSize.Row
                        TopLevelContent.LayoutCacheInvalid = True
                    End If
                End If
                If Table.AutoExtend.Col Then
                    Dim right_col As CGrid = Me.RightCol()
                    ' Columns are shared by the whole table, so growing one invalidates the
                    ' table's layout cache.
                    If right_col IsNot Nothing AndAlso right_col.Size < adjustSize.Col Then
                        right_col.Size = adjustSize.Col
                        Table.LayoutCacheInvalid = True
                    End If
                End If
                adjustSize = Nothing
                layout = Nothing
            End If
        End Sub

#Region "events for coding"
        Public Event Validating As ValidatingEventHandler
        Public Event Validated As ValidatedEventHandler
        Public Event Entering As EnteringEventHandler
#End Region
    End Class
End Class
