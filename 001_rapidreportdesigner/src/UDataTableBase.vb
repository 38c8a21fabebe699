Imports teltarix.table

''' <summary>
''' Grid of records typed in by the user: columns of the typed-in source (FmSetupEditCols) and, through
''' UDataTable, the rows of data (FmFetchEdit). Records are added after the focused record and the
''' focused record is removed.
''' </summary>
Public Class UDataTableBase
    Inherits UInputTable

    ''' <summary>
    ''' Inserts one record after the focused record of Content, or appends it when no record of Content
    ''' has focus. The new record takes the focus in the same field, or else in its first selectable
    ''' field.
    ''' </summary>
    Public Overridable Function AddRecord() As UTable.CRecord
        Dim rec As UTable.CRecord
        Dim key As Object = Nothing
        Using Me.RenderBlock()
            Dim focusRec As UTable.CRecord = Me._FocusContentRecord()
            If focusRec Is Nothing Then
                rec = Me.Content.AddRecord()
            Else
                key = Me.FocusField.Key
                rec = Me.Content.InsertRecord(focusRec.Index + 1)
            End If
            Me._FocusRecord(rec, key)
        End Using
        Return rec
    End Function

    ''' <summary>
    ''' Removes the focused record of Content; without one nothing happens. The focus moves to the
    ''' record that takes its place, or to the new last record.
    ''' </summary>
    Public Overridable Sub RemoveRecord()
        Dim focusRec As UTable.CRecord = Me._FocusContentRecord()
        If focusRec Is Nothing Then
            Return
        End If
        Dim key As Object = Me.FocusField.Key
        Dim i As Integer = focusRec.Index
        Using Me.RenderBlock()
            Me.Content.RemoveRecord(focusRec)
            If i >= Me.Content.Records.Count Then
                i = Me.Content.Records.Count - 1
            End If
            If i >= 0 Then
                Me._FocusRecord(Me.Content.Records(i), key)
            End If
        End Using
    End Sub

    Private Function _FocusContentRecord() As UTable.CRecord
        If Me.FocusField Is Nothing OrElse Me.FocusField.Record.Content IsNot Me.Content Then
            Return Nothing
        End If
        Return Me.FocusField.Record
    End Function

    Private Sub _FocusRecord(rec As UTable.CRecord, key As Object)
        If key IsNot Nothing AndAlso rec.Fields.ContainsKey(key) Then
            rec.Fields(key).Focus()
            Return
        End If
        For Each f As UTable.CField In rec.Fields.Values
            If f.Desc.Layout IsNot Nothing AndAlso f.Desc.Layout.Col >= Me.NotSelectableCols Then
                f.Focus()
                Return
            End If
        Next
    End Sub

End Class
