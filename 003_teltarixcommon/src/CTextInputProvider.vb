Imports teltarix.table

''' <summary>
''' Text input. A schema with a Mask gets a masked text box, any other a plain text box; a password
''' character hides the text wherever it is shown.
''' </summary>
Public Class CTextInputProvider
    Inherits CInputProvider

    Public Sub New(schema As CInputSchema, tableProvider As ITableProvider, nested As Boolean)
        MyBase.New(schema, tableProvider, nested)
    End Sub

    Public Overrides Function FormatValue(value As Object, selectTable As DataTable) As String
        Dim s As String = MyBase.FormatValue(value, selectTable)
        If s IsNot Nothing AndAlso Me.Schema.Relation.PasswordChar <> Nothing Then
            Return New String(Me.Schema.Relation.PasswordChar, s.Length)
        End If
        Return s
    End Function

    Private Function masked() As Boolean
        Return Not String.IsNullOrEmpty(Me.Schema.Relation.Mask)
    End Function

    Protected Overrides Function displayLength() As Integer
        If Me.masked Then Return Me.Schema.Relation.Mask.Length
        Return MyBase.displayLength()
    End Function

    Public Overrides Function GetEditor() As IInputEditor
        If Me.masked Then Return New _innerMaskedText(Me, True)
        Return New _innerText(Me, True)
    End Function

    Public Overrides Function GetInnerControl() As IInnerControl
        If Me.masked Then Return New _innerMaskedText(Me, False)
        Return New _innerText(Me, False)
    End Function

    ''' <summary>
    ''' The text boxes build a drop-down list from the select table unless auto-suggest is on.
    ''' </summary>
    Public Overrides Function HasDropDown(selectTable As DataTable) As Boolean
        Return selectTable IsNot Nothing AndAlso Not Me.Schema.Relation.AutoSuggest
    End Function

    Public Overrides Function StyleClass() As String
        Return "input_text"
    End Function

End Class
