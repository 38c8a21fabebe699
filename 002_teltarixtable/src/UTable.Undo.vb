Partial Public Class UTable
    Inherits Control

    ''' <summary>
    ''' One change of a content that can be undone and redone. The content passed in is the one the
    ''' change was recorded on (the top-level content; child changes are wrapped by CChildModify).
    ''' </summary>
    Public Interface IModify
        Sub Redo(ByVal content As CContent)
        Sub Undo(ByVal content As CContent)
    End Interface

    ''' <summary>
    ''' A change together with the content it applies to: one entry of an undo step.
    ''' </summary>
    Public Class CModifyContainer
        Public Content As CContent
        Public Modify As IModify
        Public Sub New(ByVal content As CContent, ByVal modify As IModify)
            Me.Content = content
            Me.Modify = modify
        End Sub
    End Class

    ''' <summary>
    ''' A snapshot of a content's records: the values of their undo-enabled fields and, below them,
    ''' their child contents. Undo puts the records back in place of what the content holds.
    ''' </summary>
    Public Class CContentModifyBuffer
        Public Records As New List(Of CRemoveRecordModify)()

        Public Sub New(ByVal content As CContent)
            For Each r As CRecord In content.Records
                Me.Records.Add(New CRemoveRecordModify(r))
            Next
        End Sub

        Public Sub Undo(ByVal content As CContent)
            content.Records.Clear()
            content.LastAddedRecord = Nothing
            For Each m As CRemoveRecordModify In Me.Records
                m.Undo(content)
            Next
            content.TopLevelContent().LayoutCacheInvalid = True
        End Sub
    End Class

    Partial Public Class CSortModify
        ''' <summary>
        ''' Puts each record back at the old index it came from.
        ''' </summary>
        Public Sub Undo(ByVal content As teltarix.table.UTable.CContent) Implements IModify.Undo
            If (RecordIndexss.Count = content.Records.Count) Then
                Dim sorted As List(Of CRecord) = content.Records
                Dim restored(sorted.Count - 1) As CRecord
                For i As Integer = 0 To RecordIndexss.Count - 1
                    restored(RecordIndexss(i)) = sorted(i)
                Next
                content.Records = New List(Of CRecord)(restored)
                content.Table.SortState.Field = Nothing
                content.TopLevelContent().LayoutCacheInvalid = True
            End If
        End Sub
    End Class

End Class
