Imports teltarix.common
Imports teltarix.table

''' <summary>
''' Helpers for the property table: the properties behind a field, and sort-key lists written
''' as text ("a,^b": "^" marks a descending key).
''' </summary>
Public Module MPropertyUtil

    ''' <summary>
    ''' The properties shown by the property table that holds the field.
    ''' </summary>
    Public Function GetProperties(ByVal field As UTable.CField) As Properties
        Return DirectCast(field.Table, UPropertyTable).Properties
    End Function

    ''' <summary>
    ''' Nothing or an empty list gives "". Keys are joined with ",".
    ''' </summary>
    Public Function ArrayToStr(ByVal keys As ArrayList) As String
        If keys Is Nothing Then
            Return ""
        End If
        Dim sb As New StringBuilder
        For Each k As Object In keys
            If sb.Length > 0 Then sb.Append(",")
            sb.Append(CStr(k))
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Splits at ",", trims each key and drops empty ones, so "a, ,^b," gives a and ^b. Nothing
    ''' or blank text gives an empty list.
    ''' </summary>
    Public Function StrToArray(ByVal text As String) As ArrayList
        Dim ret As New ArrayList
        If text Is Nothing Then
            Return ret
        End If
        For Each s As String In text.Split(","c)
            Dim t As String = s.Trim()
            If t.Length > 0 Then
                ret.Add(t)
            End If
        Next
        Return ret
    End Function

    ''' <summary>
    ''' The column name of a sort key: "^b" gives "b", "a" stays "a".
    ''' </summary>
    Public Function StripSortKey(ByVal key As Object) As String
        Dim s As String = CStr(key)
        If s Is Nothing Then
            Return Nothing
        End If
        s = s.Trim()
        If s.StartsWith("^") Then
            s = s.Substring(1).Trim()
        End If
        Return s
    End Function

End Module
