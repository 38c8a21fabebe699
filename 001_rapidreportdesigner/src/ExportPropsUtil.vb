Imports jp.co.teltarix.report

''' <summary>
''' 帳票の全要素のプロパティをCSV (Shift_JIS) に書き出します。
''' 1行が1つのプロパティです: 位置, 要素の型, キー, 値 (ハッシュ・リストはJSON)
''' </summary>
Module ExportPropsUtil

    Public Sub Save(ByVal stream As IO.Stream, ByVal reportDesign As ReportDesign)
        ' The writer is flushed but not disposed, so the caller's stream stays open.
        Dim sw As New IO.StreamWriter(stream, System.Text.Encoding.GetEncoding("shift_jis"))
        sw.WriteLine(_Line("位置", "型", "キー", "値"))
        ' The walk starts at the root group with path "group".
        _SaveGroup(sw, reportDesign.Desc("group"), "group")
        sw.Flush()
    End Sub

    Private Sub _SaveGroup(ByVal sw As IO.StreamWriter, ByVal group As Object, ByVal path As String)
        ' A group that is not a Hashtable, or lacks a contents list, writes nothing.
        If Not TypeOf group Is Hashtable OrElse Not TypeOf group("contents") Is ArrayList Then
            Return
        End If
        Dim contents As ArrayList = group("contents")
        For i As Integer = 0 To contents.Count - 1
            Dim content As Hashtable = TryCast(contents(i), Hashtable)
            If content Is Nothing Then Continue For
            ' Paths read like group.contents[0].elements[2], and nested ones like
            ' group.contents[1].group.contents[0].elements[0].
            Dim cpath As String = path & ".contents[" & i & "]"
            If TypeOf content("elements") Is ArrayList Then
                Dim elements As ArrayList = content("elements")
                For j As Integer = 0 To elements.Count - 1
                    Dim element As Hashtable = TryCast(elements(j), Hashtable)
                    If element Is Nothing Then Continue For
                    ' "type" is left out of the keys because it has its own column on every row;
                    ' the rest are sorted ordinally so rows come out in a fixed order whatever the
                    ' Hashtable order.
                    Dim keys As New List(Of String)
                    For Each key As String In element.Keys
                        If key <> "type" Then keys.Add(key)
                    Next
                    keys.Sort(StringComparer.Ordinal)
                    For Each key As String In keys
                        sw.WriteLine(_Line(cpath & ".elements[" & j & "]", element("type"), key, _ToText(element(key))))
                    Next
                Next
            End If
            ' A content's nested group follows its own elements.
            _SaveGroup(sw, content("group"), cpath & ".group")
        Next
    End Sub

    ''' <summary>
    ''' Nothing becomes an empty cell, hashes and lists become JSON, and anything else goes through
    ''' CStr.
    ''' </summary>
    Private Function _ToText(ByVal v As Object) As String
        If v Is Nothing Then
            Return ""
        End If
        If TypeOf v Is Hashtable OrElse TypeOf v Is ArrayList Then
            Return Newtonsoft.Json.JsonConvert.SerializeObject(v)
        End If
        Return CStr(v)
    End Function

    Private Function _Line(ByVal ParamArray values() As String) As String
        Dim cells As New List(Of String)
        For Each v As String In values
            ' Every cell is quoted and inner quotes are doubled: a"b becomes "a""b", and Nothing
            ' becomes "".
            cells.Add("""" & If(v, "").Replace("""", """""") & """")
        Next
        Return String.Join(",", cells)
    End Function

End Module
