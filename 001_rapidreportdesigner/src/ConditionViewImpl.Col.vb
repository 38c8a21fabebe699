' Turns one filter condition on a report column into two forms: a SQL predicate fragment (GetSql)
' and a readable summary (GetText). Both look up the column's Fetch.Col through the runner by its
' alias-qualified name, branch on Method, and pass the non-Nothing entries of Params to a helper
' for that method. Date-typed columns and the *_TIME methods are written as half-open ranges, so a
' comparison on the raw column covers a whole day or a whole second. Each helper appends into the
' caller's StringBuilder. An empty result means the condition adds nothing, and the parent
' Conditions list relies on that to skip it.
Imports System.Text

Partial Public Class Conditions

    ''' <summary>
    ''' One condition row: which column, which comparison, its values, and how it joins with the
    ''' rows around it in the parent Conditions list.
    ''' </summary>
    Public Class Col

        ''' <summary>
        ''' Conditions.SetSql and Conditions.GetText skip disabled rows, but Conditions.GetParam
        ''' still writes them out.
        ''' </summary>
        Public Enabled As Boolean
        ''' <summary>
        ''' When Nothing, _Ref qualifies the column with Query.PRIMARY_ALIAS instead.
        ''' </summary>
        Public [Alias] As String
        Public ColName As String
        ''' <summary>
        ''' Conditions.GetParam reads its Name and Type when serializing. GetSql and GetText look
        ''' the column up again through the runner instead of using this field.
        ''' </summary>
        Public FetchCol As Fetch.Col

        Public Method As EMethod
        ''' <summary>
        ''' Comparison values in order, where a Nothing entry stands for an empty input. List
        ''' methods drop Nothing entries. BETWEEN treats a Nothing end as open. Single-value methods
        ''' emit nothing when Params(0) is Nothing.
        ''' </summary>
        Public Params As New List(Of Object)
        ''' <summary>
        ''' Read only by the parent Conditions list to decide OR grouping; it plays no part in the
        ''' fragment built here.
        ''' </summary>
        Public JoinType As EJoinType

        Public Sub New(
                       enabled As Boolean,
                       ByVal [alias] As String,
                       ByVal colName As String,
                       ByVal fetchCol As Fetch.Col,
                       ByVal method As EMethod,
                       ByVal joinType As EJoinType
                       )
            Me.Enabled = enabled
            Me.[Alias] = [alias]
            Me.ColName = colName
            Me.FetchCol = fetchCol
            Me.Method = method
            Me.JoinType = joinType
        End Sub
        ''' <summary>
        ''' Returns a predicate fragment with no leading connector. It returns an empty string when
        ''' every value is Nothing, and Conditions.SetSql then treats the row as having no
        ''' condition.
        ''' </summary>
        Public Function GetSql(runner As rapidreport.designer.Runner, sg As SQLGap) As String
            ' The Type of the column found here decides whether values go through the date-range
            ' branches or plain literals from sg.ToLiteral.
            Dim fc As Fetch.Col = runner.Instance.Cols.GetByName(Query.GetAliasColName(Me.[Alias], Me.ColName))

            Dim sb As New StringBuilder

            Select Case Me.Method
                Case EMethod.EQ
                    ' Several values are OR-ed. For a non-date column with values 1 and 2 the
                    ' result is "(ref = 1 or ref = 2) ". A single value gets no parentheses, and
                    ' no values give an empty string.
                    Dim orList As List(Of Object) = _FilledParams()
                    If orList.Count = 1 Then
                        _SetEq(fc, sg, orList(0), sb)
                    ElseIf orList.Count > 1 Then
                        sb.Append("(")

                        For i As Integer = 0 To orList.Count - 1
                            If i > 0 Then
                                sb.Append(" or ")
                            End If
                            _SetEq(fc, sg, orList(i), sb)
                        Next

                        sb.Append(") ")
                    End If

                Case EMethod.NOTEQ
                    ' Exclusions are AND-ed without surrounding parentheses, e.g. "not ref = 1 and
                    ' not ref = 2". The length check places " and " only between items.
                    Dim orList As List(Of Object) = _FilledParams()
                    For Each param As Object In orList
                        If sb.Length > 0 Then sb.Append(" and ")
                        _SetNotEq(fc, sg, param, sb)
                    Next


                Case EMethod.LIKE
                    ' Same OR grouping as EQ, but each value becomes a contains-match through
                    ' _SetLike.
                    Dim orList As List(Of Object) = _FilledParams()
                    If orList.Count = 1 Then
                        _SetLike(sg, orList(0), sb)
                    ElseIf orList.Count > 1 Then
                        sb.Append("(")

                        For i As Integer = 0 To orList.Count - 1
                            If i > 0 Then
                                sb.Append(" or ")
                            End If
                            _SetLike(sg, orList(i), sb)
                        Next

                        sb.Append(") ")
                    End If


                Case EMethod.NOTLIKE
                    ' Excluded patterns are AND-ed one after another, as in NOTEQ.
                    Dim orList As List(Of Object) = _FilledParams()
                    For Each param As Object In orList
                        If sb.Length > 0 Then sb.Append(" and ")
                        _SetNotLike(sg, param, sb)
                    Next

                Case EMethod.BETWEEN

                    ' Reads the first two slots directly, so Params must hold at least two
                    ' entries. Either may be Nothing to leave that end open; with both Nothing, no
                    ' fragment is produced.
                    Dim v1 As Object = Params(0)
                    Dim v2 As Object = Params(1)

                    If v1 IsNot Nothing Or v2 IsNot Nothing Then
                        _SetBetween(fc, sg, v1, v2, sb)
                    End If

                Case EMethod.LARGER_EQ
                    ' Only the first slot is used, and a Nothing value yields an empty fragment.
                    Dim v As Object = Params(0)
                    If v IsNot Nothing Then
                        _SetLargerEq(fc, sg, v, sb)
                    End If


                Case EMethod.LESS_EQ
                    Dim v As Object = Params(0)
                    If v IsNot Nothing Then
                        _SetLessEq(fc, sg, v, sb)
                    End If


                ' Null tests take no values, so these two branches always produce a fragment.
                Case EMethod.ISNULL
                    _IsNull(sg, sb)

                Case EMethod.NOTNULL
                    _NotNull(sg, sb)

                Case EMethod.EQ_TIME
                    ' The *_TIME methods follow their date counterparts, but they ignore the
                    ' column type and always compare to the second.
                    Dim orList As List(Of Object) = _FilledParams()
                    If orList.Count = 1 Then
                        _SetEqTime(sg, orList(0), sb)
                    ElseIf orList.Count > 1 Then
                        sb.Append("(")

                        For i As Integer = 0 To orList.Count - 1
                            If i > 0 Then
                                sb.Append(" or ")
                            End If
                            _SetEqTime(sg, orList(i), sb)
                        Next

                        sb.Append(") ")
                    End If

                Case EMethod.NOTEQ_TIME
                    Dim orList As List(Of Object) = _FilledParams()
                    For Each param As Object In orList
                        If sb.Length > 0 Then sb.Append(" and ")
                        _SetNotEqTime(sg, param, sb)
                    Next

                ' Same two-slot rule as BETWEEN: at least two entries, either of which may be
                ' Nothing.
                Case EMethod.BETWEEN_TIME

                    Dim v1 As Object = Params(0)
                    Dim v2 As Object = Params(1)

                    If v1 IsNot Nothing Or v2 IsNot Nothing Then
                        _SetBetweenTime(sg, v1, v2, sb)
                    End If

                Case EMethod.LARGER_EQ_TIME
                    Dim v As Object = Params(0)
                    If v IsNot Nothing Then
                        _SetLargerEqTime(sg, v, sb)
                    End If


                Case EMethod.LESS_EQ_TIME
                    Dim v As Object = Params(0)
                    If v IsNot Nothing Then
                        _SetLessEqTime(sg, v, sb)
                    End If
            End Select

            Return sb.ToString
        End Function
        ''' <summary>
        ''' For DATE columns, equality to a day becomes a half-open range. For example, 2010/1/1
        ''' gives "(ref &gt;= lit(2010/1/1) and ref &lt; lit(2010/1/2))", which keeps rows with any
        ''' time on that day without wrapping the column in a function.
        ''' </summary>
        Private Sub _SetEq(fc As Fetch.Col, sg As SQLGap, v As Object, sb As StringBuilder)
            Select Case fc.Type
                Case Fetch.EType.DATE
                    ' 日付の場合、範囲指定とする
                    Dim dt As Date = v
                    Dim dt2 As Date = dt.AddDays(1) ' 範囲としては1日だけで使う

                    ' idx が効くように
                    ' date(schedule.date) = #2010/1/1#
                    ' としないこと
                    ' schedule.date >= ?2010/1/1? and schedule.date < ?2010/1/2?
                    ' とすること
                    ' (SQLite対策)
                    sb.Append("(" + _Ref(sg) + " >= " + sg.ToDateLiteral(dt) + " and " + _Ref(sg) + " < " + sg.ToDateLiteral(dt2) + ")")

                Case Else
                    ' Other types compare with "=" against a literal that sg.ToLiteral builds from
                    ' the column type.
                    sb.Append(_Ref(sg) + " = " + sg.ToLiteral(fc.Type, v))
            End Select
        End Sub
        ''' <summary>
        ''' Negation of _SetEq. For DATE the day range is inverted to "before the day, or on or
        ''' after the next day".
        ''' </summary>
        Private Sub _SetNotEq(fc As Fetch.Col, sg As SQLGap, v As Object, sb As StringBuilder)
            Select Case fc.Type
                Case Fetch.EType.DATE
                    ' 日付の場合、範囲指定とする
                    Dim dt As Date = v
                    Dim dt2 As Date = dt.AddDays(1) ' 範囲としては1日だけで使う

                    ' idx が効くように
                    ' date(schedule.date) = #2010/1/1#
                    ' としないこと
                    ' schedule.date >= ?2010/1/1? and schedule.date < ?2010/1/2?
                    ' とすること
                    ' (SQLite対策)
                    sb.Append("(" + _Ref(sg) + " < " + sg.ToDateLiteral(dt) + " or " + _Ref(sg) + " >= " + sg.ToDateLiteral(dt2) + ")")

                Case Else
                    sb.Append("not " + _Ref(sg) + " = " + sg.ToLiteral(fc.Type, v))
            End Select
        End Sub
        ''' <summary>
        ''' Builds a contains-match: the value is wrapped in "%" on both sides, and its own wildcard
        ''' characters are escaped with "#", which is declared as the escape character.
        ''' </summary>
        Private Sub _SetLike(sg As SQLGap, v As Object, sb As StringBuilder)

            ' ワイルドカードエスケープ
            Dim s As String = v.ToString()
            ' "#" must be doubled first, because doing it after the next two replacements would
            ' also double the "#" they insert. Example: "5%_a#" becomes "5%_a##", then "5#%_a##",
            ' then "5#%#_a##", and is quoted as "%5#%#_a##%".
            s = Text.RegularExpressions.Regex.Replace(s, "#", "##")

            s = Text.RegularExpressions.Regex.Replace(s, "%", "#%")
            s = Text.RegularExpressions.Regex.Replace(s, "_", "#_")
            sb.Append(_Ref(sg) + " like " + sg.Quote("%" + s + "%") + " escape '#'")
        End Sub
        ''' <summary>
        ''' Same escaping as _SetLike, with the whole match negated by a leading "not".
        ''' </summary>
        Private Sub _SetNotLike(sg As SQLGap, v As Object, sb As StringBuilder)

            ' ワイルドカードエスケープ
            Dim s As String = v.ToString()
            s = Text.RegularExpressions.Regex.Replace(s, "#", "##")

            s = Text.RegularExpressions.Regex.Replace(s, "%", "#%")
            s = Text.RegularExpressions.Regex.Replace(s, "_", "#_")
            sb.Append("not " + _Ref(sg) + " like " + sg.Quote("%" + s + "%") + " escape '#'")
        End Sub
        ''' <summary>
        ''' With both ends set, non-date columns use SQL between, which includes both ends. DATE
        ''' columns use a half-open range whose upper bound is the day after v2. For example,
        ''' 2010/1/1 to 2010/1/31 gives "ref &gt;= 1/1 and ref &lt; 2/1", so the whole last day is
        ''' included. With one end Nothing, only the given side is written.
        ''' </summary>
        Private Sub _SetBetween(fc As Fetch.Col, sg As SQLGap, v1 As Object, v2 As Object, sb As StringBuilder)
            Select Case fc.Type
                Case Fetch.EType.DATE

                    Dim dt As Date
                    Dim dt2 As Date
                    If v1 IsNot Nothing AndAlso v2 IsNot Nothing Then
                        dt = v1
                        dt2 = v2
                        ' 含む
                        dt2 = dt2.AddDays(1)

                        ' idx が効くように
                        ' date(schedule.date) between #2010/1/1# and #2010/1/2#
                        ' としないこと
                        ' schedule.date >= ?2010/1/1? and schedule.date < ?2010/1/2?
                        ' とすること
                        ' (SQLite対策)
                        sb.Append("(" + _Ref(sg) + " >= " + sg.ToDateLiteral(dt) + " and " + _Ref(sg) + " < " + sg.ToDateLiteral(dt2) + ")")
                    Else
                        If v1 IsNot Nothing Then
                            Dim dt3 As Date = v1
                            sb.Append(_Ref(sg) + " >= " + sg.ToDateLiteral(dt3))
                        Else
                            ' Reached only when v1 is Nothing; GetSql calls this only when at
                            ' least one end is set, so v2 holds a value here.
                            Dim dt3 As Date = v2
                            ' 含む
                            dt3 = dt3.AddDays(1)
                            sb.Append(_Ref(sg) + " < " + sg.ToDateLiteral(dt3))
                        End If
                    End If

                Case Else

                    If v1 IsNot Nothing AndAlso v2 IsNot Nothing Then
                        sb.Append(_Ref(sg) + " between " + sg.ToLiteral(fc.Type, v1) + " and " + sg.ToLiteral(fc.Type, v2))
                    Else
                        If v1 IsNot Nothing Then
                            ' An open upper end leaves an inclusive lower bound only.
                            sb.Append(_Ref(sg) + " >= " + sg.ToLiteral(fc.Type, v1))
                        Else
                            sb.Append(_Ref(sg) + " <= " + sg.ToLiteral(fc.Type, v2))
                        End If
                    End If
            End Select
        End Sub
        ''' <summary>
        ''' A lower bound needs no adjustment, because "&gt;= midnight of the day" already includes
        ''' that whole day.
        ''' </summary>
        Private Sub _SetLargerEq(fc As Fetch.Col, sg As SQLGap, v As Object, sb As StringBuilder)
            Select Case fc.Type
                Case Fetch.EType.DATE

                    Dim dt As Date = v
                    sb.Append(_Ref(sg) + " >= " + sg.ToDateLiteral(dt))

                Case Else
                    sb.Append(_Ref(sg) + " >= " + sg.ToLiteral(fc.Type, v))
            End Select
        End Sub
        ''' <summary>
        ''' For DATE, the inclusive upper bound becomes "&lt; next day", so any time on the given
        ''' day still matches. For example, 2010/1/5 gives "ref &lt; lit(2010/1/6)".
        ''' </summary>
        Private Sub _SetLessEq(fc As Fetch.Col, sg As SQLGap, v As Object, sb As StringBuilder)
            Select Case fc.Type
                Case Fetch.EType.DATE

                    Dim dt As Date = v
                    dt = dt.AddDays(1)
                    sb.Append(_Ref(sg) + " < " + sg.ToDateLiteral(dt))

                Case Else
                    sb.Append(_Ref(sg) + " <= " + sg.ToLiteral(fc.Type, v))
            End Select
        End Sub
        Private Sub _IsNull(sg As SQLGap, sb As StringBuilder)
            sb.Append(_Ref(sg) + " is null ")
        End Sub
        Private Sub _NotNull(sg As SQLGap, sb As StringBuilder)
            sb.Append("not " + _Ref(sg) + " is null ")
        End Sub
        ''' <summary>
        ''' Equality to the second becomes a one-second half-open range. For example, 10:00:00 gives
        ''' "ref &gt;= 10:00:00 and ref &lt; 10:00:01", which also matches fractional seconds within
        ''' that second.
        ''' </summary>
        Private Sub _SetEqTime(sg As SQLGap, v As Object, sb As StringBuilder)
            Dim dt As Date = v
            Dim dt2 As Date = dt.AddSeconds(1) ' 範囲としては1秒だけで使う

            sb.Append("(" + _Ref(sg) + " >= " + sg.ToDateTimeLiteral(dt) + " and " + _Ref(sg) + " < " + sg.ToDateTimeLiteral(dt2) + ")")
        End Sub
        ''' <summary>
        ''' Inverse of _SetEqTime: matches only values outside that one-second window.
        ''' </summary>
        Private Sub _SetNotEqTime(sg As SQLGap, v As Object, sb As StringBuilder)
            Dim dt As Date = v
            Dim dt2 As Date = dt.AddSeconds(1) ' 範囲としては1秒だけで使う

            sb.Append("(" + _Ref(sg) + " < " + sg.ToDateTimeLiteral(dt) + " or " + _Ref(sg) + " >= " + sg.ToDateTimeLiteral(dt2) + ")")
        End Sub
        ''' <summary>
        ''' Time version of the DATE branch of _SetBetween. The upper end is extended by one second
        ''' and compared with "&lt;", so values anywhere within v2's last second still match.
        ''' </summary>
        Private Sub _SetBetweenTime(sg As SQLGap, v1 As Object, v2 As Object, sb As StringBuilder)

            Dim dt As Date
            Dim dt2 As Date
            If v1 IsNot Nothing AndAlso v2 IsNot Nothing Then
                dt = v1
                dt2 = v2
                ' 含む
                dt2 = dt2.AddSeconds(1)

                sb.Append("(" + _Ref(sg) + " >= " + sg.ToDateTimeLiteral(dt) + " and " + _Ref(sg) + " < " + sg.ToDateTimeLiteral(dt2) + ")")
            Else
                If v1 IsNot Nothing Then
                    Dim dt3 As Date = v1
                    sb.Append(_Ref(sg) + " >= " + sg.ToDateTimeLiteral(dt3))
                Else
                    Dim dt3 As Date = v2
                    ' 含む
                    dt3 = dt3.AddSeconds(1)
                    sb.Append(_Ref(sg) + " < " + sg.ToDateTimeLiteral(dt3))
                End If
            End If
        End Sub
        Private Sub _SetLargerEqTime(sg As SQLGap, v As Object, sb As StringBuilder)
            Dim dt As Date = v
            sb.Append(_Ref(sg) + " >= " + sg.ToDateTimeLiteral(dt))
        End Sub
        ''' <summary>
        ''' Inclusive upper bound to the second: v plus one second, compared with "&lt;".
        ''' </summary>
        Private Sub _SetLessEqTime(sg As SQLGap, v As Object, sb As StringBuilder)
            Dim dt As Date = v
            dt = dt.AddSeconds(1)
            sb.Append(_Ref(sg) + " < " + sg.ToDateTimeLiteral(dt))
        End Sub

        ''' <summary>
        ''' Builds the qualified column reference through sg, so quoting and alias syntax come from
        ''' SQLGap rather than this class.
        ''' </summary>
        Private Function _Ref(
                       sg As SQLGap
                       ) As String
            If Me.[Alias] Is Nothing Then
                Return sg.GetAliasColRef(
                           Query.PRIMARY_ALIAS,
                           Me.ColName
                           )
            End If

            Return sg.GetAliasColRef(
                       Me.[Alias],
                       Me.ColName
                   )
        End Function

        ''' <summary>
        ''' Returns a new list of the non-Nothing values in their original order; Params itself is
        ''' left unchanged.
        ''' </summary>
        Private Function _FilledParams() As List(Of Object)
            Dim r As New List(Of Object)
            For Each v As Object In Params
                If v IsNot Nothing Then
                    r.Add(v)
                End If
            Next
            Return r
        End Function

        ''' <summary>
        ''' Builds a user-facing summary of this condition, prefixed by the column caption, with
        ''' most methods ending in a fixed Japanese phrase that names the comparison. Returns an
        ''' empty string when there are no values, except for ISNULL and NOTNULL, which always
        ''' produce text.
        ''' </summary>
        Public Function GetText(runner As Runner) As String
            Dim fc As Fetch.Col = runner.Instance.Cols.GetByName(Query.GetAliasColName(Me.[Alias], Me.ColName))

            Dim sb As New StringBuilder

            Select Case Me.Method
                Case EMethod.EQ
                    ' Values are listed with ", " between them, e.g. "Caption: a, b" followed by
                    ' the suffix.
                    Dim orList As List(Of Object) = _FilledParams()
                    If orList.Count > 0 Then
                        sb.Append(fc.Caption + ": ")

                        For i As Integer = 0 To orList.Count - 1
                            If i > 0 Then
                                sb.Append(", ")
                            End If
                            sb.Append(_ToText(fc.Type, orList(i)))
                        Next

                        sb.Append(" と一致")
                    End If

                Case EMethod.NOTEQ
                    Dim orList As List(Of Object) = _FilledParams()
                    If orList.Count > 0 Then
                        sb.Append(fc.Caption + ": ")

                        For i As Integer = 0 To orList.Count - 1
                            If i > 0 Then
                                sb.Append(", ")
                            End If
                            sb.Append(_ToText(fc.Type, orList(i)))
                        Next

                        sb.Append(" 以外")
                    End If


                Case EMethod.LIKE
                    Dim orList As List(Of Object) = _FilledParams()
                    If orList.Count > 0 Then
                        sb.Append(fc.Caption + ": ")

                        For i As Integer = 0 To orList.Count - 1
                            If i > 0 Then
                                sb.Append(", ")
                            End If
                            sb.Append(_ToText(fc.Type, orList(i)))
                        Next

                        sb.Append(" を含む")
                    End If


                Case EMethod.NOTLIKE
                    Dim orList As List(Of Object) = _FilledParams()
                    If orList.Count > 0 Then
                        sb.Append(fc.Caption + ": ")

                        For i As Integer = 0 To orList.Count - 1
                            If i > 0 Then
                                sb.Append(", ")
                            End If
                            sb.Append(_ToText(fc.Type, orList(i)))
                        Next

                        sb.Append(" を含まない")
                    End If


                Case EMethod.BETWEEN
                    ' Both ends are shown even when one is Nothing. For non-date columns, _ToText
                    ' renders Nothing as an empty string, which leaves that side of the range
                    ' blank.
                    If Params(0) IsNot Nothing Or Params(1) IsNot Nothing Then
                        sb.Append(fc.Caption + ": " + _ToText(fc.Type, Params(0)) + " ～ " + _ToText(fc.Type, Params(1)))
                    End If

                Case EMethod.LARGER_EQ
                    If Params(0) IsNot Nothing Then
                        ' DATE columns and other types get different suffixes here, while GetSql
                        ' treats both as an inclusive lower bound.
                        Select Case fc.Type
                            Case Fetch.EType.DATE
                                sb.Append(fc.Caption + ": " + _ToText(fc.Type, Params(0)) + " 以降")
                            Case Else
                                sb.Append(fc.Caption + ": " + _ToText(fc.Type, Params(0)) + " 以上")
                        End Select
                    End If

                Case EMethod.LESS_EQ
                    If Params(0) IsNot Nothing Then
                        Select Case fc.Type
                            Case Fetch.EType.DATE
                                sb.Append(fc.Caption + ": " + _ToText(fc.Type, Params(0)) + " 以前")
                            Case Else
                                sb.Append(fc.Caption + ": " + _ToText(fc.Type, Params(0)) + " 以下")
                        End Select
                    End If

                Case EMethod.ISNULL
                    sb.Append(fc.Caption + ": 空のみ")

                Case EMethod.NOTNULL
                    sb.Append(fc.Caption + ": 空以外")

                Case EMethod.EQ_TIME
                    ' Time values are formatted with date and time by MCast.ToDateTimeStr instead
                    ' of _ToText.
                    Dim orList As List(Of Object) = _FilledParams()
                    If orList.Count > 0 Then
                        sb.Append(fc.Caption + ": ")

                        For i As Integer = 0 To orList.Count - 1
                            If i > 0 Then
                                sb.Append(", ")
                            End If
                            sb.Append(_ToTimeText(orList(i)))
                        Next
                    End If


                Case EMethod.NOTEQ_TIME
                    Dim orList As List(Of Object) = _FilledParams()
                    If orList.Count > 0 Then
                        sb.Append(fc.Caption + ": ")

                        For i As Integer = 0 To orList.Count - 1
                            If i > 0 Then
                                sb.Append(", ")
                            End If
                            sb.Append(_ToTimeText(orList(i)))
                        Next

                        sb.Append(" 以外")
                    End If


                Case EMethod.BETWEEN_TIME
                    If Params(0) IsNot Nothing Or Params(1) IsNot Nothing Then
                        sb.Append(fc.Caption + ": " + _ToTimeText(Params(0)) + " ～ " + _ToTimeText(Params(1)))
                    End If

                Case EMethod.LARGER_EQ_TIME
                    If Params(0) IsNot Nothing Then
                        sb.Append(fc.Caption + ": " + _ToTimeText(Params(0)) + " 以降")
                    End If

                Case EMethod.LESS_EQ_TIME
                    If Params(0) IsNot Nothing Then
                        sb.Append(fc.Caption + ": " + _ToTimeText(Params(0)) + " 以前")
                    End If

            End Select

            Return sb.ToString
        End Function
        ''' <summary>
        ''' DATE values go through MCast.ToDateStr; any other value uses ToString, with Nothing
        ''' shown as an empty string.
        ''' </summary>
        Private Function _ToText(type As Fetch.EType, v As Object) As String
            Select Case type
                Case Fetch.EType.DATE
                    Return teltarix.common.Cast.MCast.ToDateStr(v)
                Case Else
                    If v Is Nothing Then
                        Return ""
                    End If
                    Return v.ToString
            End Select
        End Function
        Private Function _ToTimeText(v As Object) As String
            Return teltarix.common.Cast.MCast.ToDateTimeStr(v)
        End Function
    End Class
End Class
