' Stand-in for the outside report engine library (jp.co.teltarix.report): lays a report design
' out over the records into pages. All lengths are in the report's scale unit.
Imports jp.co.teltarix.report.component
Imports jp.co.teltarix.report.expression

Namespace jp.co.teltarix.report

    ''' <summary>
    ''' Contents go down the page one under the other; a content that does not fit starts a new
    ''' page. On a new page the contents marked every_page are placed again and the holders of
    ''' sub-groups (backgrounds) start a new band. A detail group repeats its contents per record.
    ''' </summary>
    Friend Class Layouter

        Private Class Frame
            Public Group As GroupDesign
            Public Container As ContentDesign
            Public ContainerScope As Scope
            Public SegTop As Single
            Public Bottom As Single
            Public Left As Single
            Public Right As Single
            Public RecordsOnPage As Integer
            Public EveryPage As New List(Of KeyValuePair(Of ContentDesign, Scope))
        End Class

        Private _Report As Report
        Private _Pages As New List(Of ReportPage)
        Private _Page As ReportPage
        Private _Area As Region
        Private _Y As Single
        Private _PageStartY As Single
        Private _Frames As New List(Of Frame)
        ''' <summary>One page without an end (the Excel-sheet form).</summary>
        Public Endless As Boolean = False

        Public Sub New(ByVal report As Report)
            Me._Report = report
        End Sub

        Public Function Run() As List(Of ReportPage)
            Me._Area = Me._Report.Design.PaperDesign.GetContentRegion()
            If Me.Endless Then Me._Area.Bottom = 10000000.0F
            Me._NewPage()
            Me._PageStartY = Me._Y
            Dim size As Integer = 0
            If Me._Report.DataSource IsNot Nothing Then size = Me._Report.DataSource.Size()
            Me._LayoutGroup(Me._Report.Design.GroupDesign, Nothing, New Scope(0, size), Me._Area.Bottom)
            Return Me._Pages
        End Function

        Private Sub _NewPage()
            Me._Page = New ReportPage With {.Index = Me._Pages.Count}
            Me._Pages.Add(Me._Page)
            Me._Y = Me._Area.Top
        End Sub

        Private Sub _LayoutGroup(ByVal g As GroupDesign, ByVal container As ContentDesign, ByVal scope As Scope, ByVal bottom As Single)
            Dim f As New Frame With {.Group = g, .Container = container, .ContainerScope = scope,
                                     .SegTop = Me._Y, .Bottom = bottom, .Left = Me._Area.Left, .Right = Me._Area.Right}
            Me._Frames.Add(f)
            Me._Sort(g, scope)
            Dim keys As ArrayList = TryCast(g.Desc("keys"), ArrayList)
            If Not g.Detail AndAlso keys IsNot Nothing AndAlso keys.Count > 0 Then
                ' Break keys: the contents once for each run of records with the same key values.
                Dim st As Integer = scope.DataFrom
                While st < scope.DataTo
                    Dim en As Integer = st + 1
                    While en < scope.DataTo AndAlso Me._SameKeys(keys, st, en)
                        en += 1
                    End While
                    If st > scope.DataFrom AndAlso g.PageBreak AndAlso Not Me.Endless Then Me._BreakPage()
                    For Each c As ContentDesign In g.ContentDesigns
                        Me._LayoutContent(c, New Scope(st, en), f)
                    Next
                    st = en
                End While
            ElseIf g.Detail Then
                For i As Integer = scope.DataFrom To scope.DataTo - 1
                    If i > scope.DataFrom AndAlso Not Me.Endless AndAlso (g.PageBreak OrElse (g.MaxCount > 0 AndAlso f.RecordsOnPage >= g.MaxCount)) Then
                        Me._BreakPage()
                    End If
                    Dim rec As New Scope(i, i + 1)
                    For Each c As ContentDesign In g.ContentDesigns
                        Me._LayoutContent(c, rec, f)
                    Next
                    f.RecordsOnPage += 1
                    Me._Page.Records.Add(i)
                Next
            Else
                For Each c As ContentDesign In g.ContentDesigns
                    Me._LayoutContent(c, scope, f)
                Next
            End If
            Me._CloseSegment(f)
            Me._Frames.Remove(f)
        End Sub

        Private Sub _LayoutContent(ByVal c As ContentDesign, ByVal scope As Scope, ByVal f As Frame)
            If c.GroupDesign Is Nothing Then
                Dim h As Single = c.GetHeight(Me._Y, f.Bottom)
                If Me._Y + h > f.Bottom + 0.01F AndAlso Me._Y > Me._PageStartY + 0.01F Then
                    Me._BreakPage()
                    h = c.GetHeight(Me._Y, f.Bottom)
                End If
                Me._Place(c, scope, New Region(f.Left, Me._Y, f.Right, Me._Y + h))
                Me._Y += h
                If c.EveryPage Then
                    ' Once per content: a later record or run replaces the earlier one.
                    f.EveryPage.RemoveAll(Function(ep) ep.Key Is c)
                    f.EveryPage.Add(New KeyValuePair(Of ContentDesign, Scope)(c, scope))
                End If
            Else
                Dim innerBottom As Single = f.Bottom
                If c.HasSize Then innerBottom = Me._Y + c.GetHeight(Me._Y, f.Bottom)
                Me._LayoutGroup(c.GroupDesign, c, scope, innerBottom)
            End If
        End Sub

        Private Function _SameKeys(ByVal keys As ArrayList, ByVal a As Integer, ByVal b As Integer) As Boolean
            For Each k As Object In keys
                Dim key As String = CStr(k).Trim().TrimStart("^"c).Trim()
                If [operator].BuiltinOperators.Compare(Me._Report.DataSource.Get(a, key), Me._Report.DataSource.Get(b, key)) <> 0 Then Return False
            Next
            Return True
        End Function

        ''' <summary>sort_keys: the group's records in key order ("^key" descending).</summary>
        Private Sub _Sort(ByVal g As GroupDesign, ByVal scope As Scope)
            Dim keys As ArrayList = TryCast(g.Desc("sort_keys"), ArrayList)
            Dim ds As OrderedDataSource = TryCast(Me._Report.DataSource, OrderedDataSource)
            If keys Is Nothing OrElse keys.Count = 0 OrElse ds Is Nothing OrElse scope.DataTo - scope.DataFrom < 2 Then Return
            Dim idx As List(Of Integer) = Enumerable.Range(scope.DataFrom, scope.DataTo - scope.DataFrom).ToList()
            idx.Sort(Function(a As Integer, b As Integer) As Integer
                         For Each k As Object In keys
                             Dim key As String = CStr(k).Trim()
                             Dim desc As Boolean = key.StartsWith("^")
                             If desc Then key = key.Substring(1).Trim()
                             Dim c As Integer = [operator].BuiltinOperators.Compare(ds.Get(a, key), ds.Get(b, key))
                             If c <> 0 Then Return If(desc, -c, c)
                         Next
                         Return a.CompareTo(b)
                     End Function)
            ds.Reorder(scope.DataFrom, idx)
        End Sub

        ''' <summary>Places a sub-group holder's own elements over the band it took on this page.</summary>
        Private Sub _CloseSegment(ByVal f As Frame)
            If f.Container Is Nothing Then Return
            Dim bottom As Single = If(f.Container.HasSize, f.Bottom, Me._Y)
            Me._Place(f.Container, f.ContainerScope, New Region(f.Left, f.SegTop, f.Right, bottom))
            Me._Y = Math.Max(Me._Y, bottom)
        End Sub

        Private Sub _BreakPage()
            For k As Integer = Me._Frames.Count - 1 To 0 Step -1
                Me._CloseSegment(Me._Frames(k))
            Next
            Me._NewPage()
            For k As Integer = 0 To Me._Frames.Count - 1
                Dim f As Frame = Me._Frames(k)
                Dim parentBottom As Single = If(k = 0, Me._Area.Bottom, Me._Frames(k - 1).Bottom)
                f.SegTop = Me._Y
                f.RecordsOnPage = 0
                If f.Container IsNot Nothing AndAlso f.Container.HasSize Then
                    f.Bottom = Me._Y + f.Container.GetHeight(Me._Y, parentBottom)
                Else
                    f.Bottom = parentBottom
                End If
                For Each ep In f.EveryPage
                    Dim h As Single = ep.Key.GetHeight(Me._Y, f.Bottom)
                    Me._Place(ep.Key, ep.Value, New Region(f.Left, Me._Y, f.Right, Me._Y + h))
                    Me._Y += h
                Next
            Next
            Me._PageStartY = Me._Y
        End Sub

        Private Sub _Place(ByVal c As ContentDesign, ByVal scope As Scope, ByVal region As Region)
            Dim preMap = Me._Report.Design.Setting.ElementPreprocessorMap
            For Each e As ElementDesign In c.GetElementDesigns()
                ' "visible" (a display condition: an expression or true/false) false leaves the element out.
                Dim vis As Object = e.Get("visible")
                If TypeOf vis Is String AndAlso CStr(vis).Trim() <> "" Then
                    vis = (New Evaluator(Me._Report, scope, Me._Page.Index, -1)).Eval(CStr(vis))
                    If vis Is Nothing OrElse (TypeOf vis Is String AndAlso (CStr(vis) = "" OrElse CStr(vis).ToLower() = "false")) Then vis = False
                    If TypeOf vis Is Decimal Then vis = CDec(vis) <> 0
                End If
                If TypeOf vis Is Boolean AndAlso Not CBool(vis) Then Continue For
                Dim type As String = e.Get("type")
                Dim descs As New List(Of Hashtable)
                If type IsNot Nothing AndAlso preMap.ContainsKey(type) Then
                    Dim ev As New Evaluator(Me._Report, scope, Me._Page.Index, -1)
                    Dim ret As ArrayList = preMap(type).Preprocess(ev, e.Desc)
                    If ret IsNot Nothing Then
                        For Each d As Hashtable In ret
                            descs.Add(d)
                        Next
                    End If
                Else
                    descs.Add(e.Desc)
                End If
                For Each d As Hashtable In descs
                    Dim ed As New ElementDesign(d)
                    Me._Page.Items.Add(New PageItem With {.Design = ed, .Region = ed.GetRegion(region), .Scope = scope})
                Next
            Next
        End Sub
    End Class

    ''' <summary>A data source seen through an order of its records (sort_keys reorder it).</summary>
    Public Class OrderedDataSource
        Implements data.IReportDataSource

        Public BaseDataSource As data.IReportDataSource
        Private _Order As Integer()

        Public Sub New(ByVal baseDataSource As data.IReportDataSource)
            Me.BaseDataSource = baseDataSource
            Me._Order = Enumerable.Range(0, If(baseDataSource Is Nothing, 0, baseDataSource.Size())).ToArray()
        End Sub

        ''' <summary>Positions from.. take the records now at the given positions, in that order.</summary>
        Public Sub Reorder(ByVal from As Integer, ByVal positions As List(Of Integer))
            Dim recs = positions.Select(Function(p) Me._Order(p)).ToArray()
            recs.CopyTo(Me._Order, from)
        End Sub

        Public Function [Get](ByVal i As Integer, ByVal key As String) As Object Implements data.IReportDataSource.Get
            Return Me.BaseDataSource.Get(Me._Order(i), key)
        End Function

        Public Function Size() As Integer Implements data.IReportDataSource.Size
            Return Me._Order.Length
        End Function
    End Class

End Namespace
