' Supplies shared behavior for input fields in a table. A schema yields a provider, built by a
' factory the subclass supplies, and the provider's cached field setting. Field creation,
' initialization, editors, sizing, clipboard and value drawing are handed to that provider. Looks
' switches between a normal focusable field and a caption-style field drawn with caption colors
' and borders. Undo records keep both the value and the IsChanged flag. A nested handler on each
' editor sends fill and key events to FocusNextOnFill and the search raiser.
#Region "Option Define"

Option Explicit On

#End Region 'Option Define

#Region "Imports"

Imports teltarix.table
Imports teltarix.table.UTable

#End Region 'Imports

#Region "Interface"

Public MustInherit Class CInputFieldProviderBase
    Inherits CFieldProvider

#Region "Member"

    ''' <summary>
    ''' Filled by Load from the relation's SelectTableBuilder, then passed to each editor and to
    ''' size calculation; Nothing when the relation has no builder.
    ''' </summary>
    Public SelectTable As DataTable
    ''' <summary>
    ''' These defaults are copied from the framework settings when the instance is created, so
    ''' changing them afterwards affects only this provider.
    ''' </summary>
    Public CannotLeaveOnError As Boolean = FrameworkSettings.MFrameworkSettings.CannotLeaveOnError
    Public CannotLeaveOnControlError As Boolean = FrameworkSettings.MFrameworkSettings.CannotLeaveOnControlError
    Public FocusNextOnFill As Boolean = FrameworkSettings.MFrameworkSettings.FocusNextOnFill
    Public SearchRaiser As ISearchRaiser = FrameworkSettings.MFrameworkSettings.SearchRaiser
    Public MultiLineEditDialog As Boolean = FrameworkSettings.MFrameworkSettings.MultiLineEditDialog
    Public Looks As ELooks = ELooks.NORMAL
    Public SelectTarget As Object = Nothing
    Public Renderer As IInputFieldRenderer = Nothing
    Private _Schema As CInputSchema = Nothing
    Private _Provider As IInputProvider = Nothing
    Private _Setting As CSetting = Nothing

#End Region 'Member

    ''' <summary>
    ''' Assigning Schema here already calls the overridden GetProviderFactory before any subclass
    ''' constructor body has run, so an override must not depend on subclass fields set there.
    ''' </summary>
    Public Sub New(ByVal schema As CInputSchema)
        Me.Schema = schema
    End Sub

#Region "Property"

    Public Enum ELooks
        NORMAL
        CAPTION
    End Enum

    ''' <summary>
    ''' The setter reads the caption and rebuilds the provider and setting, so the value must not be
    ''' Nothing.
    ''' </summary>
    Public Property Schema() As CInputSchema
        Get
            Return Me._Schema
        End Get
        Set(ByVal value As CInputSchema)
            Me._Schema = value
            Me.Caption = Me._Schema.Caption

            Me.UpdateSchema()
        End Set
    End Property

    Public Sub UpdateSchema(Optional ByVal useDefaultControlType As Boolean = False)
        Me.UpdateSchema(Me.GetProviderFactory(), useDefaultControlType)
    End Sub
    ''' <summary>
    ''' Chooses the relation's DefaultControlType instead of its ActualControlType when asked. It
    ''' then refreshes the cached setting so Setting() always matches the provider just built.
    ''' </summary>
    Public Sub UpdateSchema(providerFactory As IInputProviderFactory, Optional ByVal useDefaultControlType As Boolean = False)
        If useDefaultControlType Then
            Me._Provider = providerFactory.Get(Me.Schema, Me.Schema.Relation.DefaultControlType, False)
        Else
            Me._Provider = providerFactory.Get(Me.Schema, Me.Schema.Relation.ActualControlType, False)
        End If

        Me.UpdateProvider()
    End Sub
    ''' <summary>
    ''' Requires a provider to exist; call again whenever the provider's field setting may have
    ''' changed.
    ''' </summary>
    Public Sub UpdateProvider()
        Me._Setting = Me.Provider.GetFieldSetting
    End Sub

    Public Function Provider() As IInputProvider
        Return Me._Provider
    End Function
    Public MustOverride Function GetProviderFactory() As IInputProviderFactory 'IInputProviderFactory

    Public Overrides Function Setting() As CSetting
        Return Me._Setting
    End Function

#End Region 'Property

#Region "Data Load"

    ''' <summary>
    ''' Must run before editors are initialized or sizes measured, since both read SelectTable; a
    ''' relation without a builder clears any earlier table.
    ''' </summary>
    Public Overridable Sub Load()
        With Me.Schema.Relation
            If .SelectTableBuilder IsNot Nothing Then
                Me.SelectTable = .SelectTableBuilder.CreateSelectTable(.Self())
            Else
                Me.SelectTable = Nothing
            End If
        End With
    End Sub

#End Region 'Data Load

#Region "Override Function"

    ''' <summary>
    ''' The mouse handler is attached to every field so that caption-look clicks can be redirected;
    ''' toggle providers also get SetToggle.
    ''' </summary>
    Public Overrides Function CreateField() As CField
        Dim field As CField = Me.Provider.CreateField
        AddHandler field.MouseDown, AddressOf Me.field_MouseDown

        If Me.Provider.Toggle Then Me.SetToggle(field)
        Return field
    End Function

    ''' <summary>
    ''' In CAPTION look only, a click on a field inside the table's main content moves focus to the
    ''' record's default field. If the table allows range selection, it also selects that whole
    ''' record. RenderBlock groups these changes into one redraw, and fields in other top-level
    ''' contents are ignored.
    ''' </summary>
    Public Sub field_MouseDown(ByVal field As CField, ByVal [location] As Point, ByVal e As MouseEventArgs)
        If Me.Looks.Equals(ELooks.CAPTION) Then
            Using field.Table.RenderBlock
                With field.Table
                    Dim content = field.TopLevelContent()
                    If content Is .Content Then
                        Dim defaultField As CField = field.Record.DefaultField()
                        If defaultField IsNot Nothing Then
                            .FocusField = defaultField
                            If field.Table.Setting.UserRangeSelectable Then .SelectRange = .CreateRange(field.Record)
                        End If
                    End If
                End With
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Input events are hooked first and the IInput default value is assigned before the provider
    ''' runs, so the provider's InitField sees the default value.
    ''' </summary>
    Public Overrides Sub FieldInitialize(ByVal field As CField)
        CType(field.Table, UInputTableBase).addInputEventHandlers(field)
        With CType(field, IInput)
            CType(field, IValue).Value() = .DefaultValue
        End With

        Me.Provider.InitField(field)
    End Sub

    ''' <summary>
    ''' Marks the field changed and edited before setting the value, so validation sees a user edit.
    ''' If validation rejects the value, only IsChanged is restored. Example: an unchanged field
    ''' given an invalid value ends with IsChanged False but IsEdited True.
    ''' </summary>
    Public Overrides Sub ToggleValue(ByVal field As CField, ByVal value As Object)
        With CType(field, CInputField)
            Dim tmp As Boolean = .IsChanged

            .IsChanged = True
            .IsEdited = True
            If Not field.SetValueIfValidated(value) Then .IsChanged = tmp
        End With
    End Sub

    Public Overrides Function CreateEditor() As IEditor
        Return Me.Provider.GetEditor
    End Function

    ''' <summary>
    ''' The editor is loaded with provider and choices, the field then pushes its state into it, and
    ''' only the newest editor's handler is kept, replacing any earlier one.
    ''' </summary>
    Public Overrides Sub EditorInitialize(ByVal field As CField, ByVal editor As IEditor)
        With CType(editor, IInnerControl)
            .Load(Me.Provider, Me.SelectTable)
        End With

        CType(field, CInputField).UpdateEditor(editor)

        Me._editorHandler = New CEditorHandler(CType(field, CInputField), editor)
    End Sub

    ''' <summary>
    ''' Converts the value to the schema's type, then lets the relation check and normalize it; a
    ''' converted value the relation rejects yields Nothing.
    ''' </summary>
    Public Overrides Function ValueRegularize(ByVal value As Object, ByVal editor As IEditor) As Object
        Dim o As Object = CValue.Regularize(value, Me.Schema.ValueType)

        If Me.Schema.Relation.IsValid(o) Then
            Return Me.Schema.Relation.Regularize(o)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' A custom renderer that sets handled to True replaces the default drawing entirely. The
    ''' CAPTION look ignores the alternate-row flag.
    ''' </summary>
    Protected Overrides Sub renderBackground(ByVal g As System.Drawing.Graphics, ByVal field As CField, ByVal s As CDynamicSetting, ByVal rect As System.Drawing.Rectangle, ByVal alter As Boolean)
        If Me.Renderer IsNot Nothing Then
            Dim handled As Boolean = False
            Me.Renderer.RenderBackground(g, CType(field, CInputField), s, rect, alter, handled)
            If handled Then Return
        End If

        Select Case Me.Looks
            Case ELooks.CAPTION
                RenderCaptionBackgroudRect(g, rect, CaptionBackColor(field, s, False), s.CaptionStyle())
            Case Else
                RenderBackgroudRect(g, rect, BackColor(field, s, alter))
        End Select
    End Sub

    ''' <summary>
    ''' Nothing is drawn here while an editor is open on the field.
    ''' </summary>
    Protected Overrides Sub renderForeground(ByVal g As System.Drawing.Graphics, ByVal field As CField, ByVal s As CDynamicSetting, ByVal rect As System.Drawing.Rectangle, ByVal alter As Boolean)
        If field.Editor Is Nothing Then
            If Me.Renderer IsNot Nothing Then
                Dim handled As Boolean = False
                Me.Renderer.RenderForeground(g, CType(field, CInputField), s, rect, alter, handled)
                If handled Then Return
            End If
            Me.Provider.RenderValue(CType(field, CInputField), s, Me, g, rect, alter)
        End If
    End Sub

    Public Overrides Sub SetBorder(ByVal field As CField, ByVal border As CBorder, ByVal merged As Boolean)
        Select Case Me.Looks
            Case ELooks.CAPTION
                SetCaptionBorder(field, border, merged, Me.BorderLine)
            Case Else
                SetFieldBorder(field, border, merged, Me.BorderLine)
        End Select
    End Sub

    ''' <summary>
    ''' Caption-look fields never take focus; clicks on them are redirected by field_MouseDown.
    ''' </summary>
    Public Overrides Function Focusable() As Boolean
        Select Case Me.Looks
            Case ELooks.CAPTION
                Return False
            Case Else
                Return True
        End Select
    End Function

    Public Overrides Function GetAdjustSize(ByVal g As System.Drawing.Graphics, ByVal field As CField, ByVal colFix As Boolean) As Size
        Return Me.Provider.GetAdjustSize(g, CType(field, CInputField), Me.SelectTable, colFix)
    End Function

    Public Overrides Function ImeMode() As System.Windows.Forms.ImeMode
        Return Me.Schema.Relation.ImeMode
    End Function

    Public Overrides Property [Clipboard](ByVal field As CField) As String
        Get
            Return Me.Provider.Clipboard(field)
        End Get
        Set(ByVal value As String)
            Me.Provider.Clipboard(field) = value
        End Set
    End Property

#End Region 'Override Function

#Region "Undo/Redo"

    Public Overrides Function CreateModifyField(ByVal field As CField) As CFieldModify
        Return New _CFieldModify(field)
    End Function

    ''' <summary>
    ''' Extends the base undo record with the IsChanged flag, so undoing an edit also restores
    ''' whether the field counted as changed.
    ''' </summary>
    Private Class _CFieldModify
        Inherits CFieldModify

        Public BakIsChanged, NewIsChanged As Boolean

        Public Sub New(ByVal field As CField)
            MyBase.New(field)

            Me.BakIsChanged = CType(field, CInputField).IsChanged
        End Sub

        Public Overrides Function Modified(ByVal field As CField) As Boolean
            Me.NewValue = field.Value
            Me.NewIsChanged = CType(field, CInputField).IsChanged

            ' Compares values without failing on Nothing and also counts a flag change. Example:
            ' value "A" to "A" with IsChanged False to True still reports a modification.
            Return If(Me.BakValue Is Nothing, Me.NewValue IsNot Nothing, Not Me.BakValue.Equals(Me.NewValue)) Or Not (Me.BakIsChanged = Me.NewIsChanged)
        End Function

        ''' <summary>
        ''' A field that can no longer be found in the content is skipped silently.
        ''' </summary>
        Public Overrides Sub Undo(ByVal [content] As CContent)
            Dim field As CField = Me.getField([content])
            If field IsNot Nothing Then
                field.Value = Me.BakValue
                CType(field, CInputField).IsChanged = Me.BakIsChanged
            End If
        End Sub

        Public Overrides Sub Redo(ByVal [content] As CContent)
            Dim field As CField = Me.getField([content])
            If field IsNot Nothing Then
                field.Value = Me.NewValue
                CType(field, CInputField).IsChanged = Me.NewIsChanged
            End If
        End Sub
    End Class

#End Region 'Undo/Redo

    Private _editorHandler As CEditorHandler = Nothing

    ''' <summary>
    ''' Editor is declared WithEvents, so assigning it in the constructor connects the Handles
    ''' methods below to that editor.
    ''' </summary>
    Private Class CEditorHandler
        Public Field As CInputField
        Public WithEvents Editor As IInputEditor

        Public Sub New(ByVal field As CInputField, ByVal editor As IInputEditor)
            Me.Field = field
            Me.Editor = editor
        End Sub

        ''' <summary>
        ''' When FocusNextOnFill is set, a completed fill leaves editing as if Enter had been
        ''' pressed.
        ''' </summary>
        Public Sub Fill(ByVal sender As Object) Handles Editor.EditorFill
            If Me.Field.InputFieldProvider.FocusNextOnFill Then Me.Field.Table.LeaveEdit("ENTER")
        End Sub

        ''' <summary>
        ''' The search raiser may override whether the key counts as input; without one the value
        ''' passes through unchanged.
        ''' </summary>
        Private Sub Editor_IsInputKey(ByVal sender As Object, ByVal key As Keys, ByRef value As Boolean) Handles Editor.IsInputKey
            If Me.Field.InputFieldProvider.SearchRaiser IsNot Nothing Then value = Me.Field.InputFieldProvider.SearchRaiser.IsInputKey(key, Me.Field, value)
        End Sub

        ''' <summary>
        ''' Setting handled stops further processing of a key that raised the search.
        ''' </summary>
        Private Sub Editor_ProcessDialogKey(ByVal sender As Object, ByVal key As Keys, ByRef handled As Boolean) Handles Editor.ProcessDialogKey
            If Me.Field.InputFieldProvider.SearchRaiser IsNot Nothing AndAlso Me.Field.InputFieldProvider.SearchRaiser.ShouldRaise(key, Me.Field) Then
                Me.Field.RaiseSearch(Nothing)
                handled = True
            End If
        End Sub

    End Class

End Class
#End Region 'Interface
