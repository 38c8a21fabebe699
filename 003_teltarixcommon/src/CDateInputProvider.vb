Imports teltarix.table

''' <summary>
''' Date and time input. The formatter comes from the schema's date formatter factory for the
''' schema's value type, and gives the text, the width and whether a calendar can drop down.
''' </summary>
Public Class CDateInputProvider
    Inherits CInputProvider

    Public Formatter As UDateBox.CFormatter

    Public Sub New(schema As CInputSchema, nested As Boolean)
        MyBase.New(schema, Nothing, nested)
        With schema.Relation
            Me.Formatter = .DateFormatterFactory.GetFormatter(.ValueType)
        End With
    End Sub

    Public Overrides Function FormatValue(value As Object, selectTable As DataTable) As String
        If value Is Nothing Then Return Nothing
        Return Me.Formatter.FormatValue(value)
    End Function

    Protected Overrides Function displayLength() As Integer
        Return Me.Formatter.GetDisplayWidth()
    End Function

    Public Overrides Function GetEditor() As IInputEditor
        Return New _innerDate(Me, True)
    End Function

    Public Overrides Function GetInnerControl() As IInnerControl
        Return New _innerDate(Me, False)
    End Function

    Public Overrides Function HasDropDown(selectTable As DataTable) As Boolean
        Return Me.Formatter.HasDropDown
    End Function

    Public Overrides Function StyleClass() As String
        Return "input_date"
    End Function

End Class
