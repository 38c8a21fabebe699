Imports teltarix.table

''' <summary>
''' Number input, right aligned, formatted with the format string derived from the schema (digits,
''' fraction, comma, zero padding, fraction trimming).
''' </summary>
Public Class CNumberInputProvider
    Inherits CInputProvider

    Public FormatString As String

    Public Sub New(schema As CInputSchema, tableProvider As ITableProvider, nested As Boolean)
        MyBase.New(schema, tableProvider, nested)
        With schema.Relation
            Me.FormatString = UNumberBox.formatString(.Length, .FracLength, .Camma, .ZeroPadding, .TrimFrac)
        End With
    End Sub

    Public Overrides Function HAlign() As MEnum.EHAlign
        Return Me.getHAlign(MEnum.EHAlign.RIGHT)
    End Function

    ''' <summary>
    ''' A value that is not a number is shown as it is.
    ''' </summary>
    Public Overrides Function FormatValue(value As Object, selectTable As DataTable) As String
        If value Is Nothing Then Return Nothing
        Try
            Return Format(CDec(value), Me.FormatString)
        Catch ex As Exception
            Return value.ToString
        End Try
    End Function

    ''' <summary>
    ''' Digits plus the decimal point, the minus sign and the thousands separators.
    ''' </summary>
    Protected Overrides Function displayLength() As Integer
        With Me.Schema.Relation
            Dim len As Integer = .Length
            If .FracLength > 0 Then len += 1
            If .AllowNegative Then len += 1
            If .Camma Then len += Math.Max(.Length - .FracLength - 1, 0) \ 3
            Return len
        End With
    End Function

    Public Overrides Function GetEditor() As IInputEditor
        Return New _innerNumber(Me, True)
    End Function

    Public Overrides Function GetInnerControl() As IInnerControl
        Return New _innerNumber(Me, False)
    End Function

    Public Overrides Function HasDropDown(selectTable As DataTable) As Boolean
        Return selectTable IsNot Nothing
    End Function

    Public Overrides Function StyleClass() As String
        Return "input_number"
    End Function

End Class
