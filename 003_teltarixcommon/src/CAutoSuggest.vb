' Attaches an incremental suggestion list to an input control. When the target's value changes
' while it has focus, CAutoSuggest cancels pending work, closes any open list, stores the typed
' value and starts a 100 ms timer. The first tick starts a worker thread that builds a DataTable
' through the schema's suggest builder or CDefaultSuggestTableBuilder; later ticks open
' CDropDownForm once that table is set. The nested form shows the rows under the target, and keys,
' the mouse wheel and clicks move the focus or write the chosen value back. Value and dataTable
' are shared between the UI thread and the worker, each under its own lock.
Imports teltarix.table

Public Class CAutoSuggest
    Public Schema As CInputSchema
    Public TableProvider As ITableProvider
    Public WithEvents Target As IDropDownAttachable
    ''' <summary>
    ''' Caps how many distinct rows fillToDataTable adds; it is read from the framework settings
    ''' when the instance is created.
    ''' </summary>
    Public ItemCount As Integer = FrameworkSettings.MFrameworkSettings.AutoSuggestItemCount
    Public CancelEnterKeyOnDecide As Boolean = FrameworkSettings.MFrameworkSettings.CancelEnterKeyOnDecide
    Public WithEvents DropDownForm As CDropDownForm = Nothing
    Dim WithEvents targetControl As Control
    ''' <summary>
    ''' Worker running _selectData. Nothing means no query has started for the current value, which
    ''' is how timer_Tick tells its first tick from its polling ticks.
    ''' </summary>
    Dim selectDataThread As System.Threading.Thread = Nothing
    ''' <summary>
    ''' Value and dataTable each have a lock because the worker reads Value and writes dataTable
    ''' while the UI thread does the reverse.
    ''' </summary>
    Dim _valueLock As New Object
    Dim _value As Object
    Dim _dataTableLock As New Object
    Dim _dataTable As DataTable = Nothing

    Public Sub New(ByVal target As IDropDownAttachable, ByVal schema As CInputSchema, ByVal tableProvider As ITableProvider)
        Me.Target = target
        targetControl = Me.Target.Control()

        ' The stored schema is the relation of the passed schema, so every field name used later
        ' comes from that relation.
        Me.Schema = schema.Relation
        Me.TableProvider = tableProvider
    End Sub

    ''' <summary>
    ''' Join comes before clearing dataTable so a query still running for the old text cannot set
    ''' its result after the clear. Join blocks the UI thread until that query ends.
    ''' </summary>
    Private Sub Target_ValueChanged() Handles Target.ValueChanged
        If Not timer Is Nothing Then
            timer.Dispose()
            timer = Nothing
        End If
        If Not selectDataThread Is Nothing Then
            selectDataThread.Join()
            selectDataThread = Nothing
        End If
        Me.dataTable = Nothing

        DropDownClose()

        ' When the control is not focused, the change only resets state and starts no new query.
        If targetControl.Focused Then
            'target.Value()はデータタイプと合っている必要がある
            Me.Value = Target.Value()
            ' An empty or Nothing value starts no timer, so a cleared box shows no list.
            If Not String.IsNullOrEmpty(Me.Value) Then
                timer = New Timer
                timer.Interval = 100
                timer.Enabled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reporting Enter, Up and Down as non-input keys sends them to the ProcessDialogKey handler
    ''' below.
    ''' </summary>
    Private Sub Target_IsInputKey(ByVal key As Keys, ByRef value As Boolean) Handles Target.IsInputKey
        Select Case key
            Case Keys.Enter, Keys.Up, Keys.Down
                value = False
        End Select
    End Sub

    ''' <summary>
    ''' Enter and Escape both commit the focused row's key value, with True as the second argument.
    ''' Up and Down only preview it, passing False.
    ''' </summary>
    Private Sub Target_ProcessDialogKey(ByVal key As Keys, ByRef handled As Boolean) Handles Target.ProcessDialogKey
        Select Case key
            Case Keys.Enter, Keys.Escape
                If DropDownForm Is Nothing Then Exit Sub

                If Not DropDownForm.Table.FocusField Is Nothing Then Target.SetValue(DropDownForm.Table.FocusField.Value, True)
                DropDownClose()
                If CancelEnterKeyOnDecide Then
                    ' For example, with CancelEnterKeyOnDecide on and AutoSuggestFocusNext off,
                    ' handled becomes True and the key is consumed. With AutoSuggestFocusNext on,
                    ' the key goes on to default processing.
                    handled = Not FrameworkSettings.MFrameworkSettings.AutoSuggestFocusNext
                End If

            Case Keys.Up
                If DropDownForm Is Nothing Then Exit Sub

                DropDownForm.MoveUp()
                If Not DropDownForm.Table.FocusField Is Nothing Then Target.SetValue(DropDownForm.Table.FocusField.Value, False)
                handled = True

            Case Keys.Down
                If DropDownForm Is Nothing Then Exit Sub

                DropDownForm.MoveDown()
                If Not DropDownForm.Table.FocusField Is Nothing Then Target.SetValue(DropDownForm.Table.FocusField.Value, False)
                handled = True
        End Select
    End Sub

    ''' <summary>
    ''' A positive Delta (wheel turned away from the user) moves up the list; zero or negative moves
    ''' down.
    ''' </summary>
    Private Sub targetControl_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles targetControl.MouseWheel
        If DropDownForm Is Nothing Then Exit Sub

        If e.Delta > 0 Then
            DropDownForm.MoveUp()
        Else
            DropDownForm.MoveDown()
        End If

        If Not DropDownForm.Table.FocusField Is Nothing Then Target.SetValue(DropDownForm.Table.FocusField.Value, False)
    End Sub

    ''' <summary>
    ''' Runs on the worker thread. An empty or Nothing result leaves dataTable Nothing, so the timer
    ''' keeps polling without opening a list until the next value change.
    ''' </summary>
    Private Sub _selectData()
        Dim tableBuilder As ISuggestTableBuilder
        If Not Schema.SuggestTableBuilder Is Nothing Then
            tableBuilder = Schema.SuggestTableBuilder
        Else
            tableBuilder = CDefaultSuggestTableBuilder.Instance
        End If
        Dim tbl As DataTable = tableBuilder.CreateSuggestTable(Me)
        If tbl Is Nothing OrElse tbl.Rows.Count <= 0 Then Exit Sub

        Me.dataTable = tbl
    End Sub

    Public Property Value() As Object
        Get
            SyncLock Me._valueLock
                Return Me._value
            End SyncLock
        End Get
        Set(ByVal value As Object)
            SyncLock Me._valueLock
                Me._value = value
            End SyncLock
        End Set
    End Property
    Private Property dataTable() As DataTable
        Get
            SyncLock Me._dataTableLock
                Return Me._dataTable
            End SyncLock
        End Get
        Set(ByVal value As DataTable)
            SyncLock Me._dataTableLock
                Me._dataTable = value
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' The Tick handler signature matches the Windows Forms timer, so ticks run on the UI thread,
    ''' where creating the form is allowed.
    ''' </summary>
    Private WithEvents timer As Timer
    ''' <summary>
    ''' For example, if the query takes 250 ms, the list opens on the third or fourth 100 ms tick,
    ''' and the timer is then disposed.
    ''' </summary>
    Private Sub timer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timer.Tick
        If selectDataThread Is Nothing Then
            selectDataThread = New System.Threading.Thread(AddressOf _selectData)
            selectDataThread.Start()
        Else
            If Not dataTable Is Nothing Then
                DropDown()
                timer.Dispose()
                timer = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' The parent check matters because the form's constructor converts the target's position
    ''' through Parent. SetFocus afterwards returns focus to the target so typing can continue.
    ''' </summary>
    Public Sub DropDown()
        If Me.DropDownForm Is Nothing AndAlso Not Me.targetControl.Parent Is Nothing AndAlso targetControl.Focused Then
            Me.DropDownForm = New CDropDownForm(Me, dataTable)
            Me.DropDownForm.Show()
            Target.SetFocus()
        End If
    End Sub

    ''' <summary>
    ''' Clearing the WithEvents field also detaches the Decide and DropDownClose handlers from the
    ''' closed form.
    ''' </summary>
    Public Sub DropDownClose()
        If Not Me.DropDownForm Is Nothing Then
            Me.DropDownForm.SafeClose()
            Me.DropDownForm = Nothing
        End If
    End Sub

    Private Sub DropDownForm_DropDownClose() Handles DropDownForm.DropDownClose
        DropDownClose()
    End Sub

    Private Sub DropDownForm_Decide(ByVal v As Object) Handles DropDownForm.Decide
        Target.SetValue(v, True)
        DropDownClose()
    End Sub

    Public Class CDropDownForm
        Inherits Form
        Dim WithEvents target As IDropDownAttachable
        Dim WithEvents targetControl As Control
        Public AutoSuggest As CAutoSuggest
        Public WithEvents Table As UInputTableBase
        Dim WithEvents form As UForm

        Public Sub New(ByVal autoSuggest As CAutoSuggest, ByVal dataTable As DataTable)
            target = autoSuggest.Target
            targetControl = target.Control()
            Me.AutoSuggest = autoSuggest

            Table = Me.AutoSuggest.TableProvider.CreateTable()

            Me.ShowInTaskbar = False
            Me.ControlBox = False
            Me.StartPosition = FormStartPosition.Manual
            Me.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedSingle
            With targetControl
                ' Places the form just below the target, in screen coordinates.
                Me.Location = .Parent.PointToScreen(New Point(.Left, .Bottom))
                form = .TopLevelControl
            End With
            Table.Setting.EnterContent = Nothing
            Table.Location = New Point(0, 0)
            Table.Size = New Size(1, 1)
            Using Table.RenderBlock()
                Table.StyleClass = "_dropdown_table"
                Table.ApplyStyle()
                Table.Content.SetRecordProvider(createRecordProvider())
                Table.Setting.Editable = UTable.EAllow.NO

                Table.Location = New Point(0, 0)
                Table.ShowData(dataTable)
                Table.AdjustSize()
                ' Widens the first column to the target's width minus the 2 px border. For
                ' example, with a 150 px target and a 120 px column, the column becomes 148.
                If Table.Cols(0).Size < (targetControl.Width - 2) Then Table.Cols(0).Size = targetControl.Width - 2
            End Using
            ' The form is locked to the table size plus 2 px for the FixedSingle border, so the
            ' user cannot resize it.
            Table.Size = New Size(Table.LayoutCache.ColsSize, Table.Content.LayoutCache.RowsSize)
            Me.MinimumSize = New Size(Table.Size.Width + 2, Table.Size.Height + 2)
            Me.MaximumSize = Me.MinimumSize
            ' If the form would pass the right edge of the working area, it is shifted left to end
            ' at that edge.
            If Me.Location.X + Me.Size.Width > My.Computer.Screen.WorkingArea.Right Then
                Me.Location = New Point(My.Computer.Screen.WorkingArea.Right - Me.Size.Width, Me.Location.Y)
            End If
            ' If the form would pass the bottom, it flips above the target: its Y becomes the
            ' target's top in screen coordinates minus the form height.
            If Me.Location.Y + Me.Size.Height > My.Computer.Screen.WorkingArea.Bottom Then
                Dim parentPoint As Point = targetControl.Parent.PointToScreen(New Point(targetControl.Left, target.Control().Top))
                Me.Location = New Point(Me.Location.X, parentPoint.Y - Me.Size.Height)
            End If

            Me.Controls.Add(Table)
            ' Owned by the target's top-level form, whose Move and Resize events then close the
            ' list, since the position is computed only once.
            form.AddOwnedForm(Me)
        End Sub

        ''' <summary>
        ''' The key field takes the first layout slot and each DropDownFields entry takes the next
        ''' one, in order.
        ''' </summary>
        Private Function createRecordProvider() As UTable.CRecordProvider
            Dim recordProvider As New UTable.CRecordProvider
            Dim clayout As New CLayoutBuilder

            ' レイアウト用のfieldProviderがunlockされてしまうので
            Dim fieldProvider As CInputFieldProviderBase = createInputFieldProvider(AutoSuggest.Schema)
            fieldProvider.UpdateSchema(True)
            recordProvider.AddField(AutoSuggest.Schema.FieldName, fieldProvider, clayout.Next())
            If Not AutoSuggest.Schema.DropDownFields Is Nothing Then
                Dim Schema As CInputSchema
                For Each Schema In AutoSuggest.Schema.DropDownFields
                    recordProvider.AddField(Schema.FieldName, createInputFieldProvider(Schema), clayout.Next())
                Next
            End If
            clayout = Nothing
            Return recordProvider
        End Function

        Private Function createInputFieldProvider(ByVal s As CInputSchema) As CInputFieldProviderBase
            ' Works on a clone so the key, control type and select builder changes do not touch
            ' the shared schema.
            Dim sc As CInputSchema = CType(s.Clone(), CInputSchema)
            sc.KeyIs(sc.FieldName)
            sc.ControlTypeIs(MEnum.EControlType.DEFAULT)
            sc.SelectTableBuilderIs(Nothing)
            Return AutoSuggest.TableProvider.CreateFieldProvider(sc)
        End Function

        ''' <summary>
        ''' Hovering moves the focus, so Enter then commits the hovered row.
        ''' </summary>
        Private Sub Table_FieldMouseMove(ByVal field As UTable.CField, ByVal location As System.Drawing.Point, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Table.FieldMouseMove
            Table.FocusField = field
        End Sub

        Private Sub Table_FieldClick(ByVal field As UTable.CField, ByVal location As System.Drawing.Point, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Table.FieldClick
            ' A click on any column commits the record's key field value, not the value of the
            ' clicked cell.
            RaiseEvent Decide(field.Record.Fields(AutoSuggest.Schema.FieldName).Value)
        End Sub

        ''' <summary>
        ''' Wraps around. With 5 records and focus on index 4, idx is 5, which is not below 5, so
        ''' focus goes to record 0. With no focus it also goes to record 0.
        ''' </summary>
        Public Sub MoveDown()
            If Not Table.FocusRecord Is Nothing Then
                Dim idx As Integer = Table.Content.Records.IndexOf(Table.FocusRecord) + 1
                If idx < Table.Content.Records.Count Then
                    Table.FocusField = Table.Content.Records(idx).Fields(AutoSuggest.Schema.FieldName)
                    Exit Sub
                End If
            End If
            Table.FocusField = Table.Content.Records(0).Fields(AutoSuggest.Schema.FieldName)
        End Sub
        ''' <summary>
        ''' Wraps to LastAddedRecord when at the first record or when nothing is focused.
        ''' </summary>
        Public Sub MoveUp()
            If Not Table.FocusRecord Is Nothing Then
                Dim idx As Integer = Table.Content.Records.IndexOf(Table.FocusRecord) - 1
                If idx >= 0 Then
                    Table.FocusField = Table.Content.Records(idx).Fields(AutoSuggest.Schema.FieldName)
                    Exit Sub
                End If
            End If
            Table.FocusField = Table.Content.LastAddedRecord.Fields(AutoSuggest.Schema.FieldName)
        End Sub

        ''' <summary>
        ''' Negative indexes are ignored. The field name comes from Schema.Relation, not from Schema
        ''' itself.
        ''' </summary>
        Public Sub SelectRecord(ByVal i As Integer)
            If i <= -1 Then Exit Sub
            Table.FocusField = Table.Content.Records(i).Fields(AutoSuggest.Schema.Relation.FieldName)
        End Sub

        ''' <summary>
        ''' Detaches from the owner and clears the WithEvents fields before Dispose, so the owner,
        ''' target and control handlers stop firing into this form.
        ''' </summary>
        Public Sub SafeClose()
            form.RemoveOwnedForm(Me)
            form = Nothing
            target = Nothing
            targetControl = Nothing
            MyBase.Dispose()
        End Sub

        Private Sub form_Move_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles form.Move, form.Resize
            _close()
        End Sub

        Private Sub targetControl_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles targetControl.Leave
            _close()
        End Sub

        Private Sub targetControl_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles targetControl.MouseDown
            _close()
        End Sub

        ''' <summary>
        ''' CAutoSuggest handles this event by closing and releasing the form.
        ''' </summary>
        Private Sub _close()
            RaiseEvent DropDownClose()
        End Sub

        'タイミングが遅れるとtarget.focusがtrueをかえしてしまう
        Public Event Decide(ByVal v As Object)
        Public Event DropDownClose()
    End Class

End Class

Public Class CDefaultSuggestTableBuilder
    Implements ISuggestTableBuilder
    Public Shared Instance As New CDefaultSuggestTableBuilder
    Sub New()

    End Sub

    ''' <summary>
    ''' An existing Where gets " and " appended before the prefix-match condition. Without
    ''' DropDownFields the query selects distinct key values; with them it selects full rows.
    ''' </summary>
    Public Function CreateSuggestTable(ByVal autoSuggest As CAutoSuggest) As System.Data.DataTable Implements ISuggestTableBuilder.CreateSuggestTable
        Dim schema As CInputSchema = autoSuggest.Schema
        Dim dml As CDBTableDML = schema.DML()
        If Not dml.Where Is Nothing Then dml.Where += " and "

        Dim sqlDummy As CSQL = schema.TableSchema.SqlFactory().Get(Nothing)
        ' The typed value is converted to the schema's value type before it goes into the Like
        ' condition.
        Dim value As IValue = Cast.MCast.ToValue(autoSuggest.Value, schema.ValueType)
        dml.Where += sqlDummy.And(sqlDummy.Like(schema.FieldName, value, MEnum.ELikeMatch.BEGIN))

        Using csql As CSQL = CType(IIf(schema.DropDownFields Is Nothing, dml.SelectDistinctSQL(schema.FieldName), dml.SelectSQL()), CSQL)
            Using r As IDataReader = csql.GetReader()
                Dim tbl As DataTable = createDataTable(schema)
                fillToDataTable(tbl, r, schema, autoSuggest.ItemCount)
                Return tbl
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Column order matches the drop-down layout: the key field first, then each DropDownFields
    ''' entry with its converted type.
    ''' </summary>
    Protected Function createDataTable(ByVal schema As CInputSchema) As DataTable
        Dim table As New DataTable
        table.Columns.Add(schema.FieldName, ToVBType(schema.ValueType))
        If Not schema.DropDownFields Is Nothing Then
            Dim s As CInputSchema
            For Each s In schema.DropDownFields
                table.Columns.Add(s.FieldName, ToVBType(s.ValueType))
            Next
        End If
        Return table
    End Function

    ''' <summary>
    ''' Rows with a null or already-seen key are skipped and not counted. For example, with
    ''' ItemCount 10 the loop stops after the tenth distinct key, even if the reader has more rows.
    ''' </summary>
    Protected Sub fillToDataTable(ByVal table As DataTable, ByVal r As IDataReader, ByVal schema As CInputSchema, ByVal itemCount As Integer)
        Dim i As Integer = 0
        Dim regValues As New List(Of Object)
        Do While r.Read()
            Dim v As Object = Cast.MCast.NullToNothing(r(schema.FieldName))
            If v Is Nothing OrElse regValues.Contains(v) Then Continue Do

            Dim row As DataRow = table.Rows.Add(v)
            regValues.Add(v)

            If Not schema.DropDownFields Is Nothing Then
                Dim s As CInputSchema
                For Each s In schema.DropDownFields
                    row(s.FieldName) = Cast.MCast.NullToNothing(r(s.FieldName))
                Next
            End If

            i += 1
            If i >= itemCount Then Exit Do
        Loop
    End Sub
End Class
