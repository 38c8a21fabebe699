' Holds a list of records and maintains its layout cache, its sorting, its focus navigation and
' its undo recording. updateLayoutCache walks the records, passing the running top position, the
' previous record and the height by reference, so records in nested contents link into one layout
' chain. Changes to the record list run inside the table's RenderBlock and then invalidate the
' top-level content's layout cache. Undo entries are recorded before a change is applied. Nested
' contents forward them to their parent wrapped in CChildModify, so every entry reaches the table.
#Region "Imports"
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms
#End Region
Partial Public Class UTable : Inherits Control

    Partial Public Class CContent

#Region "Declare"
#End Region

#Region "parts"
        Public Class CLayoutCache
            Public RowsSize As Integer
            Public TopRecord As CRecord
            Public LastRecord As CRecord
            ''' <summary>
            ''' Parallel lists. Each row at position i in SelectableRows belongs with the value at
            ''' position i in SelectableRowsPos.
            ''' </summary>
            Public SelectableRows As List(Of UTable.CGrid)
            Public SelectableRowsPos As List(Of Integer)
        End Class

#End Region

#Region "Update"
        ''' <summary>
        ''' Visibility is ANDed with this content's own Visible flag, so a hidden content hides all
        ''' its records. The returned record is the last one linked, which lets the caller continue
        ''' the chain.
        ''' </summary>
        Friend Function updateLayoutCache(ByRef top As Integer, ByRef prevRecord As CRecord _
                                          , ByVal visible As Boolean, ByRef height As Integer) As CRecord
            Me.LayoutCache.RowsSize = 0
            Me.LayoutCache.TopRecord = Nothing
            Me.LayoutCache.LastRecord = Nothing

            Me.LayoutCache.SelectableRows = New List(Of UTable.CGrid)()
            Me.LayoutCache.SelectableRowsPos = New List(Of Integer)()


            Dim vs As Boolean = visible AndAlso Me.Visible
            Dim row_be As Integer = 0
            For Each r As CRecord In Me.Records
                r.updateCache(top, prevRecord, vs, row_be, height)
                Me.LayoutCache.RowsSize += r.LayoutCache.EntireRowsSize
                row_be += 1
            Next

            Return prevRecord
        End Function
#End Region

#Region "Get Element"
        ''' <summary>
        ''' Returns the column at the right edge of the field's layout region for that key.
        ''' </summary>
        Public Function Col(ByVal key As Object) As UTable.CGrid
            Return Me.Table.Cols(RecordProvider.FieldDescs(key).Layout.RightCol())
        End Function

#End Region

#Region "DataModel"
        Public Function ParentContent() As UTable.CContent
            If Me.ParentRecord IsNot Nothing Then
                Return Me.ParentRecord.Content
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' The undo entry is added before anything is cleared, so it can capture the records first.
        ''' Focus inside this content is dropped and an open editor is finished, so neither refers
        ''' to a removed record.
        ''' </summary>
        Public Sub ClearRecord()
            If Me.Table.UndoBufferEnabled Then
                addModify(New CClearRecordModify(Me))
            End If

            Using Me.Table.RenderBlock()
                If Me.Table.Editor IsNot Nothing Then
                    Me.Table.FinishEdit()
                End If

                If Me.Table.FocusField IsNot Nothing _
                    AndAlso Me.IsChild(Me.Table.FocusField) Then
                    Me.Table.FocusField = Nothing
                End If

                Me.LastAddedRecord = Nothing
                Me.Records.Clear()
                ' Only the table's root content resets the table-wide sort state.
                If Me Is Me.Table.Content Then
                    Me.Table.SortState.Field = Nothing
                End If
                Me.TopLevelContent().LayoutCacheInvalid = True
            End Using
        End Sub

        Public Sub MoveRecord(ByVal i1 As Integer, ByVal i2 As Integer)
            MoveRecord(Me.Records(i1), i2)
        End Sub

        ''' <summary>
        ''' The record is removed and then reinserted, so i is an index in the list after removal.
        ''' An i at or past Count appends the record. Example: moving a within [a,b,c] to index 2
        ''' gives [b,c,a], and the same result comes from i = 3.
        ''' </summary>
        Public Sub MoveRecord(ByVal r As CRecord, ByVal i As Integer)
            If Me.Table.UndoBufferEnabled Then
                addModify(New CMoveRecordModify(r, i))
            End If

            Using Me.Table.RenderBlock()
                If i < Me.Records.Count Then
                    Me.Records.Remove(r)
                    Me.Records.Insert(i, r)
                Else
                    Me.Records.Remove(r)
                    Me.Records.Add(r)
                End If
                Me.TopLevelContent().LayoutCacheInvalid = True
                r.raiseMoved()
            End Using
        End Sub

        ''' <summary>
        ''' True when the field lies in this content or anywhere below it in nested record contents.
        ''' </summary>
        Public Function IsChild(ByVal field As CField) As Boolean
            If field.Content Is Me Then
                Return True
            Else
                Return IsChild(field.Record)
            End If
        End Function

        Public Function IsChild(ByVal record As CRecord) As Boolean
            If record.Content Is Me Then
                Return True
            Else
                Return IsChild(record.Content)
            End If
        End Function

        ''' <summary>
        ''' Only proper ancestors are checked. It walks up through ParentContent, so content Is Me
        ''' alone returns False.
        ''' </summary>
        Public Function IsChild(ByVal content As CContent) As Boolean
            Dim c As CContent = content.ParentContent()

            Do While c IsNot Nothing
                If c Is Me Then
                    Return True
                End If
                c = c.ParentContent()
            Loop
            Return False
        End Function
#End Region

#Region "Sort"

        Public Sub Sort(ByVal key As Object)
            Sort(key, CSortState.EOrder.ASCEND)
        End Sub

        ''' <summary>
        ''' A comparer set on the field's descriptor wins over the table's default comparer.
        ''' </summary>
        Public Sub Sort(ByVal key As Object, ByVal Order As CSortState.EOrder)
            Dim comparer As CComparer = Table.Comparer
            If RecordProvider IsNot Nothing _
                AndAlso RecordProvider.FieldDescs.ContainsKey(key) _
                AndAlso RecordProvider.FieldDescs(key).Comparer IsNot Nothing Then
                comparer = RecordProvider.FieldDescs(key).Comparer
            End If
            Call Sort(key, Order, comparer)
        End Sub

        ''' <summary>
        ''' Sorts a list of index positions rather than the records themselves. The comparer reads
        ''' the records through the list passed to Init. The same permutation is stored for undo and
        ''' then used to rebuild Records in the new order. The comparer's stored state is replaced
        ''' on every call.
        ''' </summary>
        Public Sub Sort(ByVal key As Object, ByVal order As CSortState.EOrder, ByVal comparer As CComparer)

            Dim sortTable As New List(Of Integer)(Records.Count)
            For i As Integer = 0 To Records.Count - 1
                sortTable.Add(i)
            Next
            comparer.Init(Records, key, order)
            sortTable.Sort(comparer)


            If Me.Table.UndoBufferEnabled Then
                addModify(New CSortModify(sortTable))
            End If
            Using Me.Table.RenderBlock()

                Dim oldRecords As List(Of CRecord) = Records
                Records = New List(Of CRecord)
                For i As Integer = 0 To sortTable.Count - 1
                    Records.Add(oldRecords(sortTable(i)))
                Next
                Me.TopLevelContent().LayoutCacheInvalid = True

                raiseSorted(key)

                If Me.Table.Setting.AutoScrollOnSorted _
                    AndAlso Me.Table.FocusField IsNot Nothing Then
                    ' The layout is refreshed first so that the focus field's rectangle reflects
                    ' the new order before scrolling to it.
                    Me.Table.UpdateLayout()
                    Me.Table.VScrollTo(Me.Table.FocusField.GetRectangle())
                End If
            End Using
        End Sub

#End Region

#Region "Focus"
        ''' <summary>
        ''' Walks records in layout order from TopRecord and returns the first record's default
        ''' field, skipping records that have none.
        ''' </summary>
        Public Function DefaultField() As CField
            Dim r As CRecord = LayoutCache.TopRecord

            Do While r IsNot Nothing
                Dim f As UTable.CField = r.DefaultField()
                If f IsNot Nothing Then
                    Return f
                Else
                    r = r.LayoutCache.NextRecord
                End If
            Loop

            Return Nothing
        End Function

        ''' <summary>
        ''' Descends to the deepest last child record, then walks backwards through PrevRecord until
        ''' some record provides a last field.
        ''' </summary>
        Public Function LastField() As CField
            Dim r As CRecord = LayoutCache.LastRecord
            If r IsNot Nothing Then

                Do While r.Child IsNot Nothing AndAlso r.Child.LayoutCache.LastRecord IsNot Nothing
                    r = r.Child.LayoutCache.LastRecord
                Loop

                Do While r IsNot Nothing
                    Dim f As CField = r.LastField()
                    If f IsNot Nothing Then
                        Return f
                    Else
                        r = r.LayoutCache.PrevRecord
                    End If
                Loop
            End If
            Return Nothing
        End Function


        ''' <summary>
        ''' When focus is inside this content, it moves to the parent record's default field if
        ''' there is one and is cleared otherwise.
        ''' </summary>
        Friend Sub focusEscape()
            If Me.Table.FocusField IsNot Nothing _
                  AndAlso Me.IsChild(Me.Table.FocusField) Then
                If Me.ParentRecord IsNot Nothing Then
                    Dim ff As CField = Me.ParentRecord.DefaultField()
                    If ff IsNot Nothing Then
                        Me.Table.FocusField = ff
                        Return
                    End If
                End If

                Me.Table.FocusField = Nothing
            End If

        End Sub


        Public Sub Clear()
            Clear(True)
        End Sub

        Public Sub Clear(ByVal recursive As Boolean)
            Using Me.Table.RenderBlock()
                For Each r As CRecord In Me.Records
                    r.Clear(recursive)
                Next
            End Using
        End Sub

#End Region

#Region "event"
        Public Delegate Sub ValidatedEventHandler(ByVal content As UTable.CContent, ByVal key As Object)
        ''' <summary>
        ''' Each raise helper fires this content's own event first and then the matching table-wide
        ''' event.
        ''' </summary>
        Friend Sub raiseValidated(ByVal key As Object)
            RaiseEvent Validated(Me, key)
            Me.Table.raiseContentValidated(Me, key)
        End Sub

        Public Delegate Sub EnterEventHandler(ByVal content As UTable.CContent)
        Friend Sub raiseEnter()
            RaiseEvent [Enter](Me)
            Me.Table.raiseContentEnter(Me)
        End Sub

        Public Delegate Sub SortedEventHandler(ByVal content As UTable.CContent, ByVal key As Object)
        Friend Sub raiseSorted(ByVal key As Object)
            RaiseEvent Sorted(Me, key)
            Me.Table.raiseSorted(Me, key)
        End Sub
#End Region

#Region "undo_buf"


        ''' <summary>
        ''' Nested contents wrap the entry with their parent record and pass it up, so only the root
        ''' content hands entries to the table.
        ''' </summary>
        Friend Sub addModify(ByVal modify As IModify)
            If Me.ParentRecord IsNot Nothing Then
                Me.ParentContent().addModify(New CChildModify(Me.ParentRecord, modify))
            Else
                Me.Table.addModify(Me, modify)
            End If
        End Sub
#End Region


    End Class

End Class
