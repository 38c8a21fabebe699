' Holds the ordered list of filter conditions and turns it into SQL, a readable summary and a
' serializable form. SetSql and GetText walk the enabled rows in order and share one grouping
' rule: a row whose JoinType is OR opens a group, later OR rows join it, and the next AND row is
' added to the group and closes it. Rows outside any group stand alone. GetParam writes each row
' as a Hashtable, and Load rebuilds rows from that shape, resolving columns through the runner and
' a ConditionCols map. _ValueToDesc and _DescToValue convert date values to text and back.
Imports System.Text

Partial Public Class Conditions
    Inherits List(Of Conditions.Col)

    ''' <summary>
    ''' Appends each fragment with a leading " and ", so sb must already end where an "and" can
    ''' follow. Example: rows A(AND), B(OR), C(OR), D(AND), E(AND) produce " and A", " and (B or C
    ''' or D)", " and E". Empty fragments are dropped, but an empty OR row still opens a group.
    ''' </summary>
    Public Sub SetSql(
                     runner As Runner,
                     ByVal sg As SQLGap,
                     ByVal sb As StringBuilder
                     )

        Dim orList As List(Of String) = Nothing

        For Each cond As Col In Me
            ' Disabled rows are skipped before their fragment is built, so they neither open nor
            ' close an OR group.
            If Not cond.Enabled Then
                Continue For
            End If

            Dim s As String = cond.GetSql(runner, sg)

            If orList Is Nothing Then
                Select Case cond.JoinType
                    Case EJoinType.AND
                        If String.IsNullOrEmpty(s) Then
                            Continue For
                        End If
                        sb.Append(" and ")
                        sb.AppendLine(s)

                    Case EJoinType.OR
                        orList = New List(Of String)
                        If String.IsNullOrEmpty(s) Then
                            Continue For
                        End If
                        orList.Add(s)


                End Select
            Else
                Select Case cond.JoinType
                    Case EJoinType.AND
                        If Not String.IsNullOrEmpty(s) Then
                            orList.Add(s)
                        End If
                        ' The AND row that closes a group is written inside the group, not as a
                        ' separate " and " term.
                        _SetSql_Or(orList, sb)
                        orList = Nothing

                    Case EJoinType.OR
                        If Not String.IsNullOrEmpty(s) Then
                            orList.Add(s)
                        End If
                End Select
            End If
        Next

        ' A group still open at the end of the list is flushed here.
        If orList IsNot Nothing Then
            _SetSql_Or(orList, sb)
        End If
    End Sub
    ''' <summary>
    ''' An empty group writes nothing, and a single entry becomes a plain " and " term. Two or more
    ''' entries are wrapped in parentheses, one per line, joined by " or ".
    ''' </summary>
    Private Sub _SetSql_Or(ByVal orList As List(Of String), sb As StringBuilder)
        If orList.Count = 1 Then
            sb.Append(" and ")
            sb.AppendLine(orList(0))
        ElseIf orList.Count > 1 Then
            sb.AppendLine(" and (")
            For i As Integer = 0 To orList.Count - 1
                If i > 0 Then
                    sb.Append(" or ")
                End If
                sb.AppendLine(orList(i))
            Next
            sb.AppendLine(") ")
        End If
    End Sub

    ''' <summary>
    ''' Uses the same grouping as SetSql but produces readable lines. firstText is set after text is
    ''' written. It makes the next non-empty condition text be preceded by a line ending in the
    ''' fixed joining word, and it is cleared until the next write.
    ''' </summary>
    Public Function GetText(runner As Runner) As String
        Dim sb As New StringBuilder
        Dim orList As List(Of String) = Nothing

        Dim firstText As Boolean = False
        For i As Integer = 0 To Count - 1
            Dim cond As Col = Item(i)
            If cond.Enabled Then
                Dim s As String = cond.GetText(runner)

                ' The separator is emitted as soon as a non-empty text arrives, even if that text
                ' is only collected into an OR group and written later.
                If Not String.IsNullOrEmpty(s) Then
                    If firstText Then
                        sb.AppendLine(" かつ")
                        firstText = False
                    End If
                End If

                If orList Is Nothing Then
                    Select Case cond.JoinType
                        Case EJoinType.AND
                            If String.IsNullOrEmpty(s) Then
                                Continue For
                            End If
                            sb.Append(s)
                            firstText = True

                        Case EJoinType.OR
                            orList = New List(Of String)
                            If String.IsNullOrEmpty(s) Then
                                Continue For
                            End If
                            orList.Add(s)


                    End Select
                Else
                    Select Case cond.JoinType
                        Case EJoinType.AND
                            If Not String.IsNullOrEmpty(s) Then
                                orList.Add(s)
                            End If
                            If orList.Count > 0 Then
                                _SetText_Or(orList, sb)
                                firstText = True
                            End If
                            orList = Nothing

                        Case EJoinType.OR
                            If Not String.IsNullOrEmpty(s) Then
                                orList.Add(s)
                            End If
                    End Select
                End If
            End If
        Next


        If orList IsNot Nothing Then
            _SetText_Or(orList, sb)
        End If

        Return sb.ToString
    End Function
    ''' <summary>
    ''' A single entry is written as is. Several entries are written as "( A または", then "  B ) ",
    ''' with each entry except the last ending in a line break. An empty list writes nothing,
    ''' because the loop body never runs.
    ''' </summary>
    Private Sub _SetText_Or(ByVal orList As List(Of String), sb As StringBuilder)
        If orList.Count = 1 Then
            sb.Append(orList(0))
        Else
            For i As Integer = 0 To orList.Count - 1
                If i = 0 Then
                    sb.Append("( ")
                Else
                    sb.Append("  ")
                End If
                sb.Append(orList(i))

                If i < orList.Count - 1 Then
                    sb.AppendLine(" または")
                Else
                    sb.Append(" ) ")
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Serializes every row, enabled or not, as a Hashtable with the keys name, enabled, method,
    ''' join_type and params, the same keys Load reads. Nothing entries in Params stay Nothing.
    ''' </summary>
    Public Function GetParam() As ArrayList
        Dim al As New ArrayList

        For Each c As Col In Me
            Dim h As New Hashtable

            ' Set for the *_TIME methods, so that date values keep their time part when converted
            ' to text.
            Dim timeCol As Boolean = False

            h("name") = c.FetchCol.Name
            h("enabled") = c.Enabled

            Select Case c.Method
                Case EMethod.EQ
                    h("method") = "eq"



                Case EMethod.NOTEQ
                    h("method") = "noteq"

                Case EMethod.LIKE
                    h("method") = "like"

                Case EMethod.NOTLIKE
                    h("method") = "notlike"

                Case EMethod.BETWEEN
                    h("method") = "between"

                Case EMethod.LARGER_EQ
                    h("method") = "larger_eq"


                Case EMethod.LESS_EQ
                    h("method") = "less_eq"


                Case EMethod.ISNULL
                    h("method") = "isnull"

                Case EMethod.NOTNULL
                    h("method") = "notnull"

                Case EMethod.EQ_TIME
                    h("method") = "eq_time"
                    timeCol = True


                Case EMethod.NOTEQ_TIME
                    h("method") = "noteq_time"

                    timeCol = True

                Case EMethod.BETWEEN_TIME
                    h("method") = "between_time"
                    timeCol = True


                Case EMethod.LARGER_EQ_TIME
                    h("method") = "larger_eq_time"
                    timeCol = True


                Case EMethod.LESS_EQ_TIME
                    h("method") = "less_eq_time"
                    timeCol = True

            End Select

            Dim ps As New ArrayList
            For Each p As Object In c.Params
                ps.Add(_ValueToDesc(p, c.FetchCol.Type, timeCol))
            Next

            Select Case c.JoinType
                Case EJoinType.AND
                    h("join_type") = "and"

                Case EJoinType.OR
                    h("join_type") = "or"
            End Select

            h("params") = ps

            al.Add(h)
        Next

        Return al
    End Function
    ''' <summary>
    ''' Reads the entries under the "db_build" key and appends them to this list without clearing
    ''' it. An entry is skipped when the runner does not find its name or the ConditionCols map
    ''' lacks it. Alias and ColName come from that map, not from the saved entry.
    ''' </summary>
    Public Sub Load(param As Hashtable, runner As Runner)

        If param.ContainsKey("db_build") Then

            Dim condCols As New ConditionCols
            condCols.Setup(runner)
            For Each h As Hashtable In DirectCast(param("db_build"), IEnumerable)

                Dim fetchCol As Fetch.Col = runner.Instance.Cols.GetByName(CStr(h("name")))

                If fetchCol IsNot Nothing Then

                    ' A column missing from the condition map is skipped. Entries after it
                    ' are still read.
                    If Not condCols.Map.ContainsKey(fetchCol.Name) Then
                        Continue For
                    End If


                    ' An unknown or missing method string leaves the default EQ.
                    Dim method As EMethod = EMethod.EQ
                    Select Case h("method")
                        Case "eq"
                            method = EMethod.EQ

                        Case "noteq"
                            method = EMethod.NOTEQ

                        Case "like"
                            method = EMethod.LIKE

                        Case "notlike"
                            method = EMethod.NOTLIKE

                        Case "between"
                            method = EMethod.BETWEEN

                        Case "larger_eq"
                            method = EMethod.LARGER_EQ

                        Case "less_eq"
                            method = EMethod.LESS_EQ

                        Case "isnull"
                            method = EMethod.ISNULL

                        Case "notnull"
                            method = EMethod.NOTNULL

                        Case "eq_time"
                            method = EMethod.EQ_TIME

                        Case "noteq_time"
                            method = EMethod.NOTEQ_TIME

                        Case "between_time"
                            method = EMethod.BETWEEN_TIME

                        Case "larger_eq_time"
                            method = EMethod.LARGER_EQ_TIME

                        Case "less_eq_time"
                            method = EMethod.LESS_EQ_TIME
                    End Select


                    ' Any join_type other than "or" loads as AND.
                    Dim joinType As EJoinType = EJoinType.AND
                    If h("join_type") = "or" Then
                        joinType = EJoinType.OR
                    End If


                    Dim conditionCol As ConditionCols.Col = condCols.Map(fetchCol.Name)

                    Dim cond As Conditions.Col = New Conditions.Col(
                                    h("enabled"),
                                    conditionCol.[Alias],
                                    conditionCol.ColName,
                                    fetchCol,
                                    method,
                                    joinType)


                    ' Saved values are parsed back using the column's type. Values that cannot be
                    ' parsed become Nothing, which GetSql then treats as an empty value.
                    For Each p As Object In DirectCast(h("params"), IEnumerable)
                        cond.Params.Add(_DescToValue(p, fetchCol.Type))
                    Next

                    Add(cond)

                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Dates become "yyyy/MM/dd", or "yyyy/MM/dd HH:mm:ss" for time methods, formatted with the
    ''' current culture. Other values pass through unchanged.
    ''' </summary>
    Private Shared Function _ValueToDesc(ByVal v As Object, ByVal t As Fetch.EType, ByVal time As Boolean) As Object
        If v Is Nothing Then
            Return Nothing
        End If

        Select Case t
            Case Fetch.EType.DATE
                If time Then
                    Return CDate(v).ToString("yyyy/MM/dd HH:mm:ss")
                End If

                Return CDate(v).ToString("yyyy/MM/dd")

            Case Else
                Return v
        End Select
    End Function

    ''' <summary>
    ''' Tries the date-and-time format first, then the date-only one, so text from either
    ''' _ValueToDesc branch reads back. Any other text, or any exception, yields Nothing. Non-date
    ''' values are returned unchanged.
    ''' </summary>
    Private Shared Function _DescToValue(ByVal v As Object, ByVal t As Fetch.EType) As Object
        If v Is Nothing Then
            Return Nothing
        End If

        Try
            Select Case t
                Case Fetch.EType.DATE
                    Dim d As Date
                    If Date.TryParseExact(CStr(v), "yyyy/MM/dd HH:mm:ss", Nothing, Globalization.DateTimeStyles.None, d) Then
                        Return d
                    ElseIf Date.TryParseExact(CStr(v), "yyyy/MM/dd", Nothing, Globalization.DateTimeStyles.None, d) Then
                        Return d
                    End If
                    Return Nothing

                Case Else
                    Return v
            End Select
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Enum EMethod
        EQ ' eq
        NOTEQ ' noteq
        [LIKE] ' like
        NOTLIKE ' notlike
        BETWEEN ' between
        LARGER_EQ ' larger_eq
        LESS_EQ ' less_eq

        ISNULL ' isnull
        NOTNULL ' notnull

        EQ_TIME ' eq time
        NOTEQ_TIME ' noteq time
        BETWEEN_TIME ' between time
        LARGER_EQ_TIME ' larger_eq time
        LESS_EQ_TIME ' less_eq time
    End Enum

    Public Enum EJoinType
        [AND] ' and
        [OR] ' or
    End Enum

End Class
