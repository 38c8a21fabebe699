' CWrapperField is a CField that satisfies IInput and IClearable by handing most members to a
' CWrapperInput held in _Wrapper, so callers can treat the field as a full input. Events the
' wrapper raises are caught through the WithEvents field and raised again with this field as
' sender, so listeners subscribe to the field and never need the wrapper. The Wrapper property
' must be set before any forwarding member is used, because each of them dereferences it. Caption
' is the exception to plain forwarding: it lets the descriptor's provider override the wrapper.
' Value, IsNull and Clear all go through overloads that take a transaction, passing Nothing when
' none is given.
Imports System.Data.SqlClient
Imports System.Runtime.CompilerServices
Imports teltarix.table
Imports teltarix.table.UTable
Imports Newtonsoft.Json
Imports System.ComponentModel
Imports teltarix.errors

Public Class CWrapperField
    Inherits CField
    Implements IInput, IClearable

    ''' <summary>
    ''' These events are raised only from the wrapper handlers and Raise methods further down. Where
    ''' a handler parameter is ByRef, a subscriber that replaces the handler changes the reference
    ''' the wrapper receives back, because the forwarding sub passes its own ByRef parameter on.
    ''' </summary>
    Public Shadows Event SetUpKeyHandler(sender As Object, ByRef handler As CKeyHandler) Implements IInput.SetUpKeyHandler
    Public Shadows Event SetUpSearchHandler(sender As Object, ByRef handler As CSearchHandlerBase) Implements IInput.SetUpSearchHandler
    Public Shadows Event SetUpValidateHandler(sender As Object, ByRef handler As CValidateHandler) Implements IInput.SetUpValidateHandler
    Public Shadows Event StartValidating(sender As Object, e As IInput.CStartValidateEventArgs, blocks As List(Of IDisposable)) Implements IInput.StartValidating
    Public Shadows Event PrepareValidating(sender As Object, e As IInput.CStartValidateEventArgs, blocks As List(Of IDisposable)) Implements IInput.PrepareValidating
    Public Shadows Event SmartValidating(sender As Object, e As CancelEventArgs) Implements IInput.SmartValidating
    Public Shadows Event SmartValidated(sender As Object) Implements IInput.SmartValidated
    Public Shadows Event WrapperValidating(sender As Object, e As CancelEventArgs, throwException As Boolean) Implements IInput.WrapperValidating
    Public Shadows Event StartSearch(sender As Object, e As IInput.CStartSearchEventArgs, blocks As List(Of IDisposable)) Implements IInput.StartSearch
    Public Shadows Event Search(sender As Object) Implements IInput.Search
    Public Shadows Event WrapperSearch(sender As Object) Implements IInput.WrapperSearch
    Public Shadows Event DMLCreating(sender As Object, dml As CDBTableDML) Implements IInput.DMLCreating
    Public Shadows Event DataRowLoading(sender As Object, row As DataRow, ByRef cancel As Boolean) Implements IInput.DataRowLoading
    Public Shadows Event DataRowLoaded(sender As Object, row As DataRow) Implements IInput.DataRowLoaded

    ''' <summary>
    ''' Because the field is WithEvents, assigning a new wrapper through the Wrapper setter detaches
    ''' the Handles subs from the old object and attaches them to the new one. Only the object
    ''' stored here has its events forwarded.
    ''' </summary>
    Private WithEvents _Wrapper As CWrapperInput
    Overridable Property Wrapper As CWrapperInput
        Get
            Return _Wrapper
        End Get
        Set(value As CWrapperInput)
            _Wrapper = value
        End Set
    End Property

    Property Schema As CInputSchema Implements IInput.Schema
        Get
            Return Me.Wrapper.Schema
        End Get
        Set(value As CInputSchema)
            Me.Wrapper.Schema = value
        End Set
    End Property

    Function ValueType() As MEnum.EValueType Implements IInput.ValueType
        Return Me.Wrapper.ValueType
    End Function

    Overloads Function Caption() As String Implements IInput.Caption
        ' The implicit conversion requires Desc.Provider to be a CWrapperFieldProvider, so a
        ' provider of another type makes Caption throw.
        Dim prv As CWrapperFieldProvider = Desc.Provider
        ' Any non-Nothing SpecificCaption wins, including an empty string. Only Nothing falls back
        ' to the wrapper's caption.
        If prv.SpecificCaption IsNot Nothing Then
            Return prv.SpecificCaption
        Else
            Return Me.Wrapper.Caption()
        End If
    End Function

    Overloads Function DefaultValue() As Object Implements IInput.DefaultValue
        Return Me.Wrapper.DefaultValue()
    End Function

    Overloads Function ValidateHandler() As CValidateHandler Implements IInput.ValidateHandler
        Return Me.Wrapper.ValidateHandler()
    End Function

    Overloads Function KeyHandler() As CKeyHandler Implements IInput.KeyHandler
        Return Me.Wrapper.KeyHandler()
    End Function

    Overloads Function SearchHandler() As CSearchHandlerBase Implements IInput.SearchHandler
        Return Me.Wrapper.SearchHandler()
    End Function

    Property IsEdited As Boolean Implements IInput.IsEdited
        Get
            Return Me.Wrapper.IsEdited
        End Get
        Set(value As Boolean)
            Me.Wrapper.IsEdited = value
        End Set
    End Property

    Overloads Property IsChanged As Boolean Implements IInput.IsChanged
        Get
            Return Me.Wrapper.IsChanged
        End Get
        Set(value As Boolean)
            Me.Wrapper.IsChanged = value
        End Set
    End Property

    Function RaiseValidate(Optional throwException As Boolean = False, Optional startArgs As IInput.CStartValidateEventArgs = Nothing) As Boolean Implements IInput.RaiseValidate
        Return Me.Wrapper.RaiseValidate(throwException, startArgs)
    End Function

    Property LastLoadedRow As DataRow Implements IInput.LastLoadedRow
        Get
            Return Me.Wrapper.LastLoadedRow
        End Get
        Set(value As DataRow)
            Me.Wrapper.LastLoadedRow = value
        End Set
    End Property

    Sub RaiseSearch(Optional startArg As IInput.CStartSearchEventArgs = Nothing) Implements IInput.RaiseSearch
        Me.Wrapper.RaiseSearch(startArg)
    End Sub

    ''' <summary>
    ''' The parameterless Value routes through Value(Nothing). A subclass that overrides only the
    ''' transaction overload therefore changes both forms.
    ''' </summary>
    Overrides Property Value As Object
        Get
            Return Me.Value(Nothing)
        End Get
        Set(value As Object)
            Me.Value(Nothing) = value
        End Set
    End Property

    ''' <summary>
    ''' The transaction is handed to the wrapper unchanged. Nothing means no transaction, as passed
    ''' by the parameterless overload above.
    ''' </summary>
    Overloads Overridable Property Value(Optional trans As CTransaction = Nothing) As Object Implements IValue.Value
        Get
            Return Me.Wrapper.Value(trans)
        End Get
        Set(val As Object)
            Me.Wrapper.Value(trans) = val
        End Set
    End Property

    Public Function IsNull(Optional trans As CTransaction = Nothing) As Boolean Implements IValue.IsNull
        Return Me.Wrapper.IsNull(trans)
    End Function

    ''' <summary>
    ''' The public Clear, the explicit IClearable.Clear and IValue.Clear all end in Clear(trans).
    ''' Clearing through any interface therefore reaches the wrapper the same way.
    ''' </summary>
    Public Overrides Overloads Sub Clear()
        Me.Clear(Nothing)
    End Sub

    Private Sub IClearable_Clear() Implements IClearable.Clear
        Me.Clear(Nothing)
    End Sub
    Public Overloads Sub Clear(Optional trans As CTransaction = Nothing) Implements IValue.Clear
        Me.Wrapper.Clear(trans)
    End Sub

    Public Function Form() As UForm Implements IInput.Form
        Return Me.Wrapper.Form()
    End Function

    Public Sub [Select]() Implements IInput.Select
        Me.Wrapper.Select()
    End Sub

    Public Function Keys() As Dictionary(Of String, IValue) Implements IInput.Keys
        Return Me.Wrapper.Keys()
    End Function

    Public Function PresentationKeys() As Dictionary(Of String, IValue) Implements IInput.PresentationKeys
        Return Me.Wrapper.PresentationKeys()
    End Function

    Sub AddTrigger(trigger As IInput) Implements IInput.AddTrigger
        Me.Wrapper.AddTrigger(trigger)
    End Sub

    Function HasTrigger() As Boolean Implements IInput.HasTrigger
        Return Me.Wrapper.HasTrigger()
    End Function

    ''' <summary>
    ''' Each handler below repeats the wrapper's event with Me as sender and passes the other
    ''' arguments through untouched.
    ''' </summary>
    Private Sub Wrapper_SetUpValidateHandler(sender As Object, ByRef handler As CValidateHandler) Handles _Wrapper.SetUpValidateHandler
        RaiseEvent SetUpValidateHandler(Me, handler)
    End Sub

    Private Sub Wrapper_SetUpKeyHandler(sender As Object, ByRef handler As CKeyHandler) Handles _Wrapper.SetUpKeyHandler
        RaiseEvent SetUpKeyHandler(Me, handler)
    End Sub

    Private Sub Wrapper_SetUpSearchHandler(sender As Object, ByRef handler As CSearchHandlerBase) Handles _Wrapper.SetUpSearchHandler
        RaiseEvent SetUpSearchHandler(Me, handler)
    End Sub

    Private Sub Wrapper_StartValidating(sender As Object, e As IInput.CStartValidateEventArgs, blocks As List(Of IDisposable)) Handles _Wrapper.StartValidating
        RaiseEvent StartValidating(Me, e, blocks)
    End Sub

    Private Sub Wrapper_PrepareValidating(sender As Object, e As IInput.CStartValidateEventArgs, blocks As List(Of IDisposable)) Handles _Wrapper.PrepareValidating
        RaiseEvent PrepareValidating(Me, e, blocks)
    End Sub

    Private Sub Wrapper_SmartValidating(sender As Object, e As CancelEventArgs) Handles _Wrapper.SmartValidating
        RaiseEvent SmartValidating(Me, e)
    End Sub

    Private Sub Wrapper_SmartValidated(sender As Object) Handles _Wrapper.SmartValidated
        RaiseEvent SmartValidated(Me)
    End Sub

    ''' <summary>
    ''' This sub handles the wrapper's WrapperValidating event, despite its name. It forwards the
    ''' throwException flag so subscribers can tell whether failure should throw.
    ''' </summary>
    Private Sub Wrapper_WrapperSmartValidating(sender As Object, e As CancelEventArgs, throwException As Boolean) Handles _Wrapper.WrapperValidating
        RaiseEvent WrapperValidating(Me, e, throwException)
    End Sub

    Private Sub Wrapper_StartSearch(sender As Object, e As IInput.CStartSearchEventArgs, blocks As List(Of IDisposable)) Handles _Wrapper.StartSearch
        RaiseEvent StartSearch(Me, e, blocks)
    End Sub

    Private Sub Wrapper_Search(sender As Object) Handles _Wrapper.Search
        RaiseEvent Search(Me)
    End Sub

    Private Sub Wrapper_WrapperSearch(sender As Object) Handles _Wrapper.WrapperSearch
        RaiseEvent WrapperSearch(Me)
    End Sub

    ''' <summary>
    ''' The dml object is passed through as is, so subscribers act on the same DML instance the
    ''' wrapper raised.
    ''' </summary>
    Private Sub Wrapper_DMLCreating(sender As Object, dml As CDBTableDML) Handles _Wrapper.DMLCreating
        RaiseEvent DMLCreating(Me, dml)
    End Sub

    ''' <summary>
    ''' cancel is ByRef all the way through. A subscriber on this field that sets it to True is seen
    ''' by the wrapper after its own RaiseEvent returns.
    ''' </summary>
    Private Sub Wrapper_DataRowLoading(sender As Object, row As DataRow, ByRef cancel As Boolean) Handles _Wrapper.DataRowLoading
        RaiseEvent DataRowLoading(Me, row, cancel)
    End Sub

    Private Sub Wrapper_DataRowLoaded(sender As Object, row As DataRow) Handles _Wrapper.DataRowLoaded
        RaiseEvent DataRowLoaded(Me, row)
    End Sub

    ''' <summary>
    ''' The lock block is built around the wrapper rather than Me, because Locked and the other
    ''' state live on the wrapper.
    ''' </summary>
    Function LockBlock() As CLockBlock Implements IInput.LockBlock
        Return New CLockBlock(Me.Wrapper)
    End Function

    ''' <summary>
    ''' Locked is read from and written to the wrapper. A lock set here is the same one the wrapper
    ''' sees.
    ''' </summary>
    Property Locked As Boolean Implements IInput.Locked
        Get
            Return Me.Wrapper.Locked
        End Get
        Set(value As Boolean)
            Me.Wrapper.Locked = value
        End Set
    End Property

    ''' <summary>
    ''' This raises the field's own event directly and does not go through the wrapper. Code
    ''' listening on the wrapper is not notified by this call, only subscribers on this field.
    ''' </summary>
    Sub RaiseDataRowLoading(row As DataRow, ByRef cancel As Boolean) Implements IInput.RaiseDataRowLoading
        RaiseEvent DataRowLoading(Me, row, cancel)
    End Sub

    Sub RaiseDataRowLoaded(row As DataRow) Implements IInput.RaiseDataRowLoaded
        RaiseEvent DataRowLoaded(Me, row)
    End Sub

    ''' <summary>
    ''' Like RaiseDataRowLoading, this raises only the field's own DMLCreating event, with the
    ''' caller's dml.
    ''' </summary>
    Sub RaiseDMLCreating(dml As CDBTableDML) Implements IInput.RaiseDMLCreating
        RaiseEvent DMLCreating(Me, dml)
    End Sub

    ''' <summary>
    ''' Exclude is stored on the wrapper, so setting it here or on the wrapper has the same effect.
    ''' </summary>
    Property Exclude As IExclude Implements IInput.Exclude
        Get
            Return Me.Wrapper.Exclude
        End Get
        Set(value As IExclude)
            Me.Wrapper.Exclude = value
        End Set
    End Property

    Sub ExteriorClicked() Implements IInput.ExteriorClicked
        Me.Wrapper.ExteriorClicked()
    End Sub

    ''' <summary>
    ''' Obsolete only sets Exclude to Nothing, which goes through the property into the wrapper. It
    ''' is Overridable, so subclasses can add further steps.
    ''' </summary>
    Overridable Sub Obsolete() Implements IInput.Obsolete
        Me.Exclude = Nothing
    End Sub

End Class
