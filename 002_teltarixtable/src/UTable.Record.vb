Partial Public Class UTable
    Inherits Control

    ''' <summary>
    ''' A list of grids: the table's columns or a record's rows. Hidden grids take no space.
    ''' </summary>
    Public Class CGrids
        Inherits List(Of CGrid)

        ''' <summary>
        ''' Total size of the visible grids from start, count grids long.
        ''' </summary>
        Public Function GetSize(ByVal start As Integer, ByVal count As Integer) As Integer
            Dim ret As Integer = 0
            For i As Integer = start To Math.Min(start + count, Me.Count) - 1
                If Me(i).Visible Then ret += Me(i).Size
            Next
            Return ret
        End Function

        ''' <summary>
        ''' Position of grid index: the sizes of the visible grids before it.
        ''' </summary>
        Public Function GetLocation(ByVal index As Integer) As Integer
            Return GetSize(0, index)
        End Function

        ''' <summary>
        ''' The size grid target must take so that the span from start, count grids long, measures
        ''' entireSize, the other grids of the span keeping theirs.
        ''' </summary>
        Public Function GetSizeByEntireSize(ByVal start As Integer, ByVal count As Integer, ByVal target As Integer, ByVal entireSize As Integer) As Integer
            Dim others As Integer = GetSize(start, count)
            If target >= 0 AndAlso target < Me.Count AndAlso Me(target).Visible Then others -= Me(target).Size
            Return entireSize - others
        End Function

        ''' <summary>
        ''' Sets the sizes of the first grids in order; grids missing at the end are added.
        ''' </summary>
        Public Sub SetSize(ByVal ParamArray sizes() As Integer)
            For i As Integer = 0 To sizes.Length - 1
                If i >= Me.Count Then Exit For
                Me(i).Size = sizes(i)
            Next
        End Sub
    End Class

    Partial Public Class CGrid
        Partial Public Class CRegion
            Public Function BottomRow() As Integer
                Return Me.Row + Me.Rows - 1
            End Function

            Public Function RightCol() As Integer
                Return Me.Col + Me.Cols - 1
            End Function

            ''' <summary>
            ''' The smallest region covering both.
            ''' </summary>
            Public Function Union(ByVal region As CRegion) As CRegion
                Dim r As Integer = Math.Min(Me.Row, region.Row)
                Dim c As Integer = Math.Min(Me.Col, region.Col)
                Return New CRegion(r, c, Math.Max(Me.BottomRow, region.BottomRow) - r + 1, Math.Max(Me.RightCol, region.RightCol) - c + 1)
            End Function
        End Class
    End Class

    ''' <summary>
    ''' Describes the fields of the records made from it: their keys, layouts and providers, the row
    ''' grids, and the provider for child records.
    ''' </summary>
    Public Class CRecordProvider
        Public FieldDescs As New Dictionary(Of Object, CFieldDesc)()
        Public Rows As New CGrids()
        Public ChildRecordProvider As CRecordProvider = Nothing
        Public ColsCount As Integer = 0
        Public MaxRecordCount As Integer = 0
        Public LimitIncludeFocusColor As Boolean = False

        Public Sub SetChildRecordProvider(ByVal provider As CRecordProvider)
            Me.ChildRecordProvider = provider
        End Sub

        Public Function AddField(ByVal key As Object, ByVal provider As IFieldProvider, Optional ByVal layout As CGrid.CRegion = Nothing) As CFieldDesc
            Return _AddField(Of CFieldDesc)(key, provider, layout)
        End Function

        ''' <summary>
        ''' A field without a layout is kept in each record but neither shown nor focused.
        ''' </summary>
        Protected Function _AddField(Of T As {CFieldDesc, New})(ByVal key As Object, ByVal provider As IFieldProvider, ByVal layout As CGrid.CRegion) As T
            Dim desc As New T()
            desc.Initialize(provider, layout)
            Me.FieldDescs.Add(key, desc)
            If layout IsNot Nothing Then
                Me.ColsCount = Math.Max(Me.ColsCount, layout.Col + layout.Cols)
                While Me.Rows.Count < layout.Row + layout.Rows
                    Me.Rows.Add(New CGrid())
                End While
            End If
            Return desc
        End Function

        Public Function Layout(ByVal key As Object) As CGrid.CRegion
            Return Me.FieldDescs(key).Layout
        End Function

        ''' <summary>
        ''' The layout of key widened to cover the field mergeKey.
        ''' </summary>
        Public Function Layout(ByVal key As Object, ByVal mergeKey As Object) As CGrid.CRegion
            Dim l As CGrid.CRegion = Me.FieldDescs(key).Layout
            Dim m As CGrid.CRegion = Me.FieldDescs(mergeKey).Layout
            If l Is Nothing Then Return m
            If m Is Nothing Then Return l
            Return l.Union(m)
        End Function

#Region "setting"
        Private _Setting As CSetting = Nothing
        Public Function HasSetting() As Boolean
            Return _Setting IsNot Nothing
        End Function
        Public Sub ClearSetting()
            _Setting = Nothing
        End Sub
        Public Property Setting() As CSetting
            Get
                If _Setting Is Nothing Then _Setting = New CSetting()
                Return _Setting
            End Get
            Set(ByVal value As CSetting)
                _Setting = value
            End Set
        End Property

        Private _BorderSetting As CBorderSetting = Nothing
        Public Function HasBorderSetting() As Boolean
            Return _BorderSetting IsNot Nothing
        End Function
        Public Sub ClearBorderSetting()
            _BorderSetting = Nothing
        End Sub
        Public Property BorderSetting() As CBorderSetting
            Get
                If _BorderSetting Is Nothing Then _BorderSetting = New CBorderSetting()
                Return _BorderSetting
            End Get
            Set(ByVal value As CBorderSetting)
                _BorderSetting = value
            End Set
        End Property
#End Region
    End Class

    ''' <summary>
    ''' A record: its fields, its own row grids, and an optional child content whose records are
    ''' laid out right below it.
    ''' </summary>
    Public Class CRecord
        Public Content As CContent
        Public Provider As CRecordProvider
        Public Fields As New Dictionary(Of Object, CField)()
        Public Rows As New CGrids()
        Public Child As CContent = Nothing
        Public LayoutCache As New CLayoutCache()

        ''' <summary>
        ''' Filled by UTable.UpdateLayout. Top is measured from the top of the top-level content;
        ''' RowsSize is this record's rows, EntireRowsSize adds its child records. NextRecord and
        ''' PrevRecord link the visible records of the top-level content in display order.
        ''' </summary>
        Public Class CLayoutCache
            Public Visible As Boolean = False
            Public Top As Integer = 0
            Public RowsSize As Integer = 0
            Public EntireRowsSize As Integer = 0
            Public Index As Integer = 0
            Public NextRecord As CRecord = Nothing
            Public PrevRecord As CRecord = Nothing
        End Class

        Public Sub New(ByVal content As CContent, ByVal provider As CRecordProvider)
            Me.Content = content
            Me.Provider = provider
            If provider IsNot Nothing Then
                For Each g As CGrid In provider.Rows
                    Me.Rows.Add(New CGrid(g, Me))
                Next
                For Each key As Object In provider.FieldDescs.Keys
                    Me.AddField(key, provider.FieldDescs(key))
                Next
                If provider.ChildRecordProvider IsNot Nothing Then
                    Me.CreateChild()
                End If
            End If
        End Sub

#Region "fields"
        ''' <summary>
        ''' The record's rows and the table's columns grow to hold the field's layout.
        ''' </summary>
        Public Function AddField(ByVal key As Object, ByVal desc As CFieldDesc) As CField
            Dim field As CField = desc.Provider.CreateField()
            field.Init(key, Me, desc)
            Me.Fields.Add(key, field)
            If desc.Layout IsNot Nothing Then
                While Me.Rows.Count < desc.Layout.Row + desc.Layout.Rows
                    Me.Rows.Add(New CGrid(Me))
                End While
                Me.Table.CreateCols(desc.Layout.Col + desc.Layout.Cols)
            End If
            desc.Provider.FieldInitialize(field)
            Me.TopLevelContent.LayoutCacheInvalid = True
            Return field
        End Function

        Public Function AddField(ByVal key As Object, ByVal provider As IFieldProvider, Optional ByVal layout As CGrid.CRegion = Nothing) As CField
            Return Me.AddField(key, New CFieldDesc(provider, layout))
        End Function

        Public Sub RemoveField(ByVal key As Object)
            If Not Me.Fields.ContainsKey(key) Then Return
            Using Me.Table.RenderBlock()
                Dim field As CField = Me.Fields(key)
                If Me.Table.FocusField Is field Then
                    Me.Table.FinishEdit()
                    Me.Table.FocusField = Nothing
                End If
                Me.Fields.Remove(key)
                Me.TopLevelContent.LayoutCacheInvalid = True
            End Using
        End Sub

        Public Function FindField(ByVal row As Integer, ByVal col As Integer) As CField
            Return FindField(New CGrid.CPoint(row, col))
        End Function

        ''' <summary>
        ''' The field whose layout covers point, or Nothing.
        ''' </summary>
        Public Function FindField(ByVal point As CGrid.CPoint) As CField
            For Each f As CField In Me.Fields.Values
                If f.Desc.Layout IsNot Nothing AndAlso f.Desc.Layout.Contains(point) Then Return f
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' The laid-out fields by tab order, then row, then column.
        ''' </summary>
        Friend Function tabOrderdList() As List(Of CField)
            Return (From f As CField In Me.Fields.Values Where f.Desc.Layout IsNot Nothing
                    Order By f.Desc.Provider.TabOrder, f.Desc.Layout.Row, f.Desc.Layout.Col).ToList()
        End Function

        ''' <summary>
        ''' The first focusable field that is a tab stop, or Nothing.
        ''' </summary>
        Public Function DefaultField() As CField
            For Each f As CField In Me.tabOrderdList()
                If f.Focusable() AndAlso f.DynamicSetting.TabStop() = ETabStop.STOP Then Return f
            Next
            Return Nothing
        End Function

        Public Function LastField() As CField
            Dim list As List(Of CField) = Me.tabOrderdList()
            For i As Integer = list.Count - 1 To 0 Step -1
                If list(i).Focusable() AndAlso list(i).DynamicSetting.TabStop() = ETabStop.STOP Then Return list(i)
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' True when the field belongs to this record or to a record nested below it.
        ''' </summary>
        Public Function IsChild(ByVal field As CField) As Boolean
            If field.Record Is Me Then Return True
            Return Me.Child IsNot Nothing AndAlso Me.Child.IsChild(field)
        End Function

        Public Sub Clear(ByVal recursive As Boolean)
            Using Me.Table.RenderBlock()
                For Each f As CField In Me.Fields.Values.ToList()
                    f.Clear()
                Next
                If recursive AndAlso Me.Child IsNot Nothing Then
                    Me.Child.Clear(True)
                End If
            End Using
        End Sub
#End Region

#Region "tree"
        ''' <summary>
        ''' Creates the child content once; it takes the provider's ChildRecordProvider if any.
        ''' </summary>
        Public Function CreateChild() As CContent
            If Me.Child Is Nothing Then
                Me.Child = New CContent()
                Me.Child.Table = Me.Table
                Me.Child.ParentRecord = Me
                If Me.Provider IsNot Nothing AndAlso Me.Provider.ChildRecordProvider IsNot Nothing Then
                    Me.Child.SetRecordProvider(Me.Provider.ChildRecordProvider)
                End If
                Me.TopLevelContent.LayoutCacheInvalid = True
            End If
            Return Me.Child
        End Function

        Public Function Table() As UTable
            Return Me.Content.Table
        End Function

        Public Function TopLevelContent() As CContent
            Return Me.Content.TopLevelContent()
        End Function

        Public Function TopLevelRecord() As CRecord
            Dim r As CRecord = Me
            While r.Content.ParentRecord IsNot Nothing
                r = r.Content.ParentRecord
            End While
            Return r
        End Function

        Public Function Index() As Integer
            Return Me.Content.Records.IndexOf(Me)
        End Function

        ''' <summary>
        ''' The record's own rows, all columns wide, in top-level content coordinates.
        ''' </summary>
        Public Function GetRectangle() As Rectangle
            Return New Rectangle(0, Me.LayoutCache.Top, Me.Table.Cols.GetSize(0, Me.Table.Cols.Count), Me.LayoutCache.RowsSize)
        End Function
#End Region

#Region "visible"
        Private _Visible As Boolean = True
        Public Property Visible() As Boolean
            Get
                Return _Visible
            End Get
            Set(ByVal value As Boolean)
                Using Me.Table.RenderBlock()
                    If Not value Then Me.focusEscape()
                    _Visible = value
                    Me.TopLevelContent.LayoutCacheInvalid = True
                End Using
            End Set
        End Property

        ''' <summary>
        ''' Makes this record and every content and record above it visible.
        ''' </summary>
        Public Sub Visualize()
            Using Me.Table.RenderBlock()
                Me.Visible = True
                Me.Content.Visualize()
            End Using
        End Sub

        ''' <summary>
        ''' Moves the focus off this record and its children: to the same key in the next record
        ''' outside them, else in the previous one, else to the parent record; else it is dropped.
        ''' </summary>
        Friend Sub focusEscape()
            Dim ff As CField = Me.Table.FocusField
            If ff Is Nothing OrElse Not Me.IsChild(ff) Then Return
            Me.Table.FinishEdit()
            Dim r As CRecord = Me.LayoutCache.NextRecord
            While r IsNot Nothing AndAlso Me.Child IsNot Nothing AndAlso Me.Child.IsChild(r)
                r = r.LayoutCache.NextRecord
            End While
            If r Is Nothing Then r = Me.LayoutCache.PrevRecord
            While r IsNot Nothing
                Dim f As CField = Nothing
                If r.Fields.ContainsKey(ff.Key) AndAlso r.Fields(ff.Key).Focusable Then
                    f = r.Fields(ff.Key)
                Else
                    f = r.DefaultField()
                End If
                If f IsNot Nothing AndAlso Not Me.IsChild(f) Then
                    Me.Table.FocusField = f
                    Return
                End If
                r = r.LayoutCache.PrevRecord
            End While
            If Me.Content.ParentRecord IsNot Nothing Then
                Dim f As CField = Me.Content.ParentRecord.DefaultField()
                If f IsNot Nothing Then
                    Me.Table.FocusField = f
                    Return
                End If
            End If
            Me.Table.FocusField = Nothing
        End Sub
#End Region

#Region "setting"
        Private _Setting As CSetting = Nothing
        Public Function HasSetting() As Boolean
            Return _Setting IsNot Nothing
        End Function
        Public Sub ClearSetting()
            _Setting = Nothing
        End Sub
        Public Property Setting() As CSetting
            Get
                If _Setting Is Nothing Then _Setting = New CSetting()
                Return _Setting
            End Get
            Set(ByVal value As CSetting)
                _Setting = value
            End Set
        End Property

        Private _BorderSetting As CBorderSetting = Nothing
        Public Function HasBorderSetting() As Boolean
            Return _BorderSetting IsNot Nothing
        End Function
        Public Sub ClearBorderSetting()
            _BorderSetting = Nothing
        End Sub
        Public Property BorderSetting() As CBorderSetting
            Get
                If _BorderSetting Is Nothing Then _BorderSetting = New CBorderSetting()
                Return _BorderSetting
            End Get
            Set(ByVal value As CBorderSetting)
                _BorderSetting = value
            End Set
        End Property

        Public Function DynamicBorderSetting() As CDynamicBorderSetting
            Return New CDynamicBorderSetting(Me)
        End Function
#End Region

#Region "events"
        Friend Sub raiseCreated()
            Me.Table.raiseRecordCreated(Me)
        End Sub
        Friend Sub raiseAdded()
            Me.Table.raiseRecordAdded(Me)
        End Sub
        Friend Sub raiseMoved()
            Me.Table.raiseRecordMoved(Me)
        End Sub
        Friend Sub raiseRemoved()
            Me.Table.raiseRecordRemoved(Me)
        End Sub
#End Region

#Region "layout / render"
        ''' <summary>
        ''' Places this record at top and links it after prevRecord when it is shown, then lays out
        ''' its child content below it. top and prevRecord move on past this record and its
        ''' children; height counts the shown rows' size. The shown rows go to the top-level
        ''' content's selectable rows.
        ''' </summary>
        Friend Sub updateCache(ByRef top As Integer, ByRef prevRecord As CRecord, ByVal visible As Boolean, ByVal index As Integer, ByRef height As Integer)
            Dim lc As CLayoutCache = Me.LayoutCache
            lc.Visible = visible AndAlso Me.Visible
            lc.Top = top
            lc.Index = index
            lc.NextRecord = Nothing
            lc.PrevRecord = Nothing
            lc.RowsSize = 0
            If lc.Visible Then
                lc.RowsSize = Me.Rows.GetSize(0, Me.Rows.Count)
                lc.PrevRecord = prevRecord
                If prevRecord IsNot Nothing Then prevRecord.LayoutCache.NextRecord = Me
                prevRecord = Me
                If Me.Content.LayoutCache.TopRecord Is Nothing Then Me.Content.LayoutCache.TopRecord = Me
                Me.Content.LayoutCache.LastRecord = Me
                Dim tlc As CContent.CLayoutCache = Me.TopLevelContent.LayoutCache
                Dim y As Integer = top
                For Each g As CGrid In Me.Rows
                    If g.Visible Then
                        tlc.SelectableRows.Add(g)
                        tlc.SelectableRowsPos.Add(y)
                        y += g.Size
                    End If
                Next
                top += lc.RowsSize
                height += lc.RowsSize
            End If
            If Me.Child IsNot Nothing Then
                Me.Child.updateLayoutCache(top, prevRecord, lc.Visible, height)
            End If
            lc.EntireRowsSize = top - lc.Top
        End Sub

        ''' <summary>
        ''' Draws the fields (merged cells through vm) and lets their providers mark the borders.
        ''' In the fixed pass only the fields starting in a fixed column are drawn.
        ''' </summary>
        Friend Sub render(ByVal g As Graphics, ByVal top_row As Integer, ByVal top_col As Integer, ByVal alter As Boolean, ByVal fixed As Boolean, ByVal border As CBorder, ByVal vm As CVerticalMerge)
            Dim clip As Rectangle = Rectangle.Round(g.ClipBounds)
            For Each field As CField In Me.Fields.Values
                If field.Desc.Layout Is Nothing Then Continue For
                If fixed AndAlso field.Desc.Layout.Col >= Me.Table.FixedCols Then Continue For
                Dim rect As Rectangle = field.GetRectangle(top_row + Me.LayoutCache.Top, top_col)
                Dim tr As CVerticalMerge.CTranslateResult = vm.Translate(field, rect, alter, top_row, top_col)
                If tr.Rect.Width > 0 AndAlso tr.Rect.Height > 0 Then
                    tr.Field.Desc.Provider.Render(g, tr.Field, tr.Rect, tr.Alter)
                    Me.Table.RenderCache.Add(tr.Field, tr.Rect, Rectangle.Intersect(tr.Rect, clip))
                End If
                field.Desc.Provider.SetBorder(field, border, tr.Merged)
            Next
        End Sub
#End Region
    End Class

End Class
