' Renders values for a to_date-based dialect. Strings are sanitized, quoted and optionally
' N-prefixed, and date kinds pass through to_date with an explicit format mask. Field names are
' double-quoted. Serial-number selects that run inside a transaction gain FOR UPDATE NOWAIT, and
' every other value type falls through to CSQL.
Imports teltarix.common.Cast
Imports teltarix.table
''' <summary>
''' 3.0.0
''' </summary>
Public Class COracleSQL
    Inherits CSQL

    ''' <summary>
    ''' When True, every string literal is emitted with an N prefix, for example N'abc' instead of
    ''' 'abc'.
    ''' </summary>
    Public NChar As Boolean
    Public Sub New()
        MyBase.New()
    End Sub

    Protected Overloads Overrides Function _ToSql(ByVal v As Object, ByVal type As MEnum.EValueType) As String
        Select Case type
            Case MEnum.EValueType.STRING
                ' Sanitize runs before Quote, so the quote characters that Quote adds are not
                ' themselves altered.
                Dim str As String = Quote(Sanitize(CStr(v)))
                If NChar Then
                    Return "N" & str
                Else
                    Return str
                End If

            Case MEnum.EValueType.DATE, MEnum.EValueType.MONTH, MEnum.EValueType.YEAR
                Return "to_date(" & Quote(ToDateStr(v)) & ",'yyyy/mm/dd')"

            Case MEnum.EValueType.DATETIME, MEnum.EValueType.DATEMINUTE, MEnum.EValueType.TIME, MEnum.EValueType.MINUTE
                Return "to_date(" & Quote(ToDateTimeStr(v)) & ",'yyyy/mm/dd hh24:mi:ss')"

            Case Else
                Return MyBase._ToSql(v, type)
        End Select
    End Function

    Protected Overrides Function _FieldQuote(ByVal symbol As String) As String
        Return """" + symbol + """"
    End Function

    Public Overrides Sub SetSelectSerialNumberCommand(ByVal dml As CDBTableDML, ByVal trans As CTransaction)
        ' The base builds the select first; the lock clause is then appended to the end of that
        ' statement.
        MyBase.SetSelectSerialNumberCommand(dml, trans)

        ' The row lock only lasts until a transaction ends, so it is added only when one is given.
        ' NOWAIT makes the statement fail at once, instead of blocking, if another session holds
        ' the rows.
        If Not trans Is Nothing Then
            '排他ロックを強化する
            Me.Add("FOR UPDATE NOWAIT")

        End If
    End Sub
End Class
