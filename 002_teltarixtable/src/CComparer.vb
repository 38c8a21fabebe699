' Orders record indices for List.Sort by the value of one field key, so a content can sort a list
' of positions and then rebuild its record list from them. Init must be called first, because it
' stores the record list, the key and the order that Compare reads. Records that lack the key sort
' before records that have it. Empty strings count as null, and NullRule decides where nulls go.
' Ties fall back to index order, which keeps the result stable even though List.Sort is not
' stable.
Imports System.Collections.Generic

Partial Public Class UTable

    Public Class CComparer
        Implements IComparer(Of Integer)

        ''' <summary>
        ''' Decides where null or empty values sort. ASCEND and DESCEND follow the requested order,
        ''' while the _ALWAYS variants ignore it.
        ''' </summary>
        Public NullRule As ECompareNullRule = ECompareNullRule.ASCEND
        Protected records As List(Of CRecord)
        Protected key As Object
        Protected order As CSortState.EOrder

        Public Sub Init(ByVal records As List(Of CRecord), ByVal key As Object, ByVal order As CSortState.EOrder)
            Me.records = records
            Me.key = key
            Me.order = order

        End Sub

        ''' <summary>
        ''' Index tie-breaks make equal items compare by position, so the sort keeps their original
        ''' order. For example, if index 0 holds "b" and index 1 holds "" with NullRule ASCEND and
        ''' order ASCEND, the empty string becomes Nothing, nullResult returns True, and
        ''' Compare(0,1) returns 1, so the empty record goes first.
        ''' </summary>
        Public Overridable Function Compare(ByVal x As Integer, ByVal y As Integer) As Integer Implements System.Collections.Generic.IComparer(Of Integer).Compare
            If x = y Then
                Return 0
            End If
            Dim r1 As CRecord = records(x)
            Dim r2 As CRecord = records(y)
            ' A record without the key sorts before one that has it. When both lack it, index
            ' order decides.
            If Not r1.Fields.ContainsKey(key) Or Not r2.Fields.ContainsKey(key) Then
                If r1.Fields.ContainsKey(key) Then
                    Return 1
                ElseIf r2.Fields.ContainsKey(key) Then
                    Return -1
                ElseIf x < y Then
                    Return -1
                Else
                    Return 1
                End If
            End If
            Dim v1 As Object = records(x).Fields(key).Value
            Dim v2 As Object = records(y).Fields(key).Value

            ' Empty strings are treated exactly like Nothing, so they follow the null placement
            ' rule.
            If TypeOf (v1) Is String AndAlso String.IsNullOrEmpty(v1) Then
                v1 = Nothing
            End If
            If TypeOf (v2) Is String AndAlso String.IsNullOrEmpty(v2) Then
                v2 = Nothing
            End If
            If v1 Is Nothing Or v2 Is Nothing Then
                If v1 Is Nothing And v2 IsNot Nothing Then
                    If nullResult() Then
                        Return -1
                    Else
                        Return 1
                    End If
                ElseIf v1 IsNot Nothing And v2 Is Nothing Then
                    If nullResult() Then
                        Return 1
                    Else
                        Return -1
                    End If
                Else
                    If x < y Then
                        Return -1
                    Else
                        Return 1
                    End If
                End If
            Else
                ' Late-bound equality is used, so values of different runtime types are compared
                ' by Visual Basic's operator rules.
                If v1 = v2 Then
                    If x < y Then
                        Return -1
                    Else
                        Return 1
                    End If
                Else
                    If TypeOf (v1) Is String Then
                        ' Strings use String.CompareTo, and the sign is negated for a descending
                        ' sort.
                        Select Case order
                            Case CSortState.EOrder.ASCEND
                                Return CType(v1, String).CompareTo(v2)
                            Case CSortState.EOrder.DESCEND
                                Return -CType(v1, String).CompareTo(v2)
                        End Select
                    End If

                    Select Case order
                        Case CSortState.EOrder.ASCEND
                            If v1 < v2 Then
                                Return -1
                            Else
                                Return 1
                            End If
                        Case CSortState.EOrder.DESCEND
                            If v1 > v2 Then
                                Return -1
                            Else
                                Return 1
                            End If
                    End Select
                End If
            End If

            ' Reached only when order matches neither Select branch.
            Return 0
        End Function

        ''' <summary>
        ''' True means a null value sorts first. Under ASCEND it does so for ascending sorts and
        ''' goes last for descending ones, so nulls behave as the smallest value. DESCEND is the
        ''' reverse.
        ''' </summary>
        Private Function nullResult() As Boolean
            Select Case NullRule
                Case ECompareNullRule.ASCEND
                    Select Case order
                        Case CSortState.EOrder.ASCEND
                            Return True
                        Case CSortState.EOrder.DESCEND
                            Return False
                    End Select

                Case ECompareNullRule.DESCEND
                    Select Case order
                        Case CSortState.EOrder.ASCEND
                            Return False
                        Case CSortState.EOrder.DESCEND
                            Return True
                    End Select

                Case ECompareNullRule.ASCEND_ALWAYS
                    Return True
                Case ECompareNullRule.DESCEND_ALWAYS
                    Return False
            End Select
        End Function
    End Class

End Class
