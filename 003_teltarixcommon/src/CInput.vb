' CInput holds one value described by a CInputSchema and runs validation and search pipelines by
' raising events and calling handlers that factories on the schema's Relation supply. Assigned
' values are normalised through CValue.Regularize and the relation, and assignments are dropped
' while Locked is set. RaiseValidate holds that lock through a CLockBlock while key, validate,
' smart and wrapper steps run. Clear resets to the default and revalidates, guarded against
' re-entry. CLockBlock saves the Locked flag, sets it, and restores the saved value on disposal.
Imports System.ComponentModel


Public Class CInput
    Implements IInput, IClearable

    Public Event StartValidating As IInput.StartValidatingEventHandler Implements IInput.StartValidating
    Public Event PrepareValidating As IInput.PrepareValidatingEventHandler Implements IInput.PrepareValidating

    Public Event SmartValidating As IInput.SmartValidatingEventHandler Implements IInput.SmartValidating
    Public Event SmartValidated As IInput.SmartValidatedEventHandler Implements IInput.SmartValidated

    ''' <summary>
    ''' ワーパーによるバリデーション
    ''' </summary>
    ''' <param name="sender">本インスタンス</param>
    ''' <param name="e">バリデーション対象内容</param>
    ''' <param name="throwException">例外が発生した場合、スローするかどうか</param>
    ''' <remarks>ワーパーによるバリデート成否はe.Cancelで判断</remarks>
    Public Event WrapperValidating As IInput.WrapperValidatingEventHandler Implements IInput.WrapperValidating

    Public Event StartSearch As IInput.StartSearchEventHandler Implements IInput.StartSearch
    Public Event Search As IInput.SearchEventHandler Implements IInput.Search
    Public Event WrapperSearch As IInput.WrapperSearchEventHandler Implements IInput.WrapperSearch

    Public Event SetUpKeyHandler As IInput.SetUpKeyHandlerEventHandler Implements IInput.SetUpKeyHandler
    Public Event SetUpSearchHandler As IInput.SetUpSearchHandlerEventHandler Implements IInput.SetUpSearchHandler
    Public Event SetUpValidateHandler As IInput.SetUpValidateHandlerEventHandler Implements IInput.SetUpValidateHandler

    Public Event DMLCreating As IInput.DMLCreatingEventHandler Implements IInput.DMLCreating
    Public Event DataRowLoading As IInput.DataRowLoadingEventHandler Implements IInput.DataRowLoading
    Public Event DataRowLoaded As IInput.DataRowLoadedEventHandler Implements IInput.DataRowLoaded


    ''' <summary>
    ''' Re-entry guard for Clear; set only for the duration of safeClear.
    ''' </summary>
    Public Clearing As Boolean = False
    ''' <summary>
    ''' Select forwards to this input; with Nothing, Select does nothing.
    ''' </summary>
    Public SelectTarget As IInput = Nothing

    Public Sub New()
        ' Without a schema the Dummy schema is used, so Schema.Relation can be read from the
        ' start.
        Me.New(SCM.MSCM.Dummy)
    End Sub

    Public Sub New(ByVal schema As CInputSchema)
        Me.Schema = schema
    End Sub

    Private _Schema As CInputSchema

    Public Property Schema As CInputSchema Implements IInput.Schema
        Get
            Return _Schema
        End Get
        Set(ByVal value As CInputSchema)
            _Schema = value
        End Set
    End Property

    ''' <summary>
    ''' The factory is asked again on every call and nothing is cached; subscribers of
    ''' SetUpValidateHandler see the result, which may be Nothing, before it is returned.
    ''' </summary>
    Public Function ValidateHandler() As CValidateHandler Implements IInput.ValidateHandler
        Dim result As CValidateHandler = Nothing
        With Schema.Relation
            If .ValidateHandlerFactory IsNot Nothing Then
                result = .ValidateHandlerFactory.GetHandler(Me)
            End If
        End With
        RaiseEvent SetUpValidateHandler(Me, result)
        Return result
    End Function

    Public Function KeyHandler() As CKeyHandler Implements IInput.KeyHandler
        Dim result As CKeyHandler = Nothing
        With Schema.Relation
            If .KeyHandlerFactory IsNot Nothing Then
                result = .KeyHandlerFactory.GetHandler(Me)
            End If
        End With
        RaiseEvent SetUpKeyHandler(Me, result)
        Return result
    End Function

    Public Function SearchHandler() As CSearchHandlerBase Implements IInput.SearchHandler
        Dim result As CSearchHandlerBase = Nothing
        With Schema.Relation
            If .SearchHandlerFactory IsNot Nothing Then
                result = .SearchHandlerFactory.GetHandler(Me)
            End If
        End With
        RaiseEvent SetUpSearchHandler(Me, result)
        Return result
    End Function

    Public Overridable Function [ValueType]() As MEnum.EValueType Implements IValue.ValueType
        Return Schema.Relation.ValueType
    End Function

    Private _Value As Object
    ''' <summary>
    ''' In the setter an assignment is silently ignored when Locked is set or when the relation
    ''' rejects the regularised value, so the previous value stays.
    ''' </summary>
    Public Overridable Property Value(Optional ByVal trans As CTransaction = Nothing) As Object Implements IValue.Value
        Get
            Return _Value
        End Get
        Set(ByVal value As Object)
            If Locked Then
                Exit Property
            End If
            Dim workVal As Object = CValue.Regularize(value, Me.ValueType)
            If Not Schema.Relation.IsValid(workVal) Then
                Exit Property
            End If
            _Value = Schema.Relation.Regularize(workVal)
        End Set
    End Property

    Public Overridable Function DefaultValue() As Object Implements IValue.DefaultValue
        Return CValue.Regularize(Schema.Relation.DefaultValue, Me.ValueType)
    End Function

    Public Overridable Function Caption() As String Implements IInput.Caption
        Return Schema.Caption
    End Function

    ''' <summary>
    ''' The base class reports no changes and discards assignments; subclasses that track edits
    ''' override this.
    ''' </summary>
    Public Overridable Property IsChanged As Boolean Implements IInput.IsChanged
        Get
            Return False
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    Public Overridable Property IsEdited As Boolean Implements IInput.IsEdited
        Get
            Return False
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    Public Overridable Function Form() As UForm Implements IInput.Form
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns True when validation passes or is skipped. StartValidating or PrepareValidating
    ''' setting Cancel skips it, and so does an input that is already Locked, which makes a nested
    ''' call made during validation return True without running again.
    ''' </summary>
    Public Function RaiseValidate(Optional ByVal throwException As Boolean = False _
                                  , Optional ByVal startArgs As IInput.CStartValidateEventArgs = Nothing _
                                  ) As Boolean Implements IInput.RaiseValidate
        ' Cleared first so a row from an earlier run is not kept when the key handler is skipped
        ' or absent.
        LastLoadedRow = Nothing
        Dim disposables As New List(Of IDisposable)
        Try
            Dim args As IInput.CStartValidateEventArgs = If(startArgs, New IInput.CStartValidateEventArgs(False))
            ' Subscribers may add IDisposable objects to disposables; the Finally block disposes
            ' them on every exit path, early returns included.
            RaiseEvent StartValidating(Me, args, disposables)
            RaiseEvent PrepareValidating(Me, args, disposables)
            If args.Cancel Then
                Return True
            End If

            If Locked Then
                Return True
            End If

            ' Value assignments made by handlers inside this block are ignored because the input
            ' is locked.
            Using LockBlock()
                Dim validateArgs As New CancelEventArgs
                ' The key handler runs outside the inner Try, so a CValidateException from it is
                ' not turned into a message and reaches the caller.
                If Not args.KeyHandlerCancel Then
                    Dim currentKeyHandler As CKeyHandler = KeyHandler()
                    If currentKeyHandler IsNot Nothing Then
                        LastLoadedRow = currentKeyHandler.Validating(Me, validateArgs)
                    End If
                End If

                Try

                    If Not args.ValidateHandlerCancel Then
                        Dim currentValidateHandler As CValidateHandler = ValidateHandler()
                        If currentValidateHandler IsNot Nothing Then
                            currentValidateHandler.Validating(Me, validateArgs)
                        End If
                    End If

                    If Not args.SmartValidateCancel Then
                        RaiseEvent SmartValidating(Me, validateArgs)
                    End If
                Catch ex As CValidateException
                    validateArgs.Cancel = True
                    If throwException Then
                        Throw ex
                    End If
                    Me.Form.ShowMessage(ex.MessageId, ex.MessageParam)
                End Try

                ' The wrapper runs only if nothing has cancelled yet and reports its own failure
                ' through validateArgs.Cancel.
                If Not validateArgs.Cancel AndAlso Not args.WrapperValidateCancel Then
                    RaiseEvent WrapperValidating(Me, validateArgs, throwException)
                End If
                If Not validateArgs.Cancel Then
                    RaiseEvent SmartValidated(Me)
                End If
                Return Not validateArgs.Cancel
            End Using
        Catch ex As CRestoreValueException
            Value() = ex.Value
            If ex.RaiseValidate Then
                Return RaiseValidate(throwException)
            End If
            Return True
        Finally
            ' Reverse order, so objects added later are disposed before those added earlier.
            For i As Integer = disposables.Count - 1 To 0 Step -1
                disposables(i).Dispose()
            Next
        End Try
    End Function

    Private _LastLoadedRow As DataRow = Nothing
    Public Property LastLoadedRow As DataRow Implements IInput.LastLoadedRow
        Get
            Return _LastLoadedRow
        End Get
        Set(ByVal value As DataRow)
            _LastLoadedRow = value
        End Set
    End Property

    ''' <summary>
    ''' Same event pattern as RaiseValidate but without a lock: StartSearch can cancel everything,
    ''' or skip the handler, Search or WrapperSearch steps one by one.
    ''' </summary>
    Public Sub RaiseSearch(Optional ByVal startArgs As IInput.CStartSearchEventArgs = Nothing) Implements IInput.RaiseSearch
        Dim disposables As New List(Of IDisposable)
        Try
            Dim args As IInput.CStartSearchEventArgs = If(startArgs, New IInput.CStartSearchEventArgs)
            RaiseEvent StartSearch(Me, args, disposables)
            If args.Cancel Then
                Exit Sub
            End If

            If Not args.SearchHandlerCancel Then
                Dim handler As CSearchHandlerBase = SearchHandler()
                If handler IsNot Nothing Then
                    handler.Search(Me)
                End If
            End If

            If Not args.SearchCancel Then
                RaiseEvent Search(Me)
            End If

            If Not args.WrapperSearchCancel Then
                RaiseEvent WrapperSearch(Me)
            End If
        Finally
            For i As Integer = disposables.Count - 1 To 0 Step -1
                disposables(i).Dispose()
            Next
        End Try
    End Sub

    Public Overridable Sub [Select]() Implements IInput.Select
        If SelectTarget IsNot Nothing Then
            SelectTarget.Select()
        End If
    End Sub

    ''' <summary>
    ''' A Clear that arrives while this input is already clearing, for example from its own
    ''' revalidation, returns at once; Finally resets the flag even if safeClear throws.
    ''' </summary>
    Public Sub Clear(Optional ByVal trans As CTransaction = Nothing) Implements IValue.Clear
        If Clearing Then
            Exit Sub
        End If
        Try
            Clearing = True
            safeClear(trans)
        Finally
            Clearing = False
        End Try
    End Sub

    ''' <summary>
    ''' IClearable callers get a Clear with no transaction.
    ''' </summary>
    Private Sub IClearable_Clear() Implements IClearable.Clear
        Me.Clear()
    End Sub

    ''' <summary>
    ''' Subclasses override this to change what clearing does. If the input is Locked, the default
    ''' value is ignored and RaiseValidate returns at once.
    ''' </summary>
    Protected Overridable Sub safeClear(ByVal trans As CTransaction)
        Me.Value(trans) = Me.DefaultValue()
        RaiseValidate()
    End Sub

    Public Overridable Function IsNull(Optional ByVal trans As CTransaction = Nothing) As Boolean Implements IValue.IsNull
        Return Value(trans) Is Nothing
    End Function

    ''' <summary>
    ''' Any input passed to AddTrigger clears this one when it starts smart validation. For example,
    ''' after B.AddTrigger(A), each smart validation of A resets B to its default and revalidates B.
    ''' </summary>
    Private Sub _OnTriggerSmartValidating(sender As Object, e As CancelEventArgs)
        Me.Clear()
    End Sub

    ''' <summary>
    ''' Set by the first AddTrigger and never reset. Adding the same trigger twice attaches two
    ''' handlers, so B is cleared twice.
    ''' </summary>
    Public _HasTrigger As Boolean = False

    Public Sub AddTrigger(ByVal trigger As IInput) Implements IInput.AddTrigger
        _HasTrigger = True
        AddHandler trigger.SmartValidating, AddressOf _OnTriggerSmartValidating
    End Sub

    Public Function HasTrigger() As Boolean Implements IInput.HasTrigger
        Return _HasTrigger
    End Function

    Dim _Locked As Boolean = False
    ''' <summary>
    ''' Meant for a Using block; disposing the returned object restores the previous Locked state.
    ''' </summary>
    Public Function LockBlock() As CLockBlock Implements IInput.LockBlock
        Return New CLockBlock(Me)
    End Function

    Public Property Locked As Boolean Implements IInput.Locked
        Get
            Return _Locked
        End Get
        Set(ByVal value As Boolean)
            _Locked = value
        End Set
    End Property


    ''' <summary>
    ''' A single entry maps the relation's FieldName to this input.
    ''' </summary>
    Public Overridable Function Keys() As Dictionary(Of String, IValue) Implements IInput.Keys
        Return New Dictionary(Of String, IValue) From {{Schema.Relation.FieldName, Me}}
    End Function

    ''' <summary>
    ''' Same as Keys unless a subclass overrides it.
    ''' </summary>
    Public Overridable Function PresentationKeys() As Dictionary(Of String, IValue) Implements IInput.PresentationKeys
        Return Keys()
    End Function

    Public Sub RaiseDMLCreating(ByVal dml As CDBTableDML) Implements IInput.RaiseDMLCreating
        RaiseEvent DMLCreating(Me, dml)
    End Sub

    Public Sub RaiseDataRowLoading(ByVal row As DataRow, ByRef cancel As Boolean) Implements IInput.RaiseDataRowLoading
        RaiseEvent DataRowLoading(Me, row, cancel)
    End Sub

    Public Sub RaiseDataRowLoaded(ByVal row As DataRow) Implements IInput.RaiseDataRowLoaded
        RaiseEvent DataRowLoaded(Me, row)
    End Sub

    Private _Exclude As CExcludeBase = Nothing
    ''' <summary>
    ''' The getter drops a stale exclusion. If Exclude was set while lastVal was "A" and lastVal is
    ''' now "B", the setter is called with Nothing and Nothing is returned. If the recorded value
    ''' was Nothing, no check is made.
    ''' </summary>
    Public Property Exclude As IExclude Implements IInput.Exclude
        Get
            If _lastVal IsNot Nothing Then
                If _lastVal.Equals(lastVal()) Then

                Else
                    Me.Exclude = Nothing
                End If
            End If
            Return _Exclude
        End Get
        Set(ByVal value As IExclude)
            ' Records the value the exclusion belongs to; clearing the exclusion also clears the
            ' record.
            If value IsNot Nothing Then
                _lastVal = lastVal()
            Else
                _lastVal = Nothing
            End If
            _Exclude = value
        End Set
    End Property

    ''' <summary>
    ''' Snapshot of lastVal taken when Exclude was last set to a non-Nothing value.
    ''' </summary>
    Private _lastVal As Object

    ''' <summary>
    ''' Subclasses override this to choose which value an exclusion is tied to; the base uses Value.
    ''' </summary>
    Protected Overridable Function lastVal() As Object
        Return Me.Value()
    End Function

    ''' <summary>
    ''' No-op in the base class.
    ''' </summary>
    Public Sub ExteriorClicked() Implements IInput.ExteriorClicked
    End Sub

    ''' <summary>
    ''' Discards any exclusion, together with its recorded value.
    ''' </summary>
    Public Overridable Sub Obsolete() Implements IInput.Obsolete
        Exclude = Nothing
    End Sub

End Class

''' <summary>
''' Saving the earlier flag makes nesting work: an inner block restores True, and only the outermost
''' block unlocks the input.
''' </summary>
Public Class CLockBlock
    Implements IDisposable
    Private input As IInput
    Private locked_bak As Boolean
    Public Sub New(ByVal input As IInput)
        Me.input = input
        Me.locked_bak = Me.input.Locked
        Me.input.Locked = True
    End Sub

    Private disposedValue As Boolean = False        ' 重複する呼び出しを検出するには

    ' Dispose メソッドは Disposable パターンで呼ぶのに必要です。
    ' このコードを変更しないでください。クリーンアップ コードを上の Dispose(ByVal disposing As Boolean) に記述します。
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ' このコードは、Disposable パターンを正しく実装するために Visual Basic によって追加されたものです。
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Only the first Dispose restores the flag, so a second call cannot overwrite a later
        ' change to Locked.
        If Not Me.disposedValue Then
            input.Locked = locked_bak
        End If
        Me.disposedValue = True
    End Sub

End Class
