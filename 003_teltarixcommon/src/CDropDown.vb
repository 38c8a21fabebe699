' Attaches a pick list to a host control. CDropDown puts a button inside the target control and
' opens a pop-up form, the nested CDropDownForm, that shows SelectTable in a table. It writes the
' chosen row's ValueField value back through Target.SetValue. Keys and the mouse wheel on the
' target are routed by state: with the pop-up closed, Up and Down step the value through
' SelectTable rows; with it open, they move the table focus and set the value without deciding.
' Row indices map to pop-up record indices through GetRecordIndex, shifted by one when a null item
' sits on top. For 100 ms after opening, ordinary close requests are ignored; forced closes, which
' the pop-up requests when its owner moves or the target loses focus, are not.
Imports teltarix.table

Public Class CDropDown
    Implements IDisposable

#Region "Types"
    ''' <summary>
    ''' Subscribers get the pop-up table while rendering is blocked, after its style class is set
    ''' but before the style is applied and data is loaded, so changes made here shape the table.
    ''' </summary>
    Public Delegate Sub DropDownTableCreatingEventHandler(table As UTable)
#End Region

#Region "Events"
    Public Event DropDownTableCreating As DropDownTableCreatingEventHandler
#End Region

#Region "Variables"
    ''' <summary>
    ''' Rows offered in the pop-up; while Nothing, DropDown does nothing and every FindIndex variant
    ''' returns -1.
    ''' </summary>
    Public SelectTable As DataTable = Nothing
    Public ValueField As String = Nothing
    ''' <summary>
    ''' Columns searched by FindIndexByKey, in list order; when Nothing, only ValueField is
    ''' searched.
    ''' </summary>
    Public KeyFields As List(Of String) = Nothing
    Public DropDownRecordProvider As UTable.CRecordProvider = Nothing
    ''' <summary>
    ''' A width or height of zero or less means no limit in getSize.
    ''' </summary>
    Public DropDownFormSize As Size = FrameworkSettings.MFrameworkSettings.DropDownFormSize
    Public FocusLoop As Boolean = FrameworkSettings.MFrameworkSettings.DropDownFocusLoop
    ''' <summary>
    ''' When False, FindIndexByKey also accepts a row whose text starts with the key.
    ''' </summary>
    Public SelectValueStrict As Boolean = False
    ''' <summary>
    ''' AllowNull with NullItem inserts an empty record at the top of the pop-up; AllowNull with
    ''' UpDownSelectNull lets stepping past either end select Nothing.
    ''' </summary>
    Public AllowNull As Boolean = False
    Public NullItem As Boolean = True
    Public AutoDropDown As Boolean = False
    Public DropDownOnEditing As Boolean = False
    Public TableProvider As ITableProvider
    Public MouseWheelEnabled As Boolean = FrameworkSettings.MFrameworkSettings.MouseWheelEnabled
    Public CancelEnterKeyOnDecide As Boolean = FrameworkSettings.MFrameworkSettings.CancelEnterKeyOnDecide
    Public UpDownSelectNull As Boolean = FrameworkSettings.MFrameworkSettings.DropDownUpDownSelectNull
    Public WithEvents Target As IDropDownAttachable
    Public WithEvents DropDownForm As CDropDownForm = Nothing
    Public WithEvents DropDownButton As UDropDownButton
    Private WithEvents targetControl As Control
    Private WithEvents timer As System.Windows.Forms.Timer = New System.Windows.Forms.Timer()
    ''' <summary>
    ''' Set on opening and cleared by the first timer tick; while set, DropDownClose without force
    ''' does nothing.
    ''' </summary>
    Private _closeFlg As Boolean = False
    Private disposedValue As Boolean = False
#End Region

    Public Sub New(target As IDropDownAttachable, tableProvider As ITableProvider)
        Me.Target = target
        Me.TableProvider = tableProvider
        targetControl = Me.Target.Control()
        ' Existing child controls of the target are removed, so the button added below is its only
        ' child.
        targetControl.Controls.Clear()
        DropDownButton = New UDropDownButton(targetControl)
        timer.Interval = 100
        timer.Enabled = False
        With DropDownButton
            .Cursor = Cursors.Arrow
            ' Anchored top-right so the button keeps to the right edge; TabStop off keeps tabbing
            ' on the target.
            .Anchor = AnchorStyles.Top Or AnchorStyles.Right
            .BackColor = SystemColors.Control
            .TabStop = False
        End With
        Me.Target.Control().Controls.Add(DropDownButton)
        updateSize()
    End Sub

    ''' <summary>
    ''' Size and location both come from Target.ButtonRect(); called at construction and on every
    ''' target resize.
    ''' </summary>
    Private Sub updateSize()
        With DropDownButton
            .Size = Target.ButtonRect().Size
            .Location = Target.ButtonRect().Location
        End With
    End Sub

    ''' <summary>
    ''' Starting the timer with _closeFlg set protects the fresh pop-up from a MouseDown or close
    ''' request in the next 100 ms, such as the same click that opened it. Focus goes back to the
    ''' target so its key handlers keep working.
    ''' </summary>
    Public Sub DropDown()
        If DropDownForm Is Nothing AndAlso SelectTable IsNot Nothing Then
            DropDownForm = New CDropDownForm(Me)
            DropDownForm.Show()
            _closeFlg = True
            timer.Enabled = True
            targetControl.Focus()
        End If
    End Sub

    Public Sub DropDownClose(Optional force As Boolean = False)
        If DropDownForm IsNot Nothing AndAlso (Not _closeFlg Or force) Then
            DropDownForm.SafeClose()
            DropDownForm = Nothing
        End If
    End Sub

    Public Function FindIndex() As Integer
        Return FindIndex(False)
    End Function

    ''' <summary>
    ''' Returns a SelectTable row index, not a pop-up record index: an exact value match is tried
    ''' first, then a key text match.
    ''' </summary>
    Public Function FindIndex(noStrict As Boolean) As Integer
        Dim i As Integer = FindIndexByValue()
        If i <> -1 Then
            Return i
        Else
            Return FindIndexByKey(noStrict)
        End If
    End Function

    ''' <summary>
    ''' For each key field, an exact text or numeric match is sought first, then, unless strict, a
    ''' prefix match; so a prefix match in an earlier field wins over an exact match in a later one.
    ''' Example with key "ab" and rows "abc", "ab": the exact pass returns 1; with strict on and
    ''' noStrict False, "abc" alone would give -1.
    ''' </summary>
    Public Function FindIndexByKey(noStrict As Boolean) As Integer
        If Target.KeyValue() Is Nothing Or SelectTable Is Nothing Or ValueField Is Nothing Then
            Return -1
        End If
        Dim key As String = Target.KeyValue().ToString()
        ' An empty key stops here; otherwise the prefix pass would match the first non-empty row,
        ' since every string starts with "".
        If String.IsNullOrEmpty(key) Then
            Return -1
        End If
        Dim fields As List(Of String) = KeyFields
        If fields Is Nothing Then
            fields = New List(Of String)
            fields.Add(ValueField)
        End If
        For Each f As String In fields
            For i As Integer = 0 To SelectTable.Rows.Count - 1
                Dim v As Object = Cast.MCast.NullToNothing(SelectTable.Rows(i)(f))
                If v IsNot Nothing Then
                    If key.Equals(v.ToString()) Then
                        Return i
                    End If
                    ' Only Decimal and Integer cells get a numeric comparison, so a key whose text
                    ' differs but whose value is equal still matches.
                    If TypeOf v Is Decimal OrElse TypeOf v Is Integer Then
                        If IsNumeric(key) AndAlso Cast.MCast.ToDecimal(key) = v Then
                            Return i
                        End If
                    End If
                End If
            Next
            If Not SelectValueStrict Or noStrict Then
                For i As Integer = 0 To SelectTable.Rows.Count - 1
                    Dim v As Object = Cast.MCast.NullToNothing(SelectTable.Rows(i)(f))
                    If v IsNot Nothing AndAlso v.ToString().StartsWith(key) Then
                        Return i
                    End If
                Next
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Compares the target's value with each ValueField cell using late-bound =, returning the
    ''' first equal row.
    ''' </summary>
    Public Function FindIndexByValue() As Integer
        If Target.Value() Is Nothing Or SelectTable Is Nothing Or ValueField Is Nothing Then
            Return -1
        End If
        For i As Integer = 0 To SelectTable.Rows.Count - 1
            If Target.Value() = Cast.MCast.NullToNothing(SelectTable.Rows(i)(ValueField)) Then
                Return i
            End If
        Next
        Return -1
    End Function

    Private Sub targetControl_EnabledChanged(sender As Object, e As EventArgs) Handles targetControl.EnabledChanged
        ' Disabling the target closes an open pop-up, subject to the 100 ms guard.
        If Not targetControl.Enabled AndAlso DropDownForm IsNot Nothing Then
            DropDownClose()
        End If
        targetControl.Refresh()
    End Sub

    Private Sub targetControl_Paint(sender As Object, e As EventArgs) Handles targetControl.Paint
        If DropDownButton IsNot Nothing Then
            DropDownButton.Refresh()
        End If
    End Sub

    Private Sub targetControl_GotFocus(sender As Object, e As EventArgs) Handles targetControl.GotFocus
        If AutoDropDown Then
            DropDown()
            targetControl.Focus()
        End If
    End Sub

    Private Sub Target_Resize(sender As Object, e As EventArgs) Handles targetControl.Resize
        updateSize()
    End Sub

    ''' <summary>
    ''' Focus is set first so the pop-up opens over a focused target. Within 100 ms of opening, the
    ''' close branch is ignored, so a quick second click leaves the pop-up open.
    ''' </summary>
    Private Sub DropDownButton_Click(sender As Object) Handles DropDownButton.DropDownClick
        targetControl.Focus()
        If DropDownForm Is Nothing Then
            DropDown()
            Target.Control().Focus()
        Else
            Target.Control().Focus()
            DropDownClose()
        End If
    End Sub

    ''' <summary>
    ''' A click in the target closes the pop-up, except during the guard window after opening.
    ''' </summary>
    Private Sub targetControl_MouseDown(sender As Object, e As MouseEventArgs) Handles targetControl.MouseDown
        DropDownClose()
    End Sub

    Private Sub timer_Tick(sender As Object, e As EventArgs) Handles timer.Tick
        ' One-shot: the timer stops on its first tick.
        timer.Enabled = False
        _closeFlg = False
    End Sub

    ''' <summary>
    ''' Commits the clicked record with decide True, then closes.
    ''' </summary>
    Private Sub DropDownForm_Decide(r As UTable.CRecord) Handles DropDownForm.Decide
        _decide(r, True)
        DropDownClose()
        ' The click activated the pop-up; the keys go back to the target, as after DropDown.
        targetControl.Focus()
    End Sub

    ''' <summary>
    ''' A record without a ValueField field sets Nothing.
    ''' </summary>
    Private Sub _decide(r As UTable.CRecord, decide As Boolean)
        If r.Fields.ContainsKey(ValueField) Then
            Target.SetValue(r.Fields(ValueField).Value, decide)
        Else
            Target.SetValue(Nothing, decide)
        End If
    End Sub

    ''' <summary>
    ''' Close requests from the pop-up itself are forced past the guard.
    ''' </summary>
    Private Sub DropDownForm_DropDownClose() Handles DropDownForm.DropDownClose
        DropDownClose(True)
    End Sub

    ''' <summary>
    ''' Used while the pop-up is closed. With no match, it moves to the last row; from the first
    ''' row, it wraps to the last or to Nothing. Example with 3 rows at row 0: i becomes -1, which
    ''' gives Nothing when AllowNull and UpDownSelectNull are set; the next Up finds no match and
    ''' picks row 2.
    ''' </summary>
    Private Sub selectPrev()
        If SelectTable IsNot Nothing AndAlso ValueField IsNot Nothing Then
            Dim i As Integer = FindIndex(True)
            If i < 0 Then
                i = SelectTable.Rows.Count - 1
            Else
                i -= 1
                If i < 0 Then
                    If AllowNull And UpDownSelectNull Then
                        i = -1
                    Else
                        i = SelectTable.Rows.Count - 1
                    End If
                End If
            End If
            ' Also routes i = -1, the null choice, to SetValue(Nothing).
            If SelectTable.Rows.Count > i And i >= 0 Then
                Target.SetValue(Cast.MCast.NullToNothing(SelectTable.Rows(i)(ValueField)), False)
            Else
                Target.SetValue(Nothing, False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Mirror of selectPrev. Example with 3 rows at row 2: i becomes 3, which gives Nothing when
    ''' null stepping is allowed and row 0 otherwise. With no match, it starts at row 0.
    ''' </summary>
    Private Sub selectNext()
        If SelectTable IsNot Nothing AndAlso ValueField IsNot Nothing Then
            Dim i As Integer = FindIndex(True)
            If i < 0 Then
                i = 0
            Else
                i += 1
                If i >= SelectTable.Rows.Count Then
                    If AllowNull And UpDownSelectNull Then
                        i = -1
                    Else
                        i = 0
                    End If
                End If
            End If
            If SelectTable.Rows.Count > i And i >= 0 Then
                Target.SetValue(Cast.MCast.NullToNothing(SelectTable.Rows(i)(ValueField)), False)
            Else
                Target.SetValue(Nothing, False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Works on pop-up record indices, the null item included. A focused record moves up one,
    ''' looping to the last with FocusLoop or staying at 0. With no focus, the current value's own
    ''' record is focused. The value is set with decide False so the pop-up stays open.
    ''' </summary>
    Private Sub moveUp()
        With DropDownForm.Table
            If .Content.Records.Count > 0 Then
                Dim i As Integer = -1
                If .FocusRecord IsNot Nothing Then
                    i = .Content.Records.IndexOf(.FocusRecord) - 1
                    If i < 0 Then
                        If FocusLoop Then
                            i = .Content.Records.Count - 1
                        Else
                            i = 0
                        End If
                    End If
                Else
                    i = DropDownForm.GetRecordIndex(FindIndex(True))
                    If i < 0 Then
                        If FocusLoop Then
                            i = .Content.Records.Count - 1
                        Else
                            i = 0
                        End If
                    End If
                End If
                .FocusField = .Content.Records(i).FindField(New UTable.CGrid.CPoint(0, 0))
                _decide(DropDownForm.Table.FocusRecord, False)
            End If
        End With
    End Sub

    ''' <summary>
    ''' With no focus and no match, the first record is taken; without FocusLoop, the last record is
    ''' a hard stop.
    ''' </summary>
    Private Sub moveDown()
        With DropDownForm.Table
            If .Content.Records.Count > 0 Then
                Dim i As Integer = 0
                If .FocusRecord IsNot Nothing Then
                    i = .Content.Records.IndexOf(.FocusRecord) + 1
                    If i >= .Content.Records.Count Then
                        If FocusLoop Then
                            i = 0
                        Else
                            i = .Content.Records.Count - 1
                        End If
                    End If
                Else
                    i = DropDownForm.GetRecordIndex(FindIndex(True))
                    If i < 0 Then
                        i = 0
                    End If
                End If
                .FocusField = .Content.Records(i).FindField(New UTable.CGrid.CPoint(0, 0))
                _decide(DropDownForm.Table.FocusRecord, False)
            End If
        End With
    End Sub

    ''' <summary>
    ''' A page is the table height over the default row height, rounded by CInt and at least 1.
    ''' Example: 200 / 18 is 11.1, so 11 records. The move is clamped at 0 with no wrap; with no
    ''' focus, it goes to the first record.
    ''' </summary>
    Private Sub pageUp()
        With DropDownForm.Table
            If .Content.Records.Count > 0 Then
                Dim i As Integer = -1
                Dim page As Integer = CInt(.Height / .DefaultGridSize.Row)
                If page = 0 Then
                    page = 1
                End If
                If .FocusRecord IsNot Nothing Then
                    i = .Content.Records.IndexOf(.FocusRecord) - page
                End If
                If i < 0 Then
                    i = 0
                End If
                .FocusField = .Content.Records(i).FindField(New UTable.CGrid.CPoint(0, 0))
                _decide(DropDownForm.Table.FocusRecord, False)
            End If
        End With
    End Sub

    ''' <summary>
    ''' With no focused record, it goes to the first record rather than a page down. The move is
    ''' clamped at the last record.
    ''' </summary>
    Private Sub pageDown()
        With DropDownForm.Table
            If .Content.Records.Count > 0 Then
                Dim i As Integer = 0
                Dim page As Integer = CInt(.Height / .DefaultGridSize.Row)
                If page = 0 Then
                    page = 1
                End If
                If .FocusRecord IsNot Nothing Then
                    i = .Content.Records.IndexOf(.FocusRecord) + page
                End If
                If i >= .Content.Records.Count Then
                    i = .Content.Records.Count - 1
                End If
                .FocusField = .Content.Records(i).FindField(New UTable.CGrid.CPoint(0, 0))
                _decide(DropDownForm.Table.FocusRecord, False)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Lets the nested form raise this class's event, since an event can be raised only from its
    ''' declaring class.
    ''' </summary>
    Private Sub RaiseDropDownTableCreating(table As UTable)
        RaiseEvent DropDownTableCreating(table)
    End Sub

    Private Sub Target_MouseWheel(sender As Object, e As MouseEventArgs) Handles targetControl.MouseWheel
        If MouseWheelEnabled Then
            ' A negative delta, the wheel turned toward the user, steps down.
            If e.Delta < 0 Then
                If DropDownForm Is Nothing Then
                    selectNext()
                Else
                    moveDown()
                End If
            Else
                If DropDownForm Is Nothing Then
                    selectPrev()
                Else
                    moveUp()
                End If
            End If
        End If
    End Sub

    Private Sub Target_IsInputKey(key As Keys, ByRef value As Boolean) Handles Target.IsInputKey
        Select Case key
            ' Reporting these as non-input keys sends them through dialog-key processing, where
            ' Target_ProcessDialogKey handles them.
            Case Keys.Enter, Keys.PageUp, Keys.PageDown, Keys.Up, Keys.Down
                value = False
        End Select
    End Sub

    ''' <summary>
    ''' Setting handled stops further processing by the host. Enter commits only a focused record
    ''' that has the value field, and it is consumed only with CancelEnterKeyOnDecide. Up and Down
    ''' are always consumed; Escape, PageUp and PageDown only while the pop-up is open.
    ''' </summary>
    Private Sub Target_ProcessDialogKey(key As Keys, ByRef handled As Boolean) Handles Target.ProcessDialogKey
        Select Case key
            Case Keys.Alt Or Keys.Down
                DropDown()
                targetControl.Focus()
                handled = True
            Case Keys.Enter
                If DropDownForm IsNot Nothing Then
                    Dim r As UTable.CRecord = DropDownForm.Table.FocusRecord
                    If r IsNot Nothing AndAlso r.Fields.ContainsKey(ValueField) Then
                        Target.SetValue(r.Fields(ValueField).Value, True)
                    End If
                    DropDownClose()
                    If CancelEnterKeyOnDecide Then
                        handled = True
                    End If
                End If
            Case Keys.Escape
                If DropDownForm IsNot Nothing Then
                    DropDownClose()
                    handled = True
                End If
            Case Keys.Up
                If DropDownForm Is Nothing Then
                    selectPrev()
                Else
                    moveUp()
                End If
                handled = True
            Case Keys.Down
                If DropDownForm Is Nothing Then
                    selectNext()
                Else
                    moveDown()
                End If
                handled = True
            Case Keys.PageUp
                If DropDownForm IsNot Nothing Then
                    pageUp()
                    handled = True
                End If
            Case Keys.PageDown
                If DropDownForm IsNot Nothing Then
                    pageDown()
                    handled = True
                End If
        End Select
    End Sub

    Private Sub Target_ValueChanged() Handles Target.ValueChanged
        ' Opens only for a focused target whose new value matches a row.
        If DropDownOnEditing And DropDownForm Is Nothing AndAlso targetControl.Focused AndAlso FindIndex() >= 0 Then
            DropDown()
        End If
    End Sub

    ''' <summary>
    ''' Uses Equals, so the type must match: a boxed Integer 1 does not equal a Decimal 1. Nothing
    ''' gives False.
    ''' </summary>
    Private Function _IsValueValid(v As Object) As Boolean
        If v Is Nothing Then
            Return False
        End If
        If SelectTable IsNot Nothing Then
            For Each row As DataRow In SelectTable.Rows
                If v.Equals(row(ValueField)) Then
                    Return True
                End If
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' With combo on, DropDownFields present and DropDownWithValue off, only the drop-down fields
    ''' are shown; otherwise the schema's own field comes first. Positions come from successive
    ''' CLayoutBuilder.Next() calls in the order fields are added.
    ''' </summary>
    Public Sub MakeRecordProviderFromInputSchema(schema As CInputSchema, Optional combo As Boolean = True)
        Dim rp As New UTable.CRecordProvider
        With New CLayoutBuilder
            If Not combo OrElse schema.DropDownFields Is Nothing OrElse schema.DropDownWithValue Then
                rp.AddField(schema.FieldName, _createFieldProvider(CType(schema.Clone(), CInputSchema)), .Next())
            End If
            If schema.DropDownFields IsNot Nothing Then
                For Each f As CInputSchema In schema.DropDownFields
                    rp.AddField(f.FieldName, _createFieldProvider(f), .Next())
                Next
            End If
        End With
        DropDownRecordProvider = rp
    End Sub

    ''' <summary>
    ''' Changes only a clone, so the caller's schema keeps its key, control type, default value and
    ''' select table builder.
    ''' </summary>
    Private Function _createFieldProvider(schema As CInputSchema) As IFieldProvider
        Dim s As CInputSchema = CType(schema.Clone(), CInputSchema)
        s.KeyIs(s.FieldName)
        s.ControlTypeIs(MEnum.EControlType.DEFAULT)
        s.DefaultValueIs(Nothing)
        s.SelectTableBuilderIs(Nothing)
        Dim fp As CInputFieldProviderBase = TableProvider.CreateFieldProvider(s)
        fp.SearchRaiser = Nothing
        fp.UpdateSchema(True)
        Return fp
    End Function

    ''' <summary>
    ''' Closes the pop-up by force and releases the button and timer before dropping references;
    ''' disposedValue makes a second call do nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            DropDownClose(True)
            targetControl.Controls.Remove(DropDownButton)
            DropDownButton.Dispose()
            timer.Dispose()
            Target = Nothing
            targetControl = Nothing
        End If
        disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Pop-up window owned by the host's top-level form. It reports clicks through Decide and close
    ''' requests through DropDownClose, and the outer CDropDown acts on both.
    ''' </summary>
    Public Class CDropDownForm
        Inherits System.Windows.Forms.Form

#Region "Types"
        Public Delegate Sub DecideEventHandler(r As UTable.CRecord)
        Public Delegate Sub DropDownCloseEventHandler()
#End Region

#Region "Events"
        Public Event Decide As DecideEventHandler
        Public Event DropDownClose As DropDownCloseEventHandler
#End Region

#Region "Variables"
        Public WithEvents Table As UInputTableBase
        Public DropDown As CDropDown
        Private WithEvents form As UForm
        Private WithEvents target As IDropDownAttachable
        Private WithEvents targetControl As Control
        ''' <summary>
        ''' Shared provider for the value field added to records that lack it.
        ''' </summary>
        Private _fp As New CFieldProvider()
        ''' <summary>
        ''' Stays Nothing until the first mouse move. Focus then follows the pointer only when the
        ''' position actually changes, so a pop-up appearing under a still pointer keeps its
        ''' selection.
        ''' </summary>
        Private _lastMouseLocation As Object = Nothing
#End Region

        Public Sub New(dropDown As CDropDown)
            target = dropDown.Target
            targetControl = target.Control()
            Me.DropDown = dropDown
            Table = Me.DropDown.TableProvider.CreateTable()
            ShowInTaskbar = False
            ControlBox = False
            FormBorderStyle = FormBorderStyle.FixedSingle
            StartPosition = FormStartPosition.Manual
            Dim area As Rectangle
            With Me.DropDown.targetControl
                ' Placed just below the target, in screen coordinates.
                Location = .Parent.PointToScreen(New Point(.Left, .Bottom))
                ' The top-level form must be a UForm; CType throws otherwise.
                form = CType(.TopLevelControl, UForm)
                TopMost = form.TopMost
            End With
            Table.Setting.EnterContent = Nothing
            Table.Location = New Point(0, 0)
            Table.Size = New Size(1, 1)
            Using Table.RenderBlock()
                Table.StyleClass = "_dropdown_table"
                dropDown.RaiseDropDownTableCreating(Table)
                Table.ApplyStyle()
                If Me.DropDown.DropDownRecordProvider IsNot Nothing Then
                    Table.Content.SetRecordProvider(Me.DropDown.DropDownRecordProvider)
                End If
                If Me.DropDown.SelectTable IsNot Nothing Then
                    Table.ShowData(Me.DropDown.SelectTable)
                End If
                If Me.DropDown.AllowNull AndAlso Me.DropDown.NullItem Then
                    ' Inserted after the data, so the null record sits at index 0 above all rows;
                    ' GetRecordIndex and SelectedIndex account for the shift.
                    Table.Content.InsertRecord(0)
                End If
                Table.Setting.Editable = UTable.EAllow.DISABLE
                Table.AdjustSize()
                SelectRecord(Me.DropDown.FindIndex())
            End Using
            ' Equal minimum and maximum fix the form at getSize; the table is 2 smaller to undo
            ' the border allowance getSize adds.
            MinimumSize = getSize()
            MaximumSize = MinimumSize
            Table.Size = New Size(Size.Width - 2, Size.Height - 2)
            area = Screen.GetWorkingArea(targetControl)
            ' Example: a working area right edge of 1920, X of 1800 and width of 300 shift X to
            ' 1620.
            If Location.X + Size.Width > area.Right Then
                Location = New Point(area.Right - Size.Width, Location.Y)
            End If
            If Location.Y + Size.Height > area.Bottom Then
                ' When the pop-up would overflow the bottom, it flips above the target: its bottom
                ' meets the target's top.
                Dim p As Point = target.Control().Parent.PointToScreen(New Point(target.Control().Left, target.Control().Top))
                Location = New Point(Location.X, p.Y - Size.Height)
            End If
            Me.Controls.Add(Table)
            form.AddOwnedForm(Me)
            ' Leaving a scroll bar also returns focus to the target.
            AddHandler Table.VScrollBar.MouseLeave, AddressOf Table_MouseLeave
            AddHandler Table.HScrollBar.MouseLeave, AddressOf Table_MouseLeave
        End Sub

        ''' <summary>
        ''' Widens the last column so the columns fill the target's width, then caps each dimension
        ''' by DropDownFormSize, adding scroll bar room to the other dimension when capped. Example:
        ''' columns 200 wide, rows 400 tall, height limit 300 give (202 + ScrollBarWidth, 302).
        ''' </summary>
        Private Function getSize() As Size
            Dim w, h As Integer
            Using Table.RenderBlock()
                If Table.Cols.Count > 0 AndAlso Table.LayoutCache.ColsSize < DropDown.Target.Control().Width Then
                    With Table.Cols
                        .Item(.Count - 1).Size = DropDown.Target.Control().Width - .GetSize(0, .Count - 1)
                    End With
                End If
            End Using
            w = Table.LayoutCache.ColsSize
            h = Table.Content.LayoutCache.RowsSize
            If w < DropDown.Target.Control().Width Then
                w = DropDown.Target.Control().Width
            End If
            If DropDown.DropDownFormSize.Width > 0 AndAlso w > DropDown.DropDownFormSize.Width Then
                w = DropDown.DropDownFormSize.Width
                h += Table.ScrollBarWidth
            End If
            If DropDown.DropDownFormSize.Height > 0 AndAlso h > DropDown.DropDownFormSize.Height Then
                h = DropDown.DropDownFormSize.Height
                w += Table.ScrollBarWidth
            End If
            Return New Size(w + 2, h + 2)
        End Function

        ''' <summary>
        ''' Converts the focused record to a SelectTable row index; the null item gives -1.
        ''' </summary>
        Public Function SelectedIndex() As Integer
            If Table.FocusRecord IsNot Nothing Then
                If DropDown.AllowNull AndAlso DropDown.NullItem Then
                    Return Table.Content.Records.IndexOf(Table.FocusRecord) - 1
                Else
                    Return Table.Content.Records.IndexOf(Table.FocusRecord)
                End If
            Else
                Return -1
            End If
        End Function

        Public Sub SelectRecord(i As Integer)
            Dim index As Integer = GetRecordIndex(i)
            If index <> -1 Then
                Table.FocusField = Table.Content.Records(index).FindField(New UTable.CGrid.CPoint(0, 0))
            Else
                Table.FocusField = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Maps a row index to a record index: with the null item, row 2 is record 3. Negative
        ''' input gives -1.
        ''' </summary>
        Public Function GetRecordIndex(i As Integer) As Integer
            If i < 0 Then
                Return -1
            ElseIf DropDown.AllowNull AndAlso DropDown.NullItem Then
                Return i + 1
            Else
                Return i
            End If
        End Function

        ''' <summary>
        ''' Moving or resizing the owner closes the pop-up, since its screen position would no
        ''' longer match the target.
        ''' </summary>
        Private Sub form_Move(sender As Object, e As EventArgs) Handles form.Move, form.Resize
            _close()
        End Sub

        Private Sub _leave(sender As Object, e As EventArgs) Handles targetControl.Leave
            _close()
        End Sub

        Private Sub _close()
            RaiseEvent DropDownClose()
        End Sub

        Private Sub Table_FieldClick(field As UTable.CField, location As Point, e As MouseEventArgs) Handles Table.FieldClick
            RaiseEvent Decide(field.Record)
        End Sub

        ''' <summary>
        ''' Keeps the highlight on the row matching the target's value as it changes.
        ''' </summary>
        Private Sub target_ValueChanged() Handles target.ValueChanged
            SelectRecord(DropDown.FindIndex())
        End Sub

        Private Sub Table_FieldMouseMove(field As UTable.CField, location As Point, e As MouseEventArgs) Handles Table.FieldMouseMove
            If _lastMouseLocation IsNot Nothing AndAlso Not _lastMouseLocation.Equals(e.Location) Then
                Table.FocusField = field.Record.FindField(New UTable.CGrid.CPoint(0, 0))
            End If
            _lastMouseLocation = e.Location
        End Sub

        ''' <summary>
        ''' Returns keyboard focus to the target so its key handlers run again.
        ''' </summary>
        Private Sub Table_MouseLeave(sender As Object, e As EventArgs) Handles Table.MouseLeave
            If target IsNot Nothing Then
                target.Control().Focus()
            End If
        End Sub

        ''' <summary>
        ''' Each data row's record gains a ValueField field when the record provider has none, so
        ''' _decide and Enter can read the value.
        ''' </summary>
        Private Sub Table_ShowDataRecordAdding(record As UTable.CRecord, row As DataRow, ByRef cancel As Boolean) Handles Table.ShowDataRecordAdding
            If Not record.Fields.ContainsKey(DropDown.ValueField) Then
                record.AddField(DropDown.ValueField, _fp).Value = Cast.MCast.NullToNothing(row(DropDown.ValueField))
            End If
        End Sub

        ''' <summary>
        ''' Setting the WithEvents fields to Nothing detaches their handlers before disposal, so a
        ''' later Move or Leave cannot raise DropDownClose from this disposed form.
        ''' </summary>
        Public Sub SafeClose()
            form.RemoveOwnedForm(Me)
            form = Nothing
            target = Nothing
            targetControl = Nothing
            MyBase.Dispose()
        End Sub
    End Class
End Class
