' Merges runs of equal values in vertically merged fields across consecutive records so they draw
' as a single cell. Update is called record by record in layout order. It starts a new run when a
' field breaks from the current run's top and scans forward through LayoutCache.NextRecord to find
' the run's bottom and the field to display. Translate is then used while drawing. The first field
' drawn from a run gets the union rectangle of the run's top and bottom, and later fields in the
' run get an empty rectangle.
Imports System.Collections.Generic
Imports System.Drawing

Partial Public Class UTable
    Public Class CVerticalMerge
        Public Class CTranslateResult
            Public Field As CField
            Public Rect As Rectangle
            Public Alter As Boolean
            Public Merged As Boolean
            ''' <summary>
            ''' Alter carries the alternating-row flag. Merged is true when the field is not the
            ''' last one in its run.
            ''' </summary>
            Public Sub New(ByVal field As CField, ByVal rect As Rectangle, ByVal alter As Boolean, ByVal merged As Boolean)

                Me.Field = field
                Me.Rect = rect
                Me.Alter = alter
                Me.Merged = merged

            End Sub
        End Class

        Public Class CVerticalMergeEntry
            Public TopField As CField = Nothing
            Public TopAlter As Boolean
            Public BottomField As CField = Nothing
            ''' <summary>
            ''' The field whose value is shown for the run: the one in the focused record if that
            ''' record is inside the run, otherwise the top field.
            ''' </summary>
            Public DispField As CField = Nothing
            ''' <summary>
            ''' Set by Translate so the merged rectangle is produced only once per run. init resets
            ''' it.
            ''' </summary>
            Public Rendered As Boolean = False
            Public MergeKey As Object = Nothing

            Public Sub init(ByVal field As CField, ByVal alter As Boolean)
                Me.TopField = field
                Me.TopAlter = alter
                Me.BottomField = field
                Me.DispField = field
                Me.Rendered = False
            End Sub

            Public Sub clear()
                Me.TopField = Nothing
                Me.BottomField = Nothing
                Me.DispField = Nothing
                Me.Rendered = False
            End Sub
        End Class

        Public Fields As New Dictionary(Of Object, CVerticalMergeEntry)()

        ''' <summary>
        ''' Example: three consecutive records with values A, A, B. At the first record a run starts
        ''' and the scan covers the first two records, stopping at B. The second record does not
        ''' break from the top, so the run is kept. The third record breaks and starts a new run.
        ''' </summary>
        Public Sub Update(ByVal record As CRecord, ByVal alter As Boolean)
            Call addFieldEntry(record.Content)
            For Each key As Object In Me.Fields.Keys
                Dim f As CField = record.Fields(key)
                Dim v As CVerticalMergeEntry = Me.Fields(key)
                ' A record with a key outside this content's fields would make record.Fields(key)
                ' throw, so every record passed in must carry every merged key.
                If v.TopField Is Nothing OrElse isBreak(f, v.TopField) Then
                    v.init(f, alter)
                    Dim f1 As CField = f
                    'Disp 決定
                    Do While f1 IsNot Nothing AndAlso Not isBreak(f, f1)
                        If f1.Table().FocusRecord Is f1.Record Then
                            v.DispField = f1
                        End If

                        v.BottomField = f1
                        f1 = nextField(f1)
                    Loop
                End If
                v = Nothing


            Next
        End Sub

        Dim lastRecordProvider As CRecordProvider = Nothing
        ''' <summary>
        ''' Rebuilds the entry dictionary only when the record provider changes. Entries whose keys
        ''' the new provider still marks as VerticalMerge keep their current state.
        ''' </summary>
        Private Sub addFieldEntry(ByVal c As CContent)
            If c.RecordProvider IsNot Nothing AndAlso c.RecordProvider IsNot Me.lastRecordProvider Then
                Dim oldcache As Dictionary(Of Object, CVerticalMergeEntry) = Me.Fields
                Me.Fields = New Dictionary(Of Object, CVerticalMergeEntry)()
                For Each key As Object In c.RecordProvider.FieldDescs.Keys
                    If c.RecordProvider.FieldDescs(key).VerticalMerge Then
                        If oldcache.ContainsKey(key) Then
                            Me.Fields.Add(key, oldcache(key))
                        Else
                            Me.Fields.Add(key, New CVerticalMergeEntry())
                        End If
                    End If
                Next
                Me.lastRecordProvider = c.RecordProvider
            End If
        End Sub

        ''' <summary>
        ''' Returns a break when the second field is not mergeable or the first value is Nothing, so
        ''' Nothing values never merge, not even with themselves. Otherwise Equals decides. The
        ''' table is notified of every comparison, including the result.
        ''' </summary>
        Private Function isBreak(ByVal f1 As CField, ByVal f2 As CField) As Boolean
            Dim broken As Boolean
            If Not f2.Desc.VerticalMerge Then
                broken = True
            ElseIf f1.Value Is Nothing Then
                broken = True
            Else
                broken = Not f1.Value.Equals(f2.Value)
            End If

            f1.Table.raiseVerticalMergingBreak(f1, f2, broken)
            Return broken
        End Function

        Public Function Translate(ByVal field As CField, _
            ByVal rect As Rectangle, ByVal alter As Boolean, ByVal top_row As Integer, ByVal top_col As Integer) As CTranslateResult

            If Me.Fields.ContainsKey(field.Key) Then
                Dim e As CVerticalMergeEntry = Me.Fields(field.Key)
                ' The first field drawn from a run draws the whole merged cell with the display
                ' field's content and the top record's alternation flag.
                If Not e.Rendered Then
                    e.Rendered = True
                    Return New CTranslateResult(e.DispField, Rectangle.Union( _
                    e.TopField.GetRectangle(top_row + e.TopField.Record.LayoutCache.Top, top_col), _
                    e.BottomField.GetRectangle(top_row + e.BottomField.Record.LayoutCache.Top, top_col) _
                    ), e.TopAlter, Not field Is e.BottomField)
                Else
                    ' Later fields of the same run get a zero-size rectangle, so they draw
                    ' nothing.
                    Return New CTranslateResult(field, New Rectangle(0, 0, 0, 0), alter, Not field Is e.BottomField)
                End If
            Else
                Return New CTranslateResult(field, rect, alter, False)
            End If
        End Function

        ''' <summary>
        ''' Follows layout order instead of list order. It returns Nothing at the last record or
        ''' when the next record does not have this key.
        ''' </summary>
        Private Function nextField(ByVal field As CField) As CField

            If field.Record.LayoutCache.NextRecord Is Nothing Then
                Return Nothing
            Else
                Dim r As CRecord = field.Record.LayoutCache.NextRecord
                If Not r.Fields.ContainsKey(field.Key) Then
                    Return Nothing
                Else
                    Return r.Fields(field.Key)
                End If
            End If
        End Function
    End Class

End Class
