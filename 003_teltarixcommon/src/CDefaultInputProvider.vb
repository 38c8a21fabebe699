' Generic fallback input provider for object values: it is left-aligned, styled "input_object" and
' has no editor, and asking it for an inner control throws `NotSupportedException`.
Imports teltarix.table

Public Class CDefaultInputProvider
    Inherits CInputProvider

    Public Sub New(schema As CInputSchema, nested As Boolean)
        MyBase.New(schema, Nothing, nested)

    End Sub

    Public Overrides Function GetEditor() As IInputEditor
        Return Nothing
    End Function

    Public Overrides Function GetInnerControl() As IInnerControl
        Throw New NotSupportedException("not implemented")
    End Function

    Public Overrides Function HAlign() As MEnum.EHAlign
        Return MEnum.EHAlign.LEFT
    End Function

    Public Overrides Function StyleClass() As String
        Return "input_object"
    End Function

End Class
