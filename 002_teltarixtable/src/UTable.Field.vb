' Represents one field of a table record: it holds the field's value and places it in the table's
' column and row grids, and it decides whether the field can be focused or edited. Reads and
' writes of Value go to the table's editor while this field is focused, otherwise to a pending
' value buffer if one exists, and otherwise to the committed raw value. Commits go through
' ValueCommit, which can raise the table's value-changed notification and record an undo entry.
' Init must run before other members are used, because nearly every member dereferences Record or
' Desc.
Imports System.ComponentModel

Partial Public Class UTable
Inherits Control
    Partial Public Class CField
        ''' <summary>
        ''' Identifies the field within its record; Init sets it and nothing in this class reads it.
        ''' </summary>
        Public Key As Object
        ''' <summary>
        ''' Supplies the layout span (Col, Cols, Row, Rows) and the Provider that regularizes values
        ''' and creates modify entries.
        ''' </summary>
        Public Desc As CFieldDesc
        Public Record As CRecord

        '--- events ---'
        Public Event Enter As EnterEventHandler
        Public Event Leave As LeaveEventHandler
        Public Event MouseDown As MouseDownEventHandler
        Public Event MouseMove As MouseMoveEventHandler
        Public Event MouseUp As MouseUpEventHandler
        Public Event Click As ClickEventHandler
        Public Event DoubleClick As DoubleClickEventHandler
        Public Event KeyDown As KeyDownEventHandler
        Public Event KeyUp As KeyUpEventHandler
        Public Event KeyPress As KeyPressEventHandler
        Public Event ValueChanged As ValueChangedEventHandler
        Public Event EditorValueChanged As EditorValueChangedEventHandler
        Public Event EditStarting As EditStartingEventHandler
        Public Event EditStart As EditStartEventHandler
        Public Event EditFinished As EditFinishedEventHandler
        Public Event ButtonClick As ButtonClickEventHandler
        '--- select event ---'
        Public Event Selected As SelectedEventHandler


        '--- logical field position changed ---'
        Public Event FocusNextField As FocusNextFieldEventHandler
        Public Event FocusNextControl As FocusNextControlEventHandler

        ''' <summary>
        ''' Wires the field to its record and descriptor; Table, Content and all layout lookups go
        ''' through Record and Desc, so they fail until this has run.
        ''' </summary>
        Friend Sub Init(ByVal key As Object, ByVal record As CRecord, ByVal fieldDesc As CFieldDesc)
            Me.Key = key
            Me.Record = record
            Me.Desc = fieldDesc
        End Sub

        '--- setting ---'
        Private _Setting As CSetting
        ''' <summary>
        ''' Tests for a setting without triggering the lazy creation in the Setting getter.
        ''' </summary>
        Public Function HasSetting() As Boolean
            Return Me._Setting IsNot Nothing
        End Function

        ''' <summary>
        ''' Drops the current setting, so the next Setting read creates a fresh default CSetting.
        ''' </summary>
        Public Sub ClearSetting()
            Me.Setting = Nothing
        End Sub

        Public Property Setting() As CSetting
            Get
                If Me._Setting Is Nothing Then Me._Setting = New CSetting
                Return Me._Setting
            End Get
            Set(ByVal value As CSetting)
                Me._Setting = value
            End Set
        End Property

        '--- value property ---'
        Private _Value As Object 'buffer value
        ''' <summary>
        ''' While the field is focused, Editor returns the table's editor, so the getter returns
        ''' live, uncommitted editor text in preference to the buffer or the committed value.
        ''' </summary>
        Public Overridable Property Value() As Object
            Get
                If Me.Editor IsNot Nothing Then Return Me.Editor.Value
                If Me.valueBuffer IsNot Nothing Then Return Me.valueBuffer.Value

                Return Me.rawValue
            End Get
            Set(ByVal v As Object)
                ' Any redraws triggered by the write are grouped inside the render block. The
                ' value is regularized by the provider before it reaches any target. Editor and
                ' buffer writes return early without committing; only when neither exists does the
                ' value go straight to ValueCommit.
                Using Me.Table.RenderBlock()
                    Dim v_regularized As Object = Me.Desc.Provider.ValueRegularize(v, Me.Editor)
                    If Me.Editor IsNot Nothing Then
                        Me.Editor.Value = v_regularized
                        Return
                    End If
                    If Me.valueBuffer IsNot Nothing Then
                        Me.valueBuffer.Value = v_regularized
                        Return
                    End If
                    Me.ValueCommit(v_regularized)
                End Using
            End Set
        End Property

        Public Sub ValueCommit(ByVal v As Object)
            Me.ValueCommit(v, Nothing)
        End Sub

        ''' <summary>
        ''' The modify entry is created before rawValue is overwritten, so the provider sees the
        ''' field while it still holds its previous value. If Modified reports no change, the new
        ''' value stays stored but no event, undo entry or extension hook follows. An undo entry is
        ''' recorded only when both the table and the provider allow it.
        ''' </summary>
        Friend Sub ValueCommit(ByVal v As Object, ByVal fieldModify As CFieldModify)
            '--- fieldModify Modify Start ---'
            Dim modify As CFieldModify = fieldModify
            If modify Is Nothing Then
                modify = Me.Desc.Provider.CreateModifyField(Me)
            End If
            Me.rawValue = v
            If Not modify.Modified(Me) Then Return

            Me.Table.raiseFieldValueChanged(Me)

            If Me.Table.UndoBufferEnabled AndAlso Me.Desc.Provider.UndoEnabled Then
                modify.SetUp(Me)
                Me.Content.addModify(modify)
            End If

            Me.extend_on_setValue()
        End Sub

        '--- for reflect another valueBuffer,no commit,no events,no undobuffer---'
        Public Function CommittedValue() As Object
            Return Me.rawValue
        End Function

        ''' <summary>
        ''' Overridable so a subclass can redirect storage; the Value getter, CommittedValue and
        ''' ValueCommit all pass through here.
        ''' </summary>
        Protected Overridable Property rawValue() As Object
            Get
                Return Me._Value
            End Get
            Set(ByVal value As Object)
                Me._Value = value
            End Set
        End Property

        '--- layout ---'
        Public Function LeftCol() As CGrid
            ' Scans the spanned columns left to right and returns the first visible one. For
            ' example, with Col=3 and Cols=2 it checks Cols(3) and then Cols(4). It returns
            ' Nothing if all are hidden or Cols is 0.
            For i As Integer = 0 To Me.Desc.Layout.Cols - 1 : Dim grid As CGrid = Me.Table.Cols(Me.Desc.Layout.Col + i)
                If grid.Visible Then Return grid
            Next
        
            Return Nothing
        End Function

        Public Function RightCol() As CGrid
            ' Same scan as LeftCol but from the last spanned column backwards, so it gives the
            ' rightmost visible column.
            For i As Integer = Me.Desc.Layout.Cols - 1 To 0 Step -1 : Dim grid As CGrid = Me.Table.Cols(Me.Desc.Layout.Col + i)
                If grid.Visible Then Return grid
            Next
        
            Return Nothing
        End Function

        Public Function TopRow() As CGrid
            ' Rows are looked up in the record, not the table, because each record owns its own
            ' row grids.
            For i As Integer = 0 To Me.Desc.Layout.Rows - 1 : Dim grid As CGrid = Me.Record.Rows(Me.Desc.Layout.Row + i)
                If grid.Visible Then Return grid
            Next
        
            Return Nothing
        End Function

        Public Function BottomRow() As CGrid
            For i As Integer = Me.Desc.Layout.Rows - 1 To 0 Step -1 : Dim grid As CGrid = Me.Record.Rows(Me.Desc.Layout.Row + i)
                If grid.Visible Then Return grid
            Next

            Return Nothing
        End Function

        '--- content/table/record ---'
        Public Function Content() As CContent
        
            Return Me.Record.Content
        End Function

        Public Function Table() As UTable
        
            Return Me.Record.Table
        End Function

        Public Function TopLevelContent() As CContent
        
            Return Me.Record.TopLevelContent
        End Function

        Public Function TopLevelRecord() As CRecord
        
            Return Me.Record.TopLevelRecord
        End Function

        '--- editor control ---'
        Private valueBuffer As _CValueBuffer

        ''' <summary>
        ''' The allowance comes from a freshly built dynamic setting and is passed to the table's
        ''' EditStarting raise before it is returned, so every query also produces that
        ''' notification.
        ''' </summary>
        Public Function Editable() As EAllow
            Dim allow As EAllow = Me.DynamicSetting.Editable()

            Me.Table.raiseEditStarting(Me, allow)

            Return allow
        End Function

        Public Sub Visualize()
            Me.Record.Visualize()
        End Sub

        '--- record may be not visible/contentEnabled, but will be referred child's visible to local ---'
        Public Function Focusable() As Boolean
            If Me.Desc.Layout Is Nothing Then Return False
            If Not Me.Desc.Provider.Focusable Then Return False
            '--- if content enabled = false, all of record's field is disabled ---'
            Dim content As CContent = Me.Content
            ' Walks up through each parent record's content; a single disabled content at any
            ' level makes the field unfocusable.
            Do
                If Not content.Enabled Then Return False
                If content.ParentRecord Is Nothing Then Exit Do
                content = content.ParentRecord.Content
            Loop
            '--- if record is not visible,all of the field in that record is disabled. ---'
            Dim record As CRecord = Me.Record
            ' Checks both the record and its content for visibility at every nesting level until a
            ' record with no parent content record is reached.
            Do While record IsNot Nothing
                If Not record.Visible OrElse Not record.Content.Visible Then Return False
                record = record.Content.ParentRecord
            Loop

            '--- if all of the col is not visible,field can't get focus
            Dim visible As Boolean = False
            ' At least one spanned column and one spanned row must be visible. This matches
            ' LeftCol and TopRow returning something other than Nothing.
            For i As Integer = 0 To Me.Desc.Layout.Cols - 1
                If Me.Table.Cols(Me.Desc.Layout.Col + i).Visible Then
                    visible = True
                    Exit For
                End If
            Next
            If Not visible Then Return False

            Dim rowVisible As Boolean = False
            For i As Integer = 0 To Me.Desc.Layout.Rows - 1
                If Me.Record.Rows(Me.Desc.Layout.Row + i).Visible Then
                    rowVisible = True
                    Exit For
                End If
            Next
            Return rowVisible

        End Function

        ''' <summary>
        ''' Focus is owned by the table, so setting FocusField moves focus away from whichever field
        ''' held it.
        ''' </summary>
        Public Sub Focus()
        
            Me.Table.FocusField = Me
        End Sub

        Public Function Focused() As Boolean
        
            Return Me Is Me.Table.FocusField
        End Function

        Public Function Editor() As IEditor
        
            Return If(Me.Focused, Me.Table.Editor, Nothing)
        End Function

        ''' <summary>
        ''' A new CDynamicSetting is built on every call; nothing is cached between calls.
        ''' </summary>
        Public Function DynamicSetting() As CDynamicSetting
        
            Return New CDynamicSetting(Me)
        End Function

        '--- event callback ---'
        Friend Sub raiseValidating(ByVal e As CancelEventArgs)
            RaiseEvent Validating(Me, e)
        End Sub

        Friend Sub raiseValidated()
            RaiseEvent Validated(Me)
        End Sub

        Friend Sub raiseValueChanged()
            RaiseEvent ValueChanged(Me)
        End Sub

        Friend Sub raiseEditorValueChanged()
            RaiseEvent EditorValueChanged(Me)
        End Sub

        ''' <summary>
        ''' Cancel is passed ByRef, so an Entering handler can set it and the caller sees the
        ''' change.
        ''' </summary>
        Friend Sub raiseEntering(ByRef cancel As Boolean)
            RaiseEvent Entering(Me, cancel)
        End Sub

        Friend Sub raiseEnter()
            RaiseEvent Enter(Me)
        End Sub

        Friend Sub raiseLeave()
            RaiseEvent Leave(Me)
        End Sub

    End Class

End Class
