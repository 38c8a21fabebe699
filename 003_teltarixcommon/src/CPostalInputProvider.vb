Imports teltarix.table

''' <summary>
''' Postal code input (seven digits, shown as 999-9999).
''' </summary>
Public Class CPostalInputProvider
    Inherits CInputProvider

    ''' <summary>
    ''' The schema is the only input; no table provider is passed, so this provider has no table of
    ''' its own to hand out.
    ''' </summary>
    Public Sub New(schema As CInputSchema, nested As Boolean)
        MyBase.New(schema, Nothing, nested)
    End Sub

    ''' <summary>
    ''' A seven-character value gets a hyphen after its third character, as "1234567" becomes
    ''' "123-4567"; shorter or longer text is shown unchanged.
    ''' </summary>
    Public Overrides Function FormatValue(value As Object, selectTable As DataTable) As String
        Dim s As String = MyBase.FormatValue(value, selectTable)
        If s IsNot Nothing AndAlso s.Length = 7 Then Return s.Substring(0, 3) & "-" & s.Substring(3)
        Return s
    End Function

    ''' <summary>
    ''' The width comes from the mask's length rather than the schema's Length.
    ''' </summary>
    Protected Overrides Function displayLength() As Integer
        Return UPostal.MASK_STRING.Length
    End Function

    ''' <summary>
    ''' Unlike the other providers, the postal controls are built without a reference to this
    ''' provider.
    ''' </summary>
    Public Overrides Function GetEditor() As IInputEditor
        Return New _innerPostal(True)
    End Function

    Public Overrides Function GetInnerControl() As IInnerControl
        Return New _innerPostal(False)
    End Function

    Public Overrides Function StyleClass() As String
        Return "input_postal"
    End Function

End Class
