' Contract for one kind of field: it creates and initializes the field and its editor, renders the
' field and sets its border, and measures an adjusted size. It also regularizes values coming from
' an editor, carries clipboard text, and reports flags for focus, undo, dragging and input mode.
' Caption and TabOrder are plain properties kept in a region of their own.
Imports UTable
Imports ImeMode = System.Windows.Forms.ImeMode

Public Interface IFieldProvider
    Sub FieldInitialize(ByVal field As CField)
    Sub EditorInitialize(ByVal field As CField, ByVal editor As IEditor)
    Sub Render(ByVal g As Graphics, ByVal field As CField, ByVal rect As Rectangle, ByVal alter As Boolean)
    Sub SetBorder(ByVal field As CField, ByVal border As CBorder, ByVal merged As Boolean)
    Sub ToggleValue(ByVal field As CField, ByVal value As Object)
    Function Setting() As CSetting
    Function CreateField() As CField
    Function CreateEditor() As IEditor
    Function Focusable() As Boolean
    Function UndoEnabled() As Boolean
    Function ImeMode() As ImeMode
    Function GetAdjustSize(ByVal g As Graphics, ByVal field As CField, ByVal colFix As Boolean) As Size
    Function ValueRegularize(ByVal value As Object, ByVal editor As IEditor) As Object
    Function CreateModifyField(ByVal field As CField) As CFieldModify
    Function Draggable() As Boolean
    Property Clipboard(ByVal field As CField) As String

#Region "AbstractField"
    Property Caption As String
    Property TabOrder As Integer
#End Region
End Interface
