Imports Newtonsoft.Json
Imports teltarix.common.Json

''' <summary>
''' 帳票定義・要素をJSONテキストに書き出します。ハッシュのキーはtypeを先頭に名前順で並べます。
''' </summary>
Module WriteUtil

    ''' <summary>
    ''' The whole report, indented. The writer's other settings (QuoteName) are kept.
    ''' </summary>
    Public Sub WriteReport(ByVal w As JsonWriter, ByVal desc As Hashtable)
        ' Indentation is set only here; WriteArray sets Formatting.None on its own writers, so its
        ' entries stay on one line.
        w.Formatting = Formatting.Indented
        _WriteNode(w, desc)
        w.Flush()
    End Sub

    ''' <summary>
    ''' A list of hashes for editing as text: one entry on each line.
    ''' </summary>
    Public Sub WriteArray(ByVal sw As IO.TextWriter, ByVal desc As ArrayList)
        sw.WriteLine("[")
        If desc IsNot Nothing Then
            For i As Integer = 0 To desc.Count - 1
                Dim sb As New StringBuilder
                ' Each entry gets its own writer over a StringBuilder, with unquoted names and no
                ' indentation, so it comes out as a single line. The Using block ends the writer
                ' before sb is read.
                Using w As New JsonTextWriter(New IO.StringWriter(sb))
                    w.QuoteName = False
                    w.Formatting = Formatting.None
                    _WriteNode(w, desc(i))
                End Using
                sw.Write("  ")
                sw.Write(sb.ToString())
                ' The comma goes after every entry except the last. A Nothing or empty list gives
                ' only the "[" and "]" lines.
                If i < desc.Count - 1 Then
                    sw.Write(",")
                End If
                sw.WriteLine()
            Next
        End If
        sw.WriteLine("]")
        sw.Flush()
    End Sub

    ''' <summary>
    ''' The elements of a content, one element on each line.
    ''' </summary>
    Public Sub WriteElements(ByVal sw As IO.TextWriter, ByVal desc As ArrayList)
        WriteArray(sw, desc)
    End Sub

    Private Sub _WriteNode(ByVal w As JsonWriter, ByVal data As Object)
        If TypeOf data Is Hashtable Then
            Dim h As Hashtable = data
            Dim keys As New List(Of String)
            ' Keys are typed as String here, so a Hashtable with a key of any other type throws an
            ' InvalidCastException during this loop.
            For Each key As String In h.Keys
                keys.Add(key)
            Next
            ' The ordinal sort makes key order independent of culture, and then "type" is moved to
            ' the front if it is present. Example: the keys width, type and Name come out as type,
            ' Name, width, because ordinal order puts uppercase before lowercase.
            keys.Sort(StringComparer.Ordinal)
            If keys.Remove("type") Then
                keys.Insert(0, "type")
            End If
            w.WriteStartObject()
            For Each key As String In keys
                w.WritePropertyName(key)
                _WriteNode(w, h(key))
            Next
            w.WriteEndObject()
        ElseIf TypeOf data Is ArrayList Then
            w.WriteStartArray()
            For Each v As Object In data
                _WriteNode(w, v)
            Next
            w.WriteEndArray()
        Else
            ' Values that are neither a Hashtable nor an ArrayList go to aux.MJsonAux.WriteNode,
            ' which takes the value first and the writer second.
            aux.MJsonAux.WriteNode(data, w)
        End If
    End Sub

End Module
