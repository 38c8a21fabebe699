' Implements a table field that works as an input bound to a schema taken from its descriptor's
' provider, with validation, search and drop-down editing. RaiseValidate runs the validation
' pipeline in order: StartValidating, editor control validation and commit, PrepareValidating,
' then the key handler, the validate handler, SmartValidating, WrapperValidating and
' SmartValidated, with table registration at the end. Flags on the start arguments can skip single
' stages. RaiseSearch follows the same pattern for search. IsEdited and IsChanged are set by
' editor changes and reset when a value is assigned in code; they decide the changed fore color
' and whether a failed validation still lets the user leave. Listeners can add IDisposable objects
' to a shared list, and each run disposes them in reverse order.
Imports System.Drawing
Imports System.Windows.Forms

Public Class CInputField
    Inherits teltarix.table.UTable.CField
    Implements IInput
    Implements IClearable

    ''' <summary>
    ''' Each SetUp event is raised after the schema relation's factory has built a handler. The
    ''' handler is passed ByRef, so a listener can replace it or set it to Nothing.
    ''' </summary>
    Public Event SetUpKeyHandler( _
        ByVal sender As Object, ByRef keyHandler As CKeyHandler) Implements IInput.SetUpKeyHandler

    Public Event SetUpSearchHandler( _
        ByVal sender As Object, ByRef searchHandler As CSearchHandlerBase) Implements IInput.SetUpSearchHandler

    Public Event SetUpValidateHandler( _
        ByVal sender As Object, ByRef validateHandler As CValidateHandler) Implements IInput.SetUpValidateHandler

    ''' <summary>
    ''' StartValidating and PrepareValidating get the same start args and disposer list. Listeners
    ''' can set cancel flags and add objects that RaiseValidate disposes at the end of the run.
    ''' </summary>
    Public Event StartValidating( _
        ByVal sender As Object, ByVal args As IInput.CStartValidateEventArgs, ByVal disposer As List(Of IDisposable)) Implements IInput.StartValidating

    Public Event PrepareValidating( _
        ByVal sender As Object, ByVal args As IInput.CStartValidateEventArgs, ByVal disposer As List(Of IDisposable)) Implements IInput.PrepareValidating

    Public Event SmartValidating( _
                    ByVal sender As Object, _
                    ByVal args As System.ComponentModel.CancelEventArgs) Implements IInput.SmartValidating

    Public Event SmartValidated(ByVal sender As Object) Implements IInput.SmartValidated

    ''' <summary>
    ''' Raised with the shared CancelEventArgs and the throwException flag, and only when no earlier
    ''' stage has cancelled.
    ''' </summary>
    Public Event WrapperValidating As IInput.WrapperValidatingEventHandler Implements IInput.WrapperValidating

    Public Event StartSearch( _
        ByVal sender As Object, ByVal args As IInput.CStartSearchEventArgs, ByVal disposer As List(Of IDisposable)) Implements IInput.StartSearch

    Public Event Search(ByVal sender As Object) Implements IInput.Search

    Public Event WrapperSearch(ByVal sender As Object) Implements IInput.WrapperSearch

    Public Event DMLCreating(ByVal sender As Object, ByVal dml As CDBTableDML) Implements IInput.DMLCreating

    ''' <summary>
    ''' cancel is ByRef, so a listener can veto loading the row; the event is raised through
    ''' RaiseDataRowLoading.
    ''' </summary>
    Public Event DataRowLoading(ByVal sender As Object, ByVal row As DataRow, ByRef cancel As Boolean) Implements IInput.DataRowLoading
    Public Event DataRowLoaded(ByVal sender As Object, ByVal row As DataRow) Implements IInput.DataRowLoaded

    ''' <summary>
    ''' Read from the descriptor's provider on every access, so ValueType, Caption, DefaultValue and
    ''' the handler factories follow whatever schema the provider currently holds.
    ''' </summary>
    Public Property Schema() As CInputSchema Implements IInput.Schema
        Get
            Return InputFieldProvider.Schema
        End Get
        Set(ByVal Value As CInputSchema)
        End Set
    End Property

    Public Sub AddTrigger(ByVal trigger As IInput) Implements IInput.AddTrigger
    End Sub

    Public Function ValueType() As MEnum.EValueType Implements IValue.ValueType
        Return Me.Schema.Relation.ValueType
    End Function

    Public Function Caption() As String Implements IInput.Caption
        Return Me.Schema.Caption
    End Function

    Public Function DefaultValue() As Object Implements IValue.DefaultValue
        Return Me.Schema.Relation.DefaultValue
    End Function

    Public Overrides Property Value() As Object
        Get
            Return MyBase.Value
        End Get
        Set(ByVal newValue As Object)
            ' A locked field ignores every assignment, including the ones made by Clear and
            ' CRestoreValueException.
            If Me.Locked Then
                Return
            End If

            ' Both flags are reset before the base set, inside a render block, so a value assigned
            ' in code counts as neither edited nor changed. Resetting IsChanged also repaints the
            ' editor.
            Using Me.Table.RenderBlock()
                Me.IsChanged = False
                Me.IsEdited = False
                MyBase.Value = newValue
            End Using
        End Set
    End Property

    ''' <summary>
    ''' Explicit IValue member. The trans argument is ignored and the public Value is used, so the
    ''' Locked check and the flag reset still apply.
    ''' </summary>
    Private Property IValue_Value(Optional ByVal trans As CTransaction = Nothing) As Object Implements IValue.Value
        Get
            Return Value
        End Get
        Set(ByVal newValue As Object)
            Value = newValue
        End Set
    End Property

    Public Function GetText() As String
        ' Formats the value with the provider's Provider and its SelectTable, the same pair
        ' DropDownButtonEnabled uses to decide on a drop-down.
        Dim spv As CInputFieldProviderBase = _
            CType(Me.Desc.Provider, CInputFieldProviderBase)
        Return spv.Provider.FormatValue(Me.Value, spv.SelectTable)
    End Function

    Public Function IsNull(Optional ByVal trans As CTransaction = Nothing) As Boolean Implements IValue.IsNull
        ' Only Nothing counts as null; DBNull.Value or an empty string is not Nothing, so it
        ' returns False.
        Return (Me.Value Is Nothing)
    End Function

    ''' <summary>
    ''' Re-entrancy guard. While a Clear is running, a Clear reached again, for example from a
    ''' validation listener, returns at once.
    ''' </summary>
    Public Clearing As Boolean = False

    Public Overrides Sub Clear()
        Clear(Nothing)
    End Sub

    Public Overloads Sub Clear(Optional ByVal trans As CTransaction = Nothing) Implements IValue.Clear
        If Clearing Then
            Return
        End If
        Clearing = True
        Try
            safeClear(trans)
        Finally
            Clearing = False
        End Try
    End Sub

    Private Sub IClearable_Clear() Implements IClearable.Clear
        Clear(Nothing)
    End Sub

    Protected Overridable Sub safeClear(ByVal trans As CTransaction)
        ' Assigns the default through IValue, so a locked field keeps its value. It then runs a
        ' full validation without throwing, so clearing fires the same listeners as an edit.
        Me.IValue_Value(trans) = Me.DefaultValue
        Me.RaiseValidate()
    End Sub

    Private _IsEdited As Boolean = False
    ''' <summary>
    ''' True from an editor change until a value is assigned in code or a validation lets the user
    ''' leave. RaiseEditedValidate passes its negation into the start args.
    ''' </summary>
    Public Property IsEdited() As Boolean Implements IInput.IsEdited
        Get
            Return _IsEdited
        End Get
        Set(ByVal newValue As Boolean)
            _IsEdited = newValue
        End Set
    End Property

    Private _IsChanged As Boolean = False
    Public Property IsChanged() As Boolean Implements IInput.IsChanged
        Get
            Return _IsChanged
        End Get
        Set(ByVal newValue As Boolean)
            ' Every assignment repaints the editor, even one that does not change the flag, but
            ' only when the editor is an IInputEditor.
            _IsChanged = newValue
            If TypeOf Me.Editor Is IInputEditor Then
                Me.UpdateEditor(CType(Me.Editor, IInputEditor))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Fore color priority: a non-transparent focus color wins, then the table's changed color when
    ''' IsChanged is set, else the normal color. For example, focus Transparent, IsChanged True and
    ''' ChangedForeColor Red give Red. The back color is set only when a focus back color exists;
    ''' otherwise the editor keeps its own.
    ''' </summary>
    Public Sub UpdateEditor(ByVal editor As IInputEditor)
        With CType(editor, teltarix.table.IEditor)
            Dim ds As teltarix.table.UTable.CDynamicSetting = Me.DynamicSetting
            Dim itb As UInputTableBase = DirectCast(Me.Table, UInputTableBase)
            Dim focusColor As Color = ds.FocusForeColor
            Dim normalColor As Color = ds.ForeColor
            If focusColor <> Color.Transparent Then
                .Control.ForeColor = focusColor
            ElseIf Me.IsChanged AndAlso itb.ChangedForeColor <> Color.Transparent Then
                .Control.ForeColor = itb.ChangedForeColor
            Else
                .Control.ForeColor = normalColor
            End If
            If Not ds.FocusBackColor.Equals(Color.Transparent) Then
                .Control.BackColor = ds.FocusBackColor
            End If
        End With
    End Sub

    ''' <summary>
    ''' All three handler getters work the same way: the relation's factory builds a handler if one
    ''' is set, then the SetUp event may swap it. Nothing makes RaiseValidate or RaiseSearch skip
    ''' that stage. A new handler is built on every call.
    ''' </summary>
    Public Function ValidateHandler() As CValidateHandler Implements IInput.ValidateHandler
        Dim handler As CValidateHandler = Nothing
        With Me.Schema.Relation
            If .ValidateHandlerFactory IsNot Nothing Then
                handler = .ValidateHandlerFactory.GetHandler(Me)
            End If
        End With
        RaiseEvent SetUpValidateHandler(Me, handler)
        Return handler
    End Function

    Public Function KeyHandler() As CKeyHandler Implements IInput.KeyHandler
        Dim handler As CKeyHandler = Nothing
        With Me.Schema.Relation
            If .KeyHandlerFactory IsNot Nothing Then
                ' CType throws if the factory returns an object that is not a CKeyHandler.
                handler = CType(.KeyHandlerFactory.GetHandler(Me), _
                                   CKeyHandler)
            End If
        End With
        RaiseEvent SetUpKeyHandler(Me, handler)
        Return handler
    End Function

    Public Function SearchHandler() As CSearchHandlerBase Implements IInput.SearchHandler
        Dim handler As CSearchHandlerBase = Nothing
        With Me.Schema.Relation
            If .SearchHandlerFactory IsNot Nothing Then
                handler = CType(.SearchHandlerFactory.GetHandler(Me), _
                                      CSearchHandlerBase)
            End If
        End With
        RaiseEvent SetUpSearchHandler(Me, handler)
        Return handler
    End Function

    ''' <summary>
    ''' Validation used when focus leaves the field. RaiseValidate is told to throw rather than show
    ''' messages, so this method can decide whether IsEdited is cleared.
    ''' </summary>
    Public Function RaiseEditedValidate() As Boolean
        Dim ret As Boolean = False
        Try
            ret = Me.RaiseValidate(True, _
                                   New IInput.CStartValidateEventArgs(Not Me.IsEdited))

            ' IsEdited is cleared on success, or on failure when the provider allows leaving on
            ' error. Or evaluates both sides.
            If ret Or Not Me.InputFieldProvider.CannotLeaveOnError Then
                Me.IsEdited = False
            End If
        Catch ex As CValidateException
            ' After a thrown validation error, IsEdited is cleared only when leaving on error is
            ' allowed and, for a control error, leaving on a control error is also allowed. The
            ' message is shown in every case and ret stays False.
            If Not Me.InputFieldProvider.CannotLeaveOnError AndAlso _
                    (Not ex.ControlError Or _
                    Not Me.InputFieldProvider.CannotLeaveOnControlError) Then
                Me.IsEdited = False
            End If
            Me.Form.ShowMessage(ex.MessageId, ex.MessageParam)

        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Returns True when the value is accepted or validation is skipped (Cancel set, field locked,
    ''' or a restore without revalidation). Returns False when a stage cancels or a message is
    ''' shown. With throwException, CValidateException escapes instead of being shown.
    ''' </summary>
    Public Function RaiseValidate( _
                                    Optional ByVal throwException As Boolean = False, _
                                    Optional ByVal startArgs As IInput.CStartValidateEventArgs = Nothing) As Boolean Implements IInput.RaiseValidate
        Using Me.Table.EditBlock()
            ' Cleared first so a row from an earlier run never survives; only the key handler sets
            ' it again.
            LastLoadedRow = Nothing
            Dim disposer As New List(Of IDisposable)
            Try
                If startArgs Is Nothing Then
                    startArgs = New IInput.CStartValidateEventArgs(False)
                End If

                RaiseEvent StartValidating(Me, startArgs, disposer)
                ' The editor validates its control, told whether neither Cancel nor
                ' ControlValidateCancel is set. The resulting Value is committed before any
                ' handler sees it; a failure here returns before PrepareValidating.
                If Me.Editor IsNot Nothing Then
                    Try
                        CType(Me.Editor, IInnerControl). _
                            ControlValidation(Me, Not startArgs.Cancel And Not startArgs.ControlValidateCancel)
                        MyBase.ValueCommit(Value)
                    Catch ex As CValidateException
                        If throwException Then
                            Throw ex
                        End If
                        Me.Form.ShowMessage(ex.MessageId, ex.MessageParam)
                        Return False
                    End Try

                End If

                RaiseEvent PrepareValidating(Me, startArgs, disposer)
                ' Cancel still reports success. The editor commit above has already happened by
                ' this point.
                If startArgs.Cancel Then
                    Return True
                End If

                If Me.Locked Then
                    Return True
                End If

                ' The remaining stages run inside LockBlock and share one CancelEventArgs. The
                ' validate handler and SmartValidating run even after the key handler cancels, but
                ' any cancel suppresses WrapperValidating and SmartValidated.
                Using Me.LockBlock()
                    Dim e As New System.ComponentModel.CancelEventArgs
                    If Not startArgs.KeyHandlerCancel Then
                        Dim kh As CKeyHandler = Me.KeyHandler
                        If kh IsNot Nothing Then
                            ' The key handler returns the row it loaded, which is kept in
                            ' LastLoadedRow for callers.
                            LastLoadedRow = kh.Validating(Me, e)
                        End If
                    End If
                    Try
                        If Not startArgs.ValidateHandlerCancel Then
                            Dim validHandler As CValidateHandler = Me.ValidateHandler
                            If validHandler IsNot Nothing Then
                                validHandler.Validating(Me, e)
                            End If
                        End If
                        If Not startArgs.SmartValidateCancel Then
                            RaiseEvent SmartValidating(Me, e)
                        End If
                    Catch ex As CValidateException
                        ' An exception from the validate handler or SmartValidating counts as a
                        ' cancel. With throwException it propagates; otherwise the message is
                        ' shown and False is returned.
                        e.Cancel = True
                        If throwException Then
                            Throw ex
                        End If
                        Me.Form.ShowMessage(ex.MessageId, ex.MessageParam)
                    End Try
                    If Not e.Cancel AndAlso _
                            Not startArgs.WrapperValidateCancel Then
                        RaiseEvent WrapperValidating(Me, e, throwException)
                    End If
                    If Not e.Cancel Then
                        RaiseEvent SmartValidated(Me)
                        ' With a smart edit block active, the field is registered there; otherwise
                        ' the table raises its content-level smart-validated event at once.
                        If DirectCast(Me.Table, UInputTableBase).getSmartEditBlock IsNot Nothing Then
                            DirectCast(Me.Table, UInputTableBase).getSmartEditBlock.SmartRegist(Me)
                        Else
                            DirectCast(Me.Table, UInputTableBase).raiseContentSmartValidated(Me.Content, Me.Key)
                        End If
                    End If

                    Return Not e.Cancel
                End Using

            Catch ex As CRestoreValueException
                Value = ex.Value
                If ex.RaiseValidate Then
                    Return Me.RaiseValidate(throwException)
                Else
                    Return True
                End If
            Finally
                ' Disposed in reverse order of registration, also on early Return and on
                ' exceptions. A restore's nested run finishes before this outer list is disposed.
                For i As Integer = disposer.Count - 1 To 0 Step -1
                    disposer(i).Dispose()
                Next
            End Try
        End Using
    End Function

    Private _LastLoadedRow As DataRow = Nothing
    Public Property LastLoadedRow() As DataRow Implements IInput.LastLoadedRow
        Get
            Return _LastLoadedRow
        End Get
        Set(ByVal newValue As DataRow)
            _LastLoadedRow = newValue
        End Set
    End Property

    Public Sub RaiseSearch(Optional ByVal startArgs As IInput.CStartSearchEventArgs = Nothing) Implements IInput.RaiseSearch
        ' Only a field whose Editable is Enabled searches; any other field returns silently.
        ' Cancel skips every stage after StartSearch, and each other flag skips one stage.
        If Me.Editable = teltarix.table.UTable.EAllow.Enabled Then
            Dim disposer As New List(Of IDisposable)
            Try
                If startArgs Is Nothing Then
                    startArgs = New IInput.CStartSearchEventArgs
                End If

                RaiseEvent StartSearch(Me, startArgs, disposer)

                If startArgs.Cancel Then
                    Return
                End If

                If Not startArgs.SearchHandlerCancel Then
                    Dim skh As CSearchHandlerBase = Me.SearchHandler
                    If skh IsNot Nothing Then
                        skh.Search(Me)
                    End If
                End If

                If Not startArgs.SearchCancel Then
                    RaiseEvent Search(Me)
                End If
                If Not startArgs.WrapperSearchCancel Then
                    RaiseEvent WrapperSearch(Me)
                End If
            Finally
                For i As Integer = disposer.Count - 1 To 0 Step -1
                    disposer(i).Dispose()
                Next
            End Try
        End If
    End Sub

    Public Function Form() As teltarix.common.UForm Implements IInput.Form
        ' Returns Nothing when the table has no top-level control, and throws if that control is
        ' not a UForm.
        Return CType(Me.Table.TopLevelControl, UForm)
    End Function

    Public Function HasTrigger() As Boolean Implements IInput.HasTrigger
        Return False
    End Function

    Public Sub [Select]() Implements IInput.Select
        ' A provider SelectTarget redirects focus. It is either an IInput selected directly, or a
        ' key into this record's Fields whose field is selected only when it is an IInput.
        If Me.InputFieldProvider.SelectTarget IsNot Nothing Then
            If TypeOf Me.InputFieldProvider.SelectTarget Is IInput Then
                CType(Me.InputFieldProvider.SelectTarget, IInput).Select()
            Else
                Dim field As teltarix.table.UTable.CField = _
                    Me.Record.Fields(Me.InputFieldProvider.SelectTarget)
                If TypeOf field Is IInput Then
                    DirectCast(field, IInput).Select()
                End If
            End If

        Else
            Using Me.Table.RenderBlock()
                Dim c As teltarix.table.UTable.CContent = Me.Content
                ' Every ancestor content is made visible so the focused field can be shown.
                Do While c IsNot Nothing
                    c.Visible = True
                    c = c.ParentContent
                Loop
                Me.Table.FocusField = Me
                Me.Table.Select()
            End Using
        End If
    End Sub

    Public Function InputFieldProvider() As CInputFieldProviderBase
        Return DirectCast(Me.Desc.Provider, CInputFieldProviderBase)
    End Function

    Public Function InputTable() As UInputTableBase
        Return DirectCast(Me.Table, UInputTableBase)
    End Function

    Private Sub CInputField_EditorValueChanged(ByVal field As teltarix.table.UTable.CField) Handles Me.EditorValueChanged
        ' Editor changes mark the field edited and changed; the IsChanged setter repaints the
        ' editor in the changed color.
        Me.IsEdited = True
        Me.IsChanged = True
    End Sub

    Private Sub CInputField_EditStart(ByVal field As teltarix.table.UTable.CField, ByVal editor As teltarix.table.IEditor) Handles Me.EditStart

        ' Snapshot of the committed value and IsChanged at edit start, which UndoBuffer returns
        ' while it exists.
        Me._EditUndoBuffer = New _CUndoBuffer(Me)

    End Sub

    Private Sub CInputField_ValueChanged(ByVal field As teltarix.table.UTable.CField) Handles Me.ValueChanged
        ' A value change drops the snapshot, so UndoBuffer then takes a fresh one.
        Me._EditUndoBuffer = Nothing
    End Sub

    ''' <summary>
    ''' Set by a left press inside the drop-down button and reset by the next mouse up or by leaving
    ''' the field.
    ''' </summary>
    Public DropDownButtonPush As Boolean = False

    Private Sub CInputField_Leave(ByVal field As teltarix.table.UTable.CField) Handles Me.Leave
        DropDownButtonPush = False
    End Sub

    Private Sub CInputField_MouseDown(ByVal field As teltarix.table.UTable.CField, ByVal location As System.Drawing.Point, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        If Me.DropDownButtonEnabled AndAlso _
                e.Button = System.Windows.Forms.MouseButtons.Left Then
            If Me.DropDownButtonRect.Contains(location) Then
                Using Me.Table.RenderBlock()
                    DropDownButtonPush = True
                End Using
            End If
        End If
    End Sub

    Private Sub CInputField_MouseUp(ByVal field As teltarix.table.UTable.CField, ByVal location As System.Drawing.Point, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        If Me.DropDownButtonEnabled Then
            Using Me.Table.RenderBlock()
                Dim rect As Rectangle = Me.DropDownButtonRect
                ' The drop-down opens only when both the press and the release land inside the
                ' button rect; the flag is reset either way.
                If DropDownButtonPush AndAlso _
                        rect.Contains(location) Then
                    Me.StartEditWithDropDown()
                End If
                DropDownButtonPush = False
            End Using
        End If
    End Sub

    Private Sub CInputField_Validating(ByVal field As teltarix.table.UTable.CField, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Validating
        ' While the form is closing, validation runs only when the form asks for it; otherwise
        ' e.Cancel is left untouched.
        If Me.Form.IsFormClosing Then
            If Me.Form.FormCloseCauseValidation Then
                e.Cancel = Not Me.RaiseEditedValidate()
            End If
        Else
            e.Cancel = Not Me.RaiseEditedValidate()
        End If
    End Sub

    Public Function Keys() As Generic.Dictionary(Of String, IValue) Implements IInput.Keys
        ' A single entry maps the relation's field name to this field, so PresentationKeys returns
        ' the same mapping.
        Dim d As New Generic.Dictionary(Of String, IValue)
        d.Add(Me.Schema.Relation.FieldName, Me)
        Return d
    End Function

    Public Function PresentationKeys() As Generic.Dictionary(Of String, IValue) Implements IInput.PresentationKeys
        Return Keys()
    End Function


    Public Function LockBlock() As CLockBlock Implements IInput.LockBlock
        Return New CLockBlock(Me)
    End Function

    Private _Locked As Boolean = False
    Public Property Locked() As Boolean Implements IInput.Locked
        Get
            Return _Locked
        End Get
        Set(ByVal Value As Boolean)
            _Locked = Value
        End Set
    End Property


    Public Function DropDownButtonEnabled() As Boolean
        ' True only when the field is editable and either the provider offers a drop-down for its
        ' SelectTable or the schema is multi-line with a multi-line edit dialog.
        If Me.DynamicSetting.Editable = teltarix.table.UTable.EAllow.Enabled Then

            If Me.InputFieldProvider.Provider.HasDropDown(Me.InputFieldProvider.SelectTable) Then
                Return True
            ElseIf Me.Schema.MultiLine And Me.InputFieldProvider.MultiLineEditDialog Then
                Return True
            End If
        End If
        Return False
    End Function

    Public Function DropDownButtonRect() As Rectangle
        ' Uses the field's size at origin 0,0, so the result is relative to the field's own
        ' top-left corner.
        Dim r As Rectangle = Me.GetRectangle
        Return DropDownButtonRect(New Rectangle(0, 0, r.Width, r.Height))
    End Function

    Public Function DropDownButtonRect(ByVal rect As Rectangle) As Rectangle
        ' Height is truncated (4 × font size + 2) / 3. Font size 9 gives 38 / 3 = 12.67, so 12.
        ' The button is right-aligned and centred vertically: with rect height 20, the top is (20
        ' − 12) / 2 = 4, and with height 21, CInt rounds 4.5 to 4.
        Dim height As Integer = CInt(Fix((Me.DynamicSetting.Font.Size * 4.0F + 2.0F) / 3.0F))
        Dim width As Integer = FrameworkSettings.MFrameworkSettings.DropDownButtonWidth
        Return New Rectangle(rect.Right - width, _
                             CInt(rect.Top + (rect.Height - height) / 2), _
                             width, _
                             height)
    End Function

    Public Sub StartEditWithDropDown()

        ' Only the focused field starts editing; the drop-down opens only when StartEdit produced
        ' an editor.
        If Me.Table.FocusField Is Me Then
            Me.Table.StartEdit()
            If Me.Editor IsNot Nothing Then
                CType(Me.Editor, IInputEditor).DropDown()
            End If
        End If

    End Sub

    Public Sub RaiseDMLCreating(ByVal dml As CDBTableDML) Implements IInput.RaiseDMLCreating
        RaiseEvent DMLCreating(Me, dml)
    End Sub
    Public Sub RaiseDataRowLoading(row As DataRow, ByRef cancel As Boolean) Implements IInput.RaiseDataRowLoading
        ' cancel is passed ByRef through the event, so a listener's veto reaches the caller.
        RaiseEvent DataRowLoading(Me, row, cancel)
    End Sub
    Public Sub RaiseDataRowLoaded(row As DataRow) Implements IInput.RaiseDataRowLoaded
        RaiseEvent DataRowLoaded(Me, row)
    End Sub


    Private _Exclude As CExcludeBase = Nothing
    ''' <summary>
    ''' Stored as CExcludeBase, so assigning an IExclude of another type throws
    ''' InvalidCastException.
    ''' </summary>
    Public Property Exclude() As IExclude Implements IInput.Exclude
        Get
            Return _Exclude
        End Get
        Set(ByVal Value As IExclude)
            _Exclude = DirectCast(Value, CExcludeBase)
        End Set
    End Property

    Private _EditUndoBuffer As _CUndoBuffer = Nothing
    ''' <summary>
    ''' The getter returns the edit-start snapshot while one exists, otherwise a fresh snapshot of
    ''' the committed state. The setter restores both the value and IsChanged; it commits directly
    ''' rather than through Value, so the Locked check and flag reset do not apply. Objects of other
    ''' types are ignored.
    ''' </summary>
    Public Property UndoBuffer() As Object
        Get
            If Me._EditUndoBuffer IsNot Nothing Then
                Return Me._EditUndoBuffer
            End If

            Return New _CUndoBuffer(Me)
        End Get
        Set(ByVal value As Object)
            If TypeOf value Is _CUndoBuffer Then
                With DirectCast(value, _CUndoBuffer)
                    MyBase.ValueCommit(.Value)
                    Me.IsChanged = .IsChanged
                End With
            End If
        End Set
    End Property

    ''' <summary>
    ''' Holds the committed value, not the editor's pending text, together with the IsChanged flag
    ''' of the same moment.
    ''' </summary>
    Private Class _CUndoBuffer
        Public Value As Object
        Public IsChanged As Boolean

        Public Sub New(ByVal field As CInputField)
            Value = field.CommittedValue()
            IsChanged = field.IsChanged
        End Sub
    End Class


    ''' <summary>
    ''' A click outside the open editor closes its drop-down or pop-up.
    ''' </summary>
    Public Sub ExteriorClicked() Implements IInput.ExteriorClicked
        If TypeOf Me.Editor Is IInputEditor Then CType(Me.Editor, IInnerControl).ExteriorClicked()
    End Sub

    Public Overridable Sub Obsolete() Implements IInput.Obsolete
        ' Releases the exclude reference held by this field.
        Exclude = Nothing
    End Sub

End Class
