' Renders values and LIKE predicates for a #-delimited date dialect by overriding the CSqlSQL base
' conversion. Date kinds become #...# literals and booleans become true/false. Every other type,
' and every Nothing value, falls through to the base _ToSql. Like builds its pattern text first
' and then quotes it through the same _ToSql path.
Imports teltarix.common.Cast

Public Class CAccessSQL
    Inherits CSqlSQL

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' For example, a DATE value is wrapped as #&lt;ToDateStr text&gt;#, and a TIME value as
    ''' #&lt;ToDateTimeStr text&gt;#, with no surrounding quotes.
    ''' </summary>
    Protected Overrides Function _ToSql(ByVal v As Object, ByVal type As MEnum.EValueType) As String
        If Not v Is Nothing Then
            Select Case type
                Case MEnum.EValueType.DATE, MEnum.EValueType.MONTH, MEnum.EValueType.YEAR
                    Return "#" & ToDateStr(v) & "#"

                Case MEnum.EValueType.DATETIME, MEnum.EValueType.DATEMINUTE, MEnum.EValueType.TIME, MEnum.EValueType.MINUTE
                    Return "#" & ToDateTimeStr(v) & "#"
                Case MEnum.EValueType.BOOL
                    If CBool(v) Then
                        Return "true"
                    Else
                        Return "false"
                    End If
            End Select
        End If
        Return MyBase._ToSql(v, type)

    End Function
    Public Overrides Function [Like](ByVal fldname As String, ByVal v As IValue, Optional ByVal match As MEnum.ELikeMatch = MEnum.ELikeMatch.BROAD) As Object
        ' A null value yields an empty string instead of a predicate.
        If v.IsNull Then
            Return ""
        Else
            Dim value As String = v.Value(Nothing)
            Select Case match
                Case MEnum.ELikeMatch.BEGIN
                    value = _ToSql(value & "%", MEnum.EValueType.STRING)
                Case MEnum.ELikeMatch.END
                    value = _ToSql("%" & value, MEnum.EValueType.STRING)
                Case Else
                    ' BROAD and any other match mode wrap both ends, so "ab" becomes the quoted
                    ' string literal for %ab%.
                    value = _ToSql("%" & value & "%", MEnum.EValueType.STRING)
            End Select
            Return Me.FieldQuote(fldname) & " like " & value
        End If
    End Function
End Class
