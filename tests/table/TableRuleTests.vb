''' <summary>
''' Rules and branches of the grid beyond the job paths.
''' </summary>
Public Class TableRuleTests

    ''' <summary>
    ''' Each row fills name, city, age and member in that order; the Nothing city in the second row
    ''' is what the null-rule test sorts on.
    ''' </summary>
    Private Shared ReadOnly People As Object()() = {
        New Object() {"Sato", "Tokyo", 34, True}, New Object() {"Suzuki", Nothing, 28, False}, New Object() {"Ito", "Nara", 45, True}}

    <Fact> Public Sub ClipboardTextIsParsedBackWithQuotesTabsAndLineBreaks()
        ' The raw cell holds a quote and a CRLF, and the assertion expects it wrapped in quotes,
        ' with the inner quote doubled and the CRLF reduced to a bare LF.
        Dim cell As String = TestTable.Sanitize("x""y" & vbCrLf & "z")
        Assert.Equal("""x""""y" & vbLf & "z""", cell)
        ' Inside the quoted cell the LF belongs to the value, so only the CRLF and the final LF
        ' end rows. The trailing LF adds no third row, and the leading tab gives row two an empty
        ' first cell.
        Dim rows = TestTable.Parse(cell & vbTab & "b" & vbCrLf & vbTab & "d" & vbLf)
        Assert.Equal(2, rows.Count)
        Assert.Equal({"x""y" & vbLf & "z", "b"}, rows(0).ToArray)
        Assert.Equal({"", "d"}, rows(1).ToArray)
        ' Text with no tab or line end still parses as one row of one cell, while empty text gives
        ' no rows at all.
        Assert.Equal({"a"}, TestTable.Parse("a").Single.ToArray)
        Assert.Empty(TestTable.Parse(""))
    End Sub

    <Fact> Public Sub GridsSkipHiddenAndRegionsUnite()
        Dim g As New UTable.CGrids()
        For Each s In {10, 20, 30}
            g.Add(New UTable.CGrid() With {.Size = s})
        Next
        g(1).Visible = False
        ' With grid 1 hidden it adds nothing, so the span 0 to 3 is 10 + 30 = 40 and grid 2 starts
        ' at 10.
        Assert.Equal(40, g.GetSize(0, 3))
        Assert.Equal(10, g.GetLocation(2))
        Assert.Equal(50, g.GetSizeByEntireSize(0, 3, 2, 60))
        ' Region (0,2,1,1) covers row 0, column 2, and (1,0,2,1) covers rows 1 to 2 of column 0.
        ' Their union is the bounding box, rows 0 to 2 and columns 0 to 2, which gives 3 by 3 from
        ' the origin.
        Dim u = New UTable.CGrid.CRegion(0, 2, 1, 1).Union(New UTable.CGrid.CRegion(1, 0, 2, 1))
        Assert.Equal({0, 0, 3, 3}, {u.Row, u.Col, u.Rows, u.Cols})
    End Sub

    <Fact> Public Sub NullRuleOrdersEmptyValues()
        Using t = TestTable.Create(People)
            ' ASCEND_ALWAYS keeps the empty city first even though the sort is descending. ASCEND
            ' flips it with the order, so it lands last after Tokyo and Nara.
            t.Comparer.NullRule = ECompareNullRule.ASCEND_ALWAYS
            t.Content.Sort("city", CSortState.EOrder.DESCEND)
            Assert.Equal(",Tokyo,Nara", t.Values("city"))
            t.Comparer.NullRule = ECompareNullRule.ASCEND
            t.Content.Sort("city", CSortState.EOrder.DESCEND)
            Assert.Equal("Tokyo,Nara,", t.Values("city"))
        End Using
    End Sub

    <Fact> Public Sub MaxRecordCountRefusesMoreRecords()
        Using t = TestTable.Create()
            ' Once the limit is reached, AddRecord returns Nothing instead of adding, and the
            ' count stays at 2.
            t.Content.MaxRecordCount = 2
            Assert.NotNull(t.Content.AddRecord())
            Assert.NotNull(t.Content.AddRecord())
            Assert.Null(t.Content.AddRecord())
            Assert.Equal(2, t.Content.Records.Count)
        End Using
    End Sub

    <Fact> Public Sub UndoBufferKeepsOnlyTheNewestSteps()
        Using t = TestTable.Create(People)
            t.UndoBufferEnabled = True
            ' The three edits make the steps Sato to a, a to b and b to c, and only the last two
            ' are kept. The third Undo has nothing left, so the value stops at "a" and not at
            ' "Sato".
            t.UndoBufferMax = 2
            For Each v In {"a", "b", "c"}
                t.F(0, "name").Value = v
            Next
            Assert.Equal(2, t.UndoBuffer.Count)
            t.Undo() : t.Undo() : t.Undo()
            Assert.Equal("a", t.F(0, "name").Value)
            ' Any new edit empties the redo list that the undos just filled.
            t.F(1, "name").Value = "x"
            Assert.Empty(t.RedoBuffer)
        End Using
    End Sub

    <Fact> Public Sub ClearRecordIsUndoneWithValues()
        Using t = TestTable.Create(People)
            t.UndoBufferEnabled = True
            ' Clearing removes every record and drops the focus. One Undo brings back all three
            ' records with their text and boolean values.
            t.Content.ClearRecord()
            Assert.Empty(t.Content.Records)
            Assert.Null(t.FocusField)
            t.Undo()
            Assert.Equal("Sato,Suzuki,Ito", t.Values("name"))
            Assert.Equal("True,False,True", t.Values("member"))
        End Using
    End Sub

    <Fact> Public Sub ChildRecordsFollowTheirParentAndCollapse()
        Using t As New TestTable()
            Dim child As New CRecordProvider()
            child.AddField("name", New CTextFieldProvider("Name"), New UTable.CGrid.CRegion(0, 1))
            Dim parent As New CRecordProvider()
            parent.AddField("open", New CNarrowChildFieldProvider(), New UTable.CGrid.CRegion(0, 0))
            parent.AddField("name", New CTextFieldProvider("Name"), New UTable.CGrid.CRegion(0, 1))
            parent.SetChildRecordProvider(child)
            t.Content.SetRecordProvider(parent)
            ' Rows are 20 high here. p1 sits at 0, its children at 20 and 40, and p2 at 60, so the
            ' NextRecord chain runs through the children before reaching p2.
            Dim p1 = t.Content.AddRecord(), p2 = t.Content.AddRecord()
            p1.Child.AddRecord().Fields("name").Value = "c1"
            p1.Child.AddRecord().Fields("name").Value = "c2"
            t.Show()
            Assert.Same(p1.Child.Records(1), p1.Child.Records(0).LayoutCache.NextRecord)
            Assert.Same(p2, p1.Child.Records(1).LayoutCache.NextRecord)
            Assert.Equal(60, p2.LayoutCache.Top)
            ' The narrow child field starts True, which shows the children expanded.
            Assert.True(CBool(p1.Fields("open").Value))
            p1.Child.Records(1).Fields("name").Focus()
            ' Collapsing while a child holds focus moves the focus to the parent's open field. It
            ' also pulls p2 up to 20, so only the two parent records remain in the content range.
            p1.Fields("open").Value = False
            Assert.Equal(20, p2.LayoutCache.Top)
            Assert.Same(p1.Fields("open"), t.FocusField)
            Assert.Equal(2, t.CreateRange(t.Content).FieldMatrix.Count)
        End Using
    End Sub

    <Fact> Public Sub AdjustSizeMeasuresBeforeTheTableIsShown()
        Dim t As New UTable()
        Dim p As New CRecordProvider()
        p.AddField("v", New CTextFieldProvider("V"), New UTable.CGrid.CRegion(0, 0))
        t.Content.SetRecordProvider(p)
        t.Content.AddRecord().Fields("v").Value = "a rather long value"
        t.Content.AddRecord().Fields("v").Value = "short"
        ' AdjustSize works before any Show, measuring the text held by the records. The long value
        ' pushes column 0 to at least 60, and after it is cleared, AdjustSize(0) shrinks the
        ' column below 60.
        t.AdjustSize()
        Assert.InRange(t.Cols(0).Size, 60, 200)
        t.Content.Records(0).Fields("v").Value = ""
        t.AdjustSize(0)
        Assert.InRange(t.Cols(0).Size, 10, 59)
    End Sub

    <Fact> Public Sub EnteringCancelKeepsFocus()
        Using t = TestTable.Create(People)
            ' The handler cancels entry into any city field. Focus stays on the first record's
            ' name, and the refused move raises no RecordEnter, so only Ito is recorded.
            AddHandler t.FieldEntering, Sub(f, ByRef cancel) cancel = f.Key.Equals("city")
            Dim entered As New List(Of String)
            AddHandler t.RecordEnter, Sub(r) entered.Add(CStr(r.Fields("name").Value))
            t.F(1, "city").Focus()
            Assert.Same(t.F(0, "name"), t.FocusField)
            t.F(2, "age").Focus()
            Assert.Equal({"Ito"}, entered.ToArray)
        End Using
    End Sub

    <Fact> Public Sub ButtonClicksOnlyWhenEditable()
        Using t = TestTable.Create(People)
            Dim r = t.Content.Records(0)
            Dim b = r.AddField("go", New CButtonFieldProvider(, "Go"), New UTable.CGrid.CRegion(0, 5))
            Dim clicks As New List(Of String)
            AddHandler t.FieldButtonClick, Sub(f) clicks.Add(CStr(f.Key))
            ' Render must run first because At reads the field's rectangle from the render cache.
            t.Render()
            t.Mouse("click", t.At(b))
            ' After the field is made non-editable, the second click raises no FieldButtonClick,
            ' which leaves one entry.
            b.Setting.Editable = EAllow.DENY
            t.Mouse("click", t.At(b))
            Assert.Equal({"go"}, clicks.ToArray)
        End Using
    End Sub

    <Fact> Public Sub CaptionSortFollowsSortableLayers()
        Using t = TestTable.Create(People)
            Dim cap As CField = t.CaptionRecord.Fields(UTable.CaptionKey("name"))
            ' With the table denying user sorting, the first click leaves the order unchanged.
            ' Allowing it on the caption provider overrides the table setting, and the click then
            ' sorts names ascending.
            t.Setting.UserSortable = EAllow.DENY
            t.Mouse("click", t.At(cap))
            Assert.Equal("Sato,Suzuki,Ito", t.Values("name"))
            CType(cap.Desc.Provider, CCaptionFieldProvider).UserSortable = EAllow.ALLOW
            t.Mouse("click", t.At(cap))
            Assert.Equal("Ito,Sato,Suzuki", t.Values("name"))
            Assert.Same(cap, t.SortState.Field)
        End Using
    End Sub

    <Fact> Public Sub ConstFieldKeepsItsValue()
        Using t = TestTable.Create(People)
            Dim f = t.Content.Records(0).AddField("k", New CConstFieldProvider("K", "fixed"), New UTable.CGrid.CRegion(0, 5))
            ' Neither assigning nor Clear changes the constant value.
            f.Value = "other"
            f.Clear()
            Assert.Equal("fixed", f.Value)
        End Using
    End Sub
    <Fact> Public Sub PasteLandsInTheFocusedColumnWhenFirstColumnsAreNotSelectable()
        Using t = TestTable.Create(People)
            ' Column 0 ("no") is not selectable. The pasted row starts at the focused name column,
            ' and its second cell goes to city.
            t.NotSelectableCols = 1
            t.F(0, "name").Focus()
            t.ClipboardPaste("x" & vbTab & "y" & vbCrLf, False)
            Assert.Equal("x", t.F(0, "name").Value)
            Assert.Equal("y", t.F(0, "city").Value)
        End Using
    End Sub
End Class
