Imports teltarix.table

''' <summary>
''' Read-only display. The value is shown the way the provider of the schema's default control type
''' shows it (a date as a date, a number with its format).
''' </summary>
Public Class CLabelInputProvider
    Inherits CInputProvider

    Public DisplayProvider As IInputProvider

    Public Sub New(schema As CInputSchema, factory As IInputProviderFactory, nested As Boolean)
        MyBase.New(schema, Nothing, nested)
        Me.DisplayProvider = factory.Get(schema, schema.Relation.DefaultControlType, True)
    End Sub

    Public Overrides Function HAlign() As MEnum.EHAlign
        Return Me.DisplayProvider.HAlign
    End Function

    Public Overrides Function FormatValue(value As Object, selectTable As DataTable) As String
        Return Me.DisplayProvider.FormatValue(value, selectTable)
    End Function

    Public Overrides Function DisplaySize(font As Font) As Size
        Return Me.DisplayProvider.DisplaySize(font)
    End Function

    Public Overrides Function GetEditor() As IInputEditor
        Return Nothing
    End Function

    Public Overrides Function GetInnerControl() As IInnerControl
        Return New _innerLabel(Me)
    End Function

    Public Overrides Function SearchEnable() As Boolean
        Return False
    End Function

    Public Overrides Function StyleClass() As String
        Return "input_label"
    End Function

End Class
