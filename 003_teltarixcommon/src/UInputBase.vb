' Abstract WinForms container that hosts one inner editing control built by a provider, which
' comes from a factory given this input's schema and the relation's control type. The inner
' control's keyboard, mouse, focus, value and validation events are re-raised or handled here, so
' callers work only with this outer control. RaiseValidate runs validation in a fixed order:
' StartValidating, the inner control's own check, PrepareValidating, then under a LockBlock the
' key handler, validate handler, SmartValidating, WrapperValidating and SmartValidated.
' Disposables that subscribers add to the list are released in reverse order when validation or
' search ends. IsChanged and IsEdited track user edits: Load and the Value setter reset them, fore
' color follows IsChanged, and IsEdited decides how RaiseEditedValidate treats the value.
Imports System.ComponentModel

''' <summary>
''' DefaultEvent makes the Windows Forms designer create a SetUpKeyHandler handler when the control
''' is double-clicked.
''' </summary>
<DefaultEvent("SetUpKeyHandler")> _
Public MustInherit Class UInputBase
    Inherits ContainerControl
    Implements IInput, IDynamicStyle, IClearable, IEditedValidatable, UTabControlBase.ISelectable

    ''' <summary>
    ''' Subclasses return the factory that builds the provider; the parameterless UpdateSchema and
    ''' the design-time schema refresh both call it.
    ''' </summary>
    Public MustOverride Function GetProviderFactory() As IInputProviderFactory
    ''' <summary>
    ''' The handler is passed ByRef, so subscribers can replace or clear the handler that KeyHandler
    ''' got from the schema's factory, and KeyHandler returns whatever is left after the event.
    ''' </summary>
    Public Event SetUpKeyHandler(ByVal sender As Object, ByRef handler As CKeyHandler) Implements IInput.SetUpKeyHandler
    Public Event SetUpSearchHandler(ByVal sender As Object, ByRef handler As CSearchHandlerBase) Implements IInput.SetUpSearchHandler
    Public Event SetUpValidateHandler(ByVal sender As Object, ByRef handler As CValidateHandler) Implements IInput.SetUpValidateHandler
    ''' <summary>
    ''' Subscribers can set cancel flags on e to skip later stages of RaiseValidate, and can add
    ''' IDisposables to the list; RaiseValidate disposes them in its Finally block.
    ''' </summary>
    Public Event StartValidating(ByVal sender As Object, ByVal e As IInput.CStartValidateEventArgs, ByVal disposables As List(Of IDisposable)) Implements IInput.StartValidating
    Public Event PrepareValidating(ByVal sender As Object, ByVal e As IInput.CStartValidateEventArgs, ByVal disposables As List(Of IDisposable)) Implements IInput.PrepareValidating
    Public Event SmartValidating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Implements IInput.SmartValidating
    Public Event SmartValidated(ByVal sender As Object) Implements IInput.SmartValidated
    ''' <summary>
    ''' Raised only when nothing has cancelled validation so far; the handler also receives the
    ''' throwException flag that RaiseValidate was called with.
    ''' </summary>
    Public Event WrapperValidating As IInput.WrapperValidatingEventHandler Implements IInput.WrapperValidating
    Public Event StartSearch(ByVal sender As Object, ByVal e As IInput.CStartSearchEventArgs, ByVal disposables As List(Of IDisposable)) Implements IInput.StartSearch
    Public Event Search(ByVal sender As Object) Implements IInput.Search
    Public Event WrapperSearch(ByVal sender As Object) Implements IInput.WrapperSearch
    Public Event DMLCreating(ByVal sender As Object, ByVal dml As CDBTableDML) Implements IInput.DMLCreating
    ''' <summary>
    ''' cancel is ByRef so a subscriber can veto loading the row; RaiseDataRowLoading passes the
    ''' caller's variable straight through.
    ''' </summary>
    Public Event DataRowLoading(ByVal sender As Object, ByVal row As DataRow, ByRef cancel As Boolean) Implements IInput.DataRowLoading
    Public Event DataRowLoaded(ByVal sender As Object, ByVal row As DataRow) Implements IInput.DataRowLoaded

    Public Delegate Sub InitializeInnerControlEventHandler(ByVal sender As Object, ByVal innerControl As IInnerControl)
    Public Delegate Sub ValueChangedEventHandler(ByVal sender As Object)
    Public Delegate Sub LoadedEventHandler(ByVal sender As Object)
    Public Delegate Sub FocusNextEventHandler(ByVal sender As Object, ByVal forward As Boolean, ByRef handled As Boolean)
    Public Delegate Sub FocusFunctionEventHandler(ByVal sender As Object, ByRef handled As Boolean)

    Public Event ValueChanged As ValueChangedEventHandler
    Public Event InitializeInnerControl As InitializeInnerControlEventHandler
    Public Event Loaded As LoadedEventHandler
    Public Event FocusNext As FocusNextEventHandler
    Public Event FocusFunction As FocusFunctionEventHandler

    ''' <summary>
    ''' Re-entry guard for Clear: while it is True, a nested Clear caused by the validation that
    ''' Clear itself starts returns at once.
    ''' </summary>
    Public Clearing As Boolean = False
    ''' <summary>
    ''' AddTrigger sets this to False on the dependent input and sets RaiseValidateOnFormClear to
    ''' True on the trigger input.
    ''' </summary>
    Public ClearOnFormClear As Boolean = True
    Public RaiseValidateOnFormClear As Boolean = True
    ''' <summary>
    ''' Rows for list-type inputs. UpdateSchema resets it, and Load rebuilds it from the relation's
    ''' SelectTableBuilder. The inner control's Load, drop-down sizing in UpdateSize and GetText all
    ''' read it.
    ''' </summary>
    Public SelectTable As DataTable = Nothing
    ''' <summary>
    ''' These defaults are copied from the framework settings when the control is constructed, so
    ''' later changes to the settings do not reach existing instances.
    ''' </summary>
    Public CannotLeaveOnError As Boolean = FrameworkSettings.MFrameworkSettings.CannotLeaveOnError
    Public CannotLeaveOnControlError As Boolean = FrameworkSettings.MFrameworkSettings.CannotLeaveOnControlError
    Public FocusNextOnFill As Boolean = FrameworkSettings.MFrameworkSettings.FocusNextOnFill
    Public TabBehavior As MEnum.EKeyBehavior = FrameworkSettings.MFrameworkSettings.TabBehavior
    Public EnterBehavior As MEnum.EKeyBehavior = FrameworkSettings.MFrameworkSettings.EnterBehavior
    Public SearchRaiser As ISearchRaiser = FrameworkSettings.MFrameworkSettings.SearchRaiser


    ''' <summary>
    ''' Both fields hold the same inner object: this one receives the IInnerControl events and the
    ''' next one receives the plain Control events. updateProvider replaces the two together, so
    ''' handlers move to the new inner control.
    ''' </summary>
    Private WithEvents _InnerControl As IInnerControl
    Private WithEvents _InnerControl_Control As Control
    Private _Schema As CInputSchema

    Private _Provider As IInputProvider
    Private _Locked As Boolean = False
    ''' <summary>
    ''' IsChanged drives the changed fore color. IsEdited tells RaiseEditedValidate whether the user
    ''' has touched the value.
    ''' </summary>
    Private _IsChanged As Boolean
    Private _IsEdited As Boolean

    Private _StyleClass As String = Nothing
    ''' <summary>
    ''' A fixed size is used only when both width and height are non-zero; otherwise UpdateSize
    ''' measures the size through the provider.
    ''' </summary>
    Private _SpecificSize As Size = Nothing
    Private _IgnoreWrapperValidation As Boolean = False
    Private _IgnoreWrapperSearch As Boolean = False
    Private _Exclude As CExcludeBase = Nothing

    'style' temp
    Private _ChangedForeColor As Color
    'style end
    Private _FocusBackColor As Color
    Private _ForeColor As Color
    Private _BackColor As Color
    Private _DisabledBackColor As Color 'backrecolor when disabled

    ''' <summary>
    ''' Zero means no design override: DesignFontSize 0 uses DesignerFont, and DesignControlHeight 0
    ''' adds no vertical padding in UpdateSize.
    ''' </summary>
    Private _DesignFontSize As Decimal = Nothing
    Private _DesignControlHeight As Decimal = Nothing

    Protected _FieldType As New Dictionary(Of String, Object)



    Public Sub New()
        ' Black is the marker for an input with no inner control; updateProvider switches to
        ' Transparent once an inner control is in place, which needs transparent back color
        ' support.
        SetStyle(ControlStyles.SupportsTransparentBackColor, True)
        Me.BackColor = Color.Black
        MyBase.Size = New Size(80, 24)
        MyBase.TabStop = True
        ' At design time the Schema setter rebuilds the provider and inner control at once. At run
        ' time it only stores the value, and UpdateSchema must be called afterwards.
        Me.Schema = SCM.MSCM.Dummy

        If Not MFramework.RunTimeMode Then
            ' At design time the style font is used, so the size measured by the provider matches
            ' what the styled control will show.
            Me.Font = DesignerFont()
        End If
    End Sub

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Property Schema() As CInputSchema Implements IInput.Schema
        Get
            Return _Schema
        End Get
        Set(ByVal value As CInputSchema)
            ' Assigning a schema at run time does not swap the provider; call UpdateSchema
            ' afterwards.
            _Schema = value

            If Not MFramework.RunTimeMode Then
                designerUpdateSchema()
            End If
        End Set
    End Property

    Public Sub UpdateSchema()
        UpdateSchema(GetProviderFactory())
    End Sub

    ''' <summary>
    ''' The order matters. The provider is fetched first because updateProvider reads it. Style is
    ''' applied to the new inner control before Load sizes and fills it. If Schema is Nothing, the
    ''' old provider and inner control stay as they are.
    ''' </summary>
    Public Sub UpdateSchema(ByVal providerFactory As IInputProviderFactory)
        SelectTable = Nothing

        If Schema IsNot Nothing Then
            _Provider = providerFactory.Get(Schema, Schema.Relation.ActualControlType, False)

            Me.updateProvider()
            ApplyStyle()

            Load()
        End If
    End Sub

    ''' <summary>
    ''' Design-time counterpart of UpdateSchema. It only rebuilds and sizes the inner control,
    ''' because Load does nothing outside run time mode.
    ''' </summary>
    Private Sub designerUpdateSchema()
        SelectTable = Nothing

        If Schema IsNot Nothing Then
            _Provider = GetProviderFactory.Get(Schema, Schema.Relation.ActualControlType, False)

            Me.updateProvider()

            UpdateSize()
        End If
    End Sub

    Public Function Provider() As IInputProvider
        Return _Provider
    End Function

    ''' <summary>
    ''' The old inner control is removed from Controls before it is disposed. Reassigning the
    ''' WithEvents fields detaches the old handlers. If the provider returns no inner control, the
    ''' fields become Nothing and the black marker background comes back.
    ''' </summary>
    Private Sub updateProvider()
        If Provider() IsNot Nothing Then
            If Me.InnerControl IsNot Nothing Then
                Dim oldInnerControl As Control = Me.InnerControl.Control
                Me.Controls.Clear()
                If oldInnerControl IsNot Nothing Then oldInnerControl.Dispose()
            End If


            Me._InnerControl = Provider.GetInnerControl
            Me._InnerControl_Control = If(_InnerControl IsNot Nothing, _InnerControl.Control, Nothing)

            If Me.InnerControl IsNot Nothing Then
                Me.Controls.Add(CType(Me.InnerControl, Control))
                Me.InnerControl.Control.Location = New Point(0, 0)

                ' The container is made selectable only when the inner control can take focus, so
                ' non-focusable inputs are skipped when focus moves between controls.
                If Me.InnerControl.Focusable Then
                    SetStyle(ControlStyles.Selectable, True)
                Else
                    SetStyle(ControlStyles.Selectable, False)
                End If

                Me.BackColor = Color.Transparent

                ' Raised after the inner control has been parented and positioned, so handlers can
                ' adjust it in place.
                RaiseEvent InitializeInnerControl(Me, Me.InnerControl)
            Else
                Me.BackColor = Color.Black
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs only at run time and only when an inner control exists. UpdateSize runs after
    ''' SelectTable is rebuilt because the drop-down margin depends on it. Both flags are reset
    ''' after the inner Load, so any ValueChanged the load raises does not count as a user edit.
    ''' </summary>
    Public Sub Load()
        If MFramework.RunTimeMode And Me.InnerControl IsNot Nothing Then
            Me.SelectTable = Nothing
            With Schema.Relation
                If .SelectTableBuilder IsNot Nothing Then
                    Me.SelectTable = .SelectTableBuilder.CreateSelectTable(.Self)
                End If
            End With

            Me.UpdateSize()

            Me.InnerControl.Load(Provider, Me.SelectTable)
            Me.IsEdited = False
            Me.IsChanged = False

            RaiseEvent Loaded(Me)
        End If
    End Sub

    Public Function InnerControl() As IInnerControl
        Return Me._InnerControl
    End Function

    'validation & searchhandler

    Public Function ValidateHandler() As CValidateHandler Implements IInput.ValidateHandler
        ' A new handler is built on every call from the relation's factory, then
        ' SetUpValidateHandler may replace it; the result can be Nothing, and callers check for
        ' that.
        Dim handler As CValidateHandler = Nothing

        With Schema.Relation
            If .ValidateHandlerFactory IsNot Nothing Then
                handler = .ValidateHandlerFactory.GetHandler(Me)
            End If
        End With

        RaiseEvent SetUpValidateHandler(Me, handler)

        Return handler
    End Function

    Public Function KeyHandler() As CKeyHandler Implements IInput.KeyHandler
        ' Built like ValidateHandler: factory first, then SetUpKeyHandler may replace the result,
        ' which can be Nothing.
        Dim handler As CKeyHandler = Nothing

        With Schema.Relation
            If .KeyHandlerFactory IsNot Nothing Then
                handler = .KeyHandlerFactory.GetHandler(Me)
            End If
        End With

        RaiseEvent SetUpKeyHandler(Me, handler)

        Return handler
    End Function

    Public Function SearchHandler() As CSearchHandlerBase Implements IInput.SearchHandler
        ' Built like ValidateHandler: factory first, then SetUpSearchHandler may replace the
        ' result, which can be Nothing.
        Dim handler As CSearchHandlerBase = Nothing

        With Schema.Relation
            If .SearchHandlerFactory IsNot Nothing Then
                handler = .SearchHandlerFactory.GetHandler(Me)
            End If
        End With

        RaiseEvent SetUpSearchHandler(Me, handler)

        Return handler
    End Function

    ''' <summary>
    ''' Hidden from the designer and from serialization, because the code itself switches the back
    ''' color between Black and Transparent depending on whether an inner control exists.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Overrides Property BackColor() As Color
        Get
            Return MyBase.BackColor
        End Get
        Set(ByVal value As Color)
            MyBase.BackColor = value
        End Set
    End Property

    ''' <summary>
    ''' Operasi disini hanya raise validate dengan event tambahan yang parameter. Setelah itu
    ''' jika tidak ada error pada control, diasumsikan bahwa !mIsEdited dan !mCannotLeave
    ''' </summary>
    Public Function RaiseEditedValidate() As Boolean Implements IEditedValidatable.RaiseEditedValidate
        ' Result stays False when a CValidateException escapes RaiseValidate.
        Dim result As Boolean = False

        Try
            ' Validates in throwing mode so that errors arrive as exceptions. After a pass, or
            ' when leaving on error is allowed, IsEdited is cleared. On an exception it is cleared
            ' only if both leave restrictions allow it. Example: CannotLeaveOnError False,
            ' ex.ControlError True, CannotLeaveOnControlError True keeps IsEdited True and returns
            ' False.
            result = RaiseValidate(True, New IInput.CStartValidateEventArgs(Not Me.IsEdited))

            If result Or Not CannotLeaveOnError Then
                Me.IsEdited = False
            End If
        Catch ex As CValidateException
            If Not CannotLeaveOnError AndAlso (Not ex.ControlError Or Not CannotLeaveOnControlError) Then
                Me.IsEdited = False
            End If

            If Me.Form IsNot Nothing Then
                Me.Form.ShowMessage(ex.MessageId, ex.MessageParam)
            End If
        End Try

        Return result
    End Function

    Public Function RaiseValidate(Optional ByVal throwException As Boolean = False, _
                                  Optional ByVal startArgs As IInput.CStartValidateEventArgs = Nothing) As Boolean Implements IInput.RaiseValidate
        ' Cleared first so that a failed or cancelled run leaves no row from an earlier
        ' validation; only the key handler sets it again.
        Me.LastLoadedRow = Nothing
        Dim disposables As New List(Of IDisposable)
        Try
            Dim eventArgs As IInput.CStartValidateEventArgs = startArgs

            If eventArgs Is Nothing Then
                eventArgs = New IInput.CStartValidateEventArgs(False)
            End If

            RaiseEvent StartValidating(Me, eventArgs, disposables)

            If Me.InnerControl IsNot Nothing Then
                Try
                    ' The inner control is told to check its value only if neither Cancel nor
                    ' ControlValidateCancel was set by StartValidating.
                    Me.InnerControl.ControlValidation(Me, Not eventArgs.Cancel And Not eventArgs.ControlValidateCancel)
                Catch ex As CValidateException
                    ' A control-level error either propagates or is shown and returns False before
                    ' PrepareValidating and any handler run; the Finally block still disposes the
                    ' collected disposables.
                    If throwException Then
                        Throw ex
                    Else
                        If Me.Form IsNot Nothing Then
                            Me.Form.ShowMessage(ex.MessageId, ex.MessageParam)
                        End If
                        Return False
                    End If
                End Try
            End If

            ' A value that passed the control check but is not valid for the relation is blanked
            ' before the remaining stages see it.
            If Not Me.Schema.Relation.IsValid(Me.Value) Then
                Me.InnerControl.Value = Nothing
            End If

            RaiseEvent PrepareValidating(Me, eventArgs, disposables)

            ' A Cancel set during StartValidating or PrepareValidating ends validation as a
            ' success, without running any handler.
            If eventArgs.Cancel Then
                Return True
            End If

            ' While Locked is set, no handler runs and validation reports success.
            If Me.Locked Then
                Return True
            End If

            'on validate
            Using Me.LockBlock
                ' One CancelEventArgs is shared by the key handler, the validate handler,
                ' SmartValidating and WrapperValidating, so a cancel from any of them stops the
                ' later stages.
                Dim cancelArgs As New CancelEventArgs

                'siapa yang raise load?
                '1. keyhandler. yang berhak untuk memeriksa, memodifikasi, dan load
                '2. validatehandler. sama seperti keyhandler

                'jadi urutan cari row. maka harus keyhandler dulu baru validatehandler
                If Not eventArgs.KeyHandlerCancel Then
                    Dim currentKeyHandler As CKeyHandler = Me.KeyHandler
                    ' Whatever row the key handler returns becomes LastLoadedRow, even when it is
                    ' Nothing.
                    If currentKeyHandler IsNot Nothing Then Me.LastLoadedRow = currentKeyHandler.Validating(Me, cancelArgs)
                End If

                Try
                    If Not eventArgs.ValidateHandlerCancel Then
                        Dim currentValidateHandler As CValidateHandler = Me.ValidateHandler
                        If currentValidateHandler IsNot Nothing Then currentValidateHandler.Validating(Me, cancelArgs)
                    End If

                    If Not eventArgs.SmartValidateCancel Then
                        RaiseEvent SmartValidating(Me, cancelArgs)
                    End If
                Catch ex As CValidateException
                    ' An exception from the validate handler or from SmartValidating marks
                    ' validation as cancelled, so WrapperValidating and SmartValidated are skipped
                    ' and False is returned when the exception is not rethrown.
                    cancelArgs.Cancel = True

                    If throwException Then
                        Throw ex
                    Else
                        If Me.Form IsNot Nothing Then
                            Me.Form.ShowMessage(ex.MessageId, ex.MessageParam)
                        End If
                    End If
                End Try

                If Not cancelArgs.Cancel AndAlso Not eventArgs.WrapperValidateCancel Then
                    RaiseEvent WrapperValidating(Me, cancelArgs, throwException)
                End If

                If Not cancelArgs.Cancel Then
                    RaiseEvent SmartValidated(Me)
                End If

                Return Not cancelArgs.Cancel
            End Using
        Catch ex As CRestoreValueException
            Me.Value = ex.Value
            If ex.RaiseValidate Then Return RaiseValidate(throwException)
            Return True
        Finally
            ' Disposed last-in first-out, so a resource added later is released before one it may
            ' depend on.
            For i As Integer = disposables.Count - 1 To 0 Step -1
                disposables.Item(i).Dispose()
            Next
        End Try
    End Function

    Public Property LastLoadedRow As DataRow Implements IInput.LastLoadedRow

    ''' <summary>
    ''' StartSearch can stop the whole search through Cancel. Otherwise the search handler, the
    ''' Search event and the WrapperSearch event are each skipped by their own flag, independently
    ''' of one another. Disposables are handled as in RaiseValidate.
    ''' </summary>
    Public Sub RaiseSearch(Optional ByVal startArgs As IInput.CStartSearchEventArgs = Nothing) Implements IInput.RaiseSearch
        Dim disposables As New List(Of IDisposable)
        Try
            Dim eventArgs As IInput.CStartSearchEventArgs = startArgs

            If eventArgs Is Nothing Then
                eventArgs = New IInput.CStartSearchEventArgs
            End If

            RaiseEvent StartSearch(Me, eventArgs, disposables)

            If eventArgs.Cancel Then
                Return
            End If

            If Not eventArgs.SearchHandlerCancel Then
                Dim currentSearchHandler As CSearchHandlerBase = Me.SearchHandler
                If currentSearchHandler IsNot Nothing Then currentSearchHandler.Search(Me)
            End If

            If Not eventArgs.SearchCancel Then
                RaiseEvent Search(Me)
            End If

            If Not eventArgs.WrapperSearchCancel Then
                RaiseEvent WrapperSearch(Me)
            End If
        Finally
            For i As Integer = disposables.Count - 1 To 0 Step -1
                disposables.Item(i).Dispose()
            Next
        End Try
    End Sub

    Public Function ValueType() As MEnum.EValueType Implements IValue.ValueType
        Return Schema.Relation.ValueType
    End Function

    ''' <summary>
    ''' The getter converts the inner control's raw value to this input's ValueType and returns
    ''' Nothing when there is no inner control.
    ''' </summary>
    Public Overridable Overloads Property Value(Optional ByVal trans As CTransaction = Nothing) As Object Implements IValue.Value
        Get
            If InnerControl() IsNot Nothing Then
                Return CValue.Regularize(InnerControl().Value, ValueType)
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal value As Object)
            ' The whole setter is ignored while Locked, including the flag reset.
            If Not Locked Then
                If InnerControl() IsNot Nothing Then
                    ' The value is first converted to ValueType, then checked and normalized by
                    ' the relation. An invalid value is stored as Nothing, not rejected.
                    Dim regulValue As Object = CValue.Regularize(value, ValueType)
                    If Schema.Relation.IsValid(regulValue) Then
                        InnerControl.Value = Schema.Relation.Regularize(regulValue)
                    Else
                        InnerControl.Value = Nothing
                    End If
                End If
                ' A value set from code is not a user edit, so both flags are reset. This also
                ' undoes any ValueChanged the inner control raised while taking the value.
                IsChanged = False
                IsEdited = False
            End If
        End Set
    End Property

    Public Function GetText() As String
        ' Text comes from the provider, formatted against the current SelectTable.
        Return Provider.FormatValue(Value, SelectTable)
    End Function

    ''' <summary>
    ''' The setter is empty, so assignments through this type are discarded. The real size is set
    ''' only by UpdateSize through MyBase.Size, and hiding the property keeps the designer from
    ''' storing a size that would be ignored.
    ''' </summary>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Shadows Property Size() As Size
        Get
            Return MyBase.Size
        End Get
        Set(ByVal value As Size)

        End Set
    End Property

    Public Property SpecificSize() As Size
        Get
            Return _SpecificSize
        End Get
        Set(ByVal value As Size)
            _SpecificSize = value
            UpdateSize()
        End Set
    End Property

    ''' <summary>
    ''' Worked example: DisplaySize 100x20 with a drop-down adds 10 plus DropDownButtonWidth (say
    ''' 17) to the width, giving an inner size of 127x20. With DesignControlHeight 30, the inner Y
    ''' becomes 5 and the outer size 127x30. For an odd gap, such as height 21, Convert.ToInt32
    ''' rounds 4.5 to 4.
    ''' </summary>
    Public Sub UpdateSize()
        If InnerControl() IsNot Nothing Then
            Dim s As Size
            Dim ws As Size

            If SpecificSize.Width <> 0 And SpecificSize.Height <> 0 Then
                'fixed
                s = SpecificSize
            Else
                ' Without a fixed size and without a provider there is nothing to measure, so both
                ' sizes are left as they are.
                If Provider() Is Nothing Then
                    Return
                End If

                Dim margin As Integer = 10
                If Me.Provider.HasDropDown(Me.SelectTable) Then
                    margin += FrameworkSettings.MFrameworkSettings.DropDownButtonWidth
                End If
                Dim ss As Size = Me.Provider.DisplaySize(Me.InnerControl.Control.Font)
                s = New Size(ss.Width + margin, ss.Height)
            End If

            Me.InnerControl.Control.Size = s

            ws = Me.InnerControl.Control.Size

            If Me.DesignControlHeight > 0 AndAlso ws.Height < Me.DesignControlHeight Then
                Me.InnerControl.Control.Location = New Point(0, _
                        Convert.ToInt32((Me.DesignControlHeight - ws.Height) / 2))
                ws = New Size(ws.Width, CInt(Me.DesignControlHeight))
            End If

            MyBase.Size = ws
        End If
    End Sub

    ''' <summary>
    ''' Every resize of the outer control, including the one UpdateSize causes through MyBase.Size,
    ''' resizes the inner control to the outer control's size.
    ''' </summary>
    Private Sub UInputBase_Resize(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Resize
        If InnerControl() IsNot Nothing Then
            Me.InnerControl.Control.Size = Me.Size
        End If
    End Sub

    Public Function IsNull(Optional ByVal trans As CTransaction = Nothing) As Boolean Implements IValue.IsNull
        Return Me.Value(trans) Is Nothing
    End Function

    <[ReadOnly](True), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Function Caption() As String Implements IInput.Caption
        Return Me.Schema.Caption
    End Function

    <[ReadOnly](True), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Function DefaultValue() As Object Implements IValue.DefaultValue
        Return Me.Schema.Relation.DefaultValue
    End Function

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Property IsChanged() As Boolean Implements IInput.IsChanged
        Get
            Return _IsChanged
        End Get
        Set(ByVal value As Boolean)
            _IsChanged = value
            updateForeColor()
        End Set
    End Property

    ''' <summary>
    ''' Mengindikasikan bahwa user telah mengubah value. Informasi ini dipakai oleh formeditor
    ''' untuk melakukan validasi tambahan. Validasi ini tidak transaction based.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Property IsEdited() As Boolean Implements IInput.IsEdited
        Get
            Return _IsEdited
        End Get
        Set(ByVal value As Boolean)
            _IsEdited = value
        End Set
    End Property

    <Browsable(False)> _
    Public Function Form() As UForm Implements IInput.Form
        ' Returns Nothing when the input is not hosted in a UForm; every caller that shows or
        ' clears messages checks for this first.
        If TypeOf Me.TopLevelControl Is UForm Then
            Return DirectCast(Me.TopLevelControl, UForm)
        Else
            Return Nothing
        End If
    End Function

    Private Sub IClearable_Clear() Implements IClearable.Clear
        Me.Clear()
    End Sub

    ''' <summary>
    ''' Resets to the schema default and then validates in non-throwing mode, so handlers and
    ''' dependent inputs react as they would to a user change. While Locked, the Value assignment is
    ''' ignored but validation still runs.
    ''' </summary>
    Public Sub Clear(Optional ByVal trans As CTransaction = Nothing) Implements IValue.Clear
        If Me.Clearing Then
            Return
        End If

        Me.Clearing = True
        Try
            Me.Value = Me.DefaultValue
            Me.RaiseValidate()
        Finally
            Me.Clearing = False
        End Try
    End Sub

    Public Overloads Sub [Select]() Implements IInput.Select
        ' The container is selected only when the inner control can take focus.
        If InnerControl() IsNot Nothing AndAlso InnerControl().Focusable Then
            MyBase.Select()
        End If
    End Sub

    Private Sub UInputBase_Enter(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Enter
        If InnerControl() IsNot Nothing Then
            ' Focus that arrives on the container is passed on to the inner control, which is the
            ' part the user actually edits.
            Me.InnerControl.Control.Focus()
        End If
    End Sub

    Private Sub InnerControl_Enter(ByVal sender As Object, ByVal e As EventArgs) Handles _InnerControl_Control.Enter
        ' The focus highlight is applied only at run time, so the designer keeps the normal back
        ' color.
        If MFramework.RunTimeMode Then
            updateBackColor()
        End If
    End Sub

    Private Sub InnerControl_Leave(ByVal sender As Object, ByVal e As EventArgs) Handles _InnerControl_Control.Leave
        ' Leaving the inner control clears any validation message on the form and drops the focus
        ' color, because isActiveControl no longer matches this input.
        If Form() IsNot Nothing Then
            Form.ClearMessage()
        End If

        updateBackColor()
    End Sub

    Private Sub _InnerControl_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles _InnerControl_Control.KeyDown
        ' These handlers re-raise the inner control's key and mouse events as events of this
        ' container, so code attached to the input sees the user's input.
        Me.OnKeyDown(e)
    End Sub

    Private Sub _InnerControl_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs) Handles _InnerControl_Control.KeyPress
        Me.OnKeyPress(e)
    End Sub

    Private Sub _InnerControl_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles _InnerControl_Control.KeyUp
        Me.OnKeyUp(e)
    End Sub

    Private Sub _InnerControl_MouseClick(ByVal sender As Object, ByVal e As MouseEventArgs) Handles _InnerControl_Control.MouseClick
        Me.OnMouseClick(e)
    End Sub

    Private Sub _InnerControl_MouseDoubleClick(ByVal sender As Object, ByVal e As MouseEventArgs) Handles _InnerControl_Control.MouseDoubleClick
        Me.OnMouseDoubleClick(e)
    End Sub

    Private Sub _InnerControl_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles _InnerControl_Control.MouseDown
        Me.OnMouseDown(e)
    End Sub

    Private Sub _InnerControl_MouseEnter(ByVal sender As Object, ByVal e As EventArgs) Handles _InnerControl_Control.MouseEnter
        Me.OnMouseEnter(e)
    End Sub

    Private Sub _InnerControl_MouseHover(ByVal sender As Object, ByVal e As EventArgs) Handles _InnerControl_Control.MouseHover
        Me.OnMouseHover(e)
    End Sub

    Private Sub _InnerControl_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles _InnerControl_Control.MouseLeave
        Me.OnMouseLeave(e)
    End Sub

    Private Sub _InnerControl_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles _InnerControl_Control.MouseMove
        Me.OnMouseMove(e)
    End Sub

    Private Sub _InnerControl_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles _InnerControl_Control.MouseUp
        Me.OnMouseUp(e)
    End Sub

    Private Sub _InnerControl_MouseWheel(ByVal sender As Object, ByVal e As MouseEventArgs) Handles _InnerControl_Control.MouseWheel
        Me.OnMouseWheel(e)
    End Sub


    Protected Overridable Sub InnerControl_IsInputKey(ByVal sender As Object, ByVal key As System.Windows.Forms.Keys, ByRef value As Boolean) Handles _InnerControl.IsInputKey
        ' SearchRaiser may turn a key into an input key so that it reaches the inner control, and
        ' it receives the earlier decision in value.
        If Me.SearchRaiser IsNot Nothing Then value = Me.SearchRaiser.IsInputKey(key, Me, value)
    End Sub


    ''' <summary>
    ''' The search key wins over everything else, and only when the provider has search enabled.
    ''' Otherwise Enter (skipped for multi-line schemas) and Tab follow their behavior setting. The
    ''' Shift combinations compare the full key data and only support moving backwards; FUNCTION has
    ''' no Shift form.
    ''' </summary>
    Protected Overridable Sub innerControl_ProcessDialogKey(ByVal sender As Object, ByVal key As System.Windows.Forms.Keys, ByRef handled As Boolean) Handles _InnerControl.ProcessDialogKey
        'carikah

        If Provider.SearchEnable() AndAlso _
          Me.SearchRaiser IsNot Nothing AndAlso Me.SearchRaiser.ShouldRaise(key, Me) Then
            RaiseSearch()
            handled = True
            Exit Sub
        End If

        Select Case key
            Case System.Windows.Forms.Keys.Enter
                If Not Me.Schema.MultiLine Then
                    Select Case Me.EnterBehavior
                        Case MEnum.EKeyBehavior.NEXT_CONTROL
                            Me._FocusNext(True)
                            handled = True

                        Case MEnum.EKeyBehavior.FUNCTION
                            Me._FocusFunction()
                            handled = True

                        Case Else
                            'tidak lakukan apa-pun
                    End Select
                End If

            Case System.Windows.Forms.Keys.Tab
                Select Case Me.TabBehavior
                    Case MEnum.EKeyBehavior.NEXT_CONTROL
                        Me._FocusNext(True)
                        handled = True

                    Case MEnum.EKeyBehavior.FUNCTION
                        Me._FocusFunction()
                        handled = True

                    Case Else
                        'tidak lakukan apa-pun
                End Select

            Case (System.Windows.Forms.Keys.Enter Or System.Windows.Forms.Keys.Shift)
                If Not Me.Schema.MultiLine Then
                    Select Case Me.EnterBehavior
                        Case MEnum.EKeyBehavior.NEXT_CONTROL
                            Me._FocusNext(False)
                            handled = True

                        Case Else
                            'tidak lakukan apa-pun
                    End Select
                End If

            Case (System.Windows.Forms.Keys.Tab Or System.Windows.Forms.Keys.Shift)
                Select Case Me.TabBehavior
                    Case MEnum.EKeyBehavior.NEXT_CONTROL
                        Me._FocusNext(False)
                        handled = True

                    Case Else
                        'tidak lakukan apa-pun
                End Select

        End Select
    End Sub

    ''' <summary>
    ''' A FocusNext subscriber can take over navigation. Otherwise focus moves inside the top-level
    ''' control over tab stops only, into nested containers, wrapping at the end.
    ''' </summary>
    Protected Sub _FocusNext(ByVal forward As Boolean)
        Dim handled As Boolean = False
        RaiseEvent FocusNext(Me, forward, handled)

        If Not handled Then
            Me.TopLevelControl.SelectNextControl(Me, forward, True, True, True)
        End If
    End Sub

    ''' <summary>
    ''' A FocusFunction subscriber can handle the key. Otherwise the form's function control is
    ''' selected, through IFunctionControl.Select when it implements that interface.
    ''' </summary>
    Protected Function _FocusFunction() As Boolean
        Dim handled As Boolean = False
        RaiseEvent FocusFunction(Me, handled)

        If Not handled AndAlso Form() IsNot Nothing AndAlso Form.FunctionControl IsNot Nothing Then
            If TypeOf Form.FunctionControl Is IFunctionControl Then
                DirectCast(Form.FunctionControl, IFunctionControl).Select()
            Else
                Form.FunctionControl.Select()
            End If
        End If
    End Function

    Private Sub InnerControl_Changed(ByVal sender As Object) _
    Handles _InnerControl.ValueChanged
        ' The flags are set before ValueChanged is raised, so handlers already see the input as
        ' edited and changed, and IsChanged switches the fore color.
        Me.IsEdited = True

        Me.IsChanged = True

        RaiseEvent ValueChanged(Me)
    End Sub

    Private Sub InnerControl_Validating(ByVal sender As Object, ByVal e As CancelEventArgs) Handles _InnerControl.Validating
        ' While the form is closing, validation runs only if the closing is meant to validate, so
        ' an invalid field does not block the close. Otherwise a failed edited-validate cancels
        ' the event and focus stays on the input.
        If Me.Form Is Nothing OrElse Not Me.Form.IsFormClosing OrElse Me.Form.FormCloseCauseValidation Then
            e.Cancel = Not Me.RaiseEditedValidate
        End If
    End Sub

    Public Function Keys() As System.Collections.Generic.Dictionary(Of String, IValue) Implements IInput.Keys
        ' One entry that maps the relation's field name to this input; PresentationKeys returns
        ' the same dictionary.
        Dim result As New Dictionary(Of String, IValue)
        result.Add(Me.Schema.Relation.FieldName, Me)

        Return result
    End Function

    Public Function PresentationKeys() As System.Collections.Generic.Dictionary(Of String, IValue) Implements IInput.PresentationKeys
        Return Me.Keys
    End Function

    ''' <summary>
    ''' The style is reapplied at once only when the hosting UForm is already initialized; before
    ''' that the setter only stores the class.
    ''' </summary>
    Public Property StyleClass() As String
        Get
            Return _StyleClass
        End Get
        Set(ByVal value As String)
            _StyleClass = value

            If TypeOf (Me.TopLevelControl) Is UForm AndAlso DirectCast(Me.TopLevelControl, UForm).IsInitialized Then
                Me.ApplyStyle()
            End If
        End Set
    End Property

    ''' <summary>
    ''' The style entry is looked up from four keys: "all", "input", the provider's style class and
    ''' this input's StyleClass. Colors are read from it first, and then the inner control applies
    ''' the same entry.
    ''' </summary>
    Public Sub ApplyStyle() Implements IDynamicStyle.ApplyStyle
        If InnerControl() IsNot Nothing Then
            Dim E As Hashtable = Style.MStyle.GetEntry(New Object() {"all", "input", Provider.StyleClass, _
                                                                     Me.StyleClass})
            _applyStyle_aux(E)
            Me.InnerControl.ApplyStyle(E)
            Me.Size = Me.InnerControl.Control.Size
        End If
    End Sub

    ''' <summary>
    ''' Each color falls back to a fixed default when the entry has no setting for it.
    ''' Color.Transparent for focusbackcolor or changedforecolor turns that highlight off in the
    ''' update methods.
    ''' </summary>
    Private Sub _applyStyle_aux(ByVal entry As Hashtable)
        If Style.MStyle.HasSetting(entry, "focusbackcolor") Then
            _FocusBackColor = Style.MStyle.ToColor(CStr(entry("focusbackcolor")))
        Else
            _FocusBackColor = Color.LightCyan
        End If

        If Style.MStyle.HasSetting(entry, "changedforecolor") Then
            _ChangedForeColor = Style.MStyle.ToColor(CStr(entry("changedforecolor")))
        Else
            _ChangedForeColor = Color.Blue
        End If

        If Style.MStyle.HasSetting(entry, "forecolor") Then
            _ForeColor = Style.MStyle.ToColor(CStr(entry("forecolor")))
        Else
            _ForeColor = SystemColors.WindowText
        End If

        If Style.MStyle.HasSetting(entry, "backcolor") Then
            _BackColor = Style.MStyle.ToColor(CStr(entry("backcolor")))
        Else
            _BackColor = SystemColors.Window
        End If

        If Style.MStyle.HasSetting(entry, "disabledbackcolor") Then
            _DisabledBackColor = Style.MStyle.ToColor(CStr(entry("disabledbackcolor")))
        Else
            _DisabledBackColor = SystemColors.Control
        End If

        updateForeColor()
        updateBackColor()
    End Sub


    Private Sub updateForeColor()
        If InnerControl() IsNot Nothing Then
            ' The changed color shows only while IsChanged is True and it is not Transparent;
            ' otherwise the normal fore color is used.
            If IsChanged AndAlso Not _ChangedForeColor.Equals(Color.Transparent) Then
                InnerControl.Control.ForeColor = _ChangedForeColor
            Else
                InnerControl.Control.ForeColor = _ForeColor
            End If
        End If
    End Sub

    Private Sub updateBackColor()
        If InnerControl() IsNot Nothing Then
            ' Disabled wins over focus; the focus color is used only when this input is the active
            ' control and the focus color is not Transparent.
            If Not Me.Enabled Then
                InnerControl.Control.BackColor = _DisabledBackColor
            ElseIf isActiveControl() AndAlso Not _FocusBackColor.Equals(Color.Transparent) Then
                InnerControl.Control.BackColor = _FocusBackColor
            Else
                InnerControl.Control.BackColor = _BackColor
            End If
        End If
    End Sub

    ''' <summary>
    ''' Follows ActiveControl down through nested containers, starting at the top-level form. It
    ''' stops at any other UInputBase, because focus inside such an input belongs to that input, and
    ''' it stops at any non-container. Example: Form to UserControl to this input returns True.
    ''' </summary>
    Private Function isActiveControl() As Boolean
        'jika topcontrol sudah bukan form atau parent paling atas bukan form
        If TypeOf Me.TopLevelControl IsNot System.Windows.Forms.Form Then
            Return False
        End If

        Dim container As ContainerControl = Me.TopLevelControl

        Do
            If container.ActiveControl Is Me Then
                Return True
            End If

            If Not (TypeOf container.ActiveControl Is UInputBase) AndAlso TypeOf container.ActiveControl Is ContainerControl Then
                container = DirectCast(container.ActiveControl, ContainerControl)
            Else
                Exit Do
            End If
        Loop

        Return False
    End Function

    'trigger 

    Public _HasTrigger As Boolean = False
    ''' <summary>
    ''' Set by AddTrigger and never reset in this class.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Function HasTrigger() As Boolean Implements IInput.HasTrigger
        Return _HasTrigger
    End Function

    ''' <summary>
    ''' When a trigger input passes SmartValidating, this input rebuilds its select table and then
    ''' resets to its default value.
    ''' </summary>
    Private Sub _OnTriggerSmartValidating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        Me.Load()
        Me.Clear()
    End Sub

    ''' <summary>
    ''' Each call attaches another handler, so registering the same trigger twice reloads and clears
    ''' this input twice per trigger validation.
    ''' </summary>
    Public Sub AddTrigger(ByVal trigger As IInput) Implements IInput.AddTrigger
        _HasTrigger = True
        Me.ClearOnFormClear = False

        If TypeOf trigger Is UInputBase Then
            DirectCast(trigger, UInputBase).RaiseValidateOnFormClear = True
        End If

        AddHandler trigger.SmartValidating, AddressOf Me._OnTriggerSmartValidating
    End Sub

    ''' <summary>
    ''' A new block is made on every call; RaiseValidate wraps the handler stage in a Using block
    ''' with it.
    ''' </summary>
    Public Function LockBlock() As CLockBlock Implements IInput.LockBlock
        Return New CLockBlock(Me)
    End Function

    Public Property Locked() As Boolean Implements IInput.Locked
        Get
            Return _Locked
        End Get
        Set(ByVal value As Boolean)
            _Locked = value
        End Set
    End Property

    Private Sub _InnerControl_Fill(ByVal sender As Object) Handles _InnerControl.Fill
        ' When the inner control reports that it is filled, focus can move on by itself, as Enter
        ' would with NEXT_CONTROL.
        If Me.FocusNextOnFill Then
            Me._FocusNext(True)
        End If
    End Sub

    Private Sub UInputBase_EnabledChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Me.EnabledChanged
        ' Only a focusable inner control follows the container's Enabled state; the back color is
        ' switched to the disabled or normal color, and the control is redrawn.
        If InnerControl() IsNot Nothing AndAlso InnerControl().Focusable Then
            InnerControl.Control.Enabled = Me.Enabled
            updateBackColor()
            InnerControl.Control.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Subclasses can override the font used for measuring at design time.
    ''' </summary>
    Protected Overridable Function DesignerFont() As Font
        Return Style.MStyle.CONTROL_FONT
    End Function

    <DefaultValue(GetType(Decimal), "0")> _
    Public Property DesignFontSize() As Decimal
        Get
            Return _DesignFontSize
        End Get
        Set(ByVal value As Decimal)
            ' Design time only: 0 restores DesignerFont, and any other value keeps its family at
            ' that size. The input is then resized for the new font.
            _DesignFontSize = value

            If Not MFramework.RunTimeMode Then
                If Me.DesignFontSize = 0D Then
                    Me.Font = Me.DesignerFont
                Else
                    Me.Font = New Font(Me.DesignerFont.Name, CSng(Me.DesignFontSize))
                End If

                Me.UpdateSize()
            End If
        End Set
    End Property

    <DefaultValue(GetType(Decimal), "0")> _
    Public Property DesignControlHeight() As Decimal
        Get
            Return _DesignControlHeight
        End Get
        Set(ByVal value As Decimal)
            ' Design time only: the input is resized so that the padding and centering in
            ' UpdateSize take effect in the designer.
            _DesignControlHeight = value

            If Not MFramework.RunTimeMode Then
                Me.UpdateSize()
            End If
        End Set
    End Property

    ''' <summary>
    ''' These methods let other code raise this input's DML and data-row events; cancel is passed
    ''' ByRef to the DataRowLoading subscribers.
    ''' </summary>
    Public Sub RaiseDMLCreating(ByVal dml As CDBTableDML) Implements IInput.RaiseDMLCreating
        RaiseEvent DMLCreating(Me, dml)
    End Sub

    Public Sub RaiseDataRowLoading(ByVal row As System.Data.DataRow, ByRef cancel As Boolean) Implements IInput.RaiseDataRowLoading
        RaiseEvent DataRowLoading(Me, row, cancel)
    End Sub

    Public Sub RaiseDataRowLoaded(ByVal row As System.Data.DataRow) Implements IInput.RaiseDataRowLoaded
        RaiseEvent DataRowLoaded(Me, row)
    End Sub

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Property Exclude() As IExclude Implements IInput.Exclude
        Get
            ' An exclusion stays only while the value is the one it was set for. Example: set
            ' while Value is 5, then Value becomes 7, and the next read clears it and returns
            ' Nothing. If it was set while Value was Nothing, _lastVal is Nothing and it is never
            ' dropped this way.
            If _lastVal IsNot Nothing AndAlso Not _lastVal.Equals(Me.Value) Then
                Me.Exclude = Nothing
            End If

            Return Me._Exclude
        End Get
        Set(ByVal value As IExclude)
            If value IsNot Nothing Then
                Me._lastVal = Me.Value
            Else
                Me._lastVal = Nothing
            End If

            Me._Exclude = value
        End Set
    End Property

    ''' <summary>
    ''' Value captured when Exclude was last set; the Exclude getter compares it with the current
    ''' value.
    ''' </summary>
    Private _lastVal As Object

    Public Overridable Sub Obsolete() Implements IInput.Obsolete
        ' Dropping the exclusion is all this does here; subclasses may override it.
        Me.Exclude = Nothing
    End Sub

    Public Sub ExteriorClicked() Implements IInput.ExteriorClicked
        ' Forwarded only when an inner control exists.
        If Me.InnerControl IsNot Nothing Then
            Me.InnerControl.ExteriorClicked()
        End If
    End Sub

End Class
