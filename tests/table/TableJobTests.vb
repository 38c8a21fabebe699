Imports System.ComponentModel

''' <summary>
''' One test per job of the grid, driven through the table's own input paths.
''' </summary>
Public Class TableJobTests

    ''' <summary>
    ''' TestTable.Create turns these rows into records with five columns, whose keys the tests use:
    ''' no, name, city, age and member.
    ''' </summary>
    Private Shared ReadOnly People As Object()() = {
        New Object() {"Sato", "Tokyo", 34, True}, New Object() {"Suzuki", "Osaka", 28, False},
        New Object() {"Takahashi", "Nagoya", 45, True}, New Object() {"Tanaka", "Osaka", 39, False}}

    <Fact> Public Sub BuildsGridWithCaptionsAndDrawsIt()
        Using t = TestTable.Create(People)
            Assert.Equal(5, t.Cols.Count)
            Assert.Equal(4, t.Content.Records.Count)
            ' Caption fields are keyed through UTable.CaptionKey, not by the plain column key.
            Dim cap As CField = t.CaptionRecord.Fields(UTable.CaptionKey("city"))
            Assert.Equal("City", cap.Desc.Provider.Caption)
            Dim cell As CRenderCache.CField = t.RenderCache.FindField(t.F(2, "city"))
            ' The name column starts at x 40 and is 120 wide, so city starts at 160. Rows are 20
            ' high, so y 60 is the caption row plus two records above.
            Assert.Equal(New Rectangle(160, 60, 100, 20), cell.Rect)
            ' At gives a point inside a field's cell, and FindField on that point must find the
            ' same field.
            Assert.Same(t.F(2, "city"), t.RenderCache.FindField(t.At(t.F(2, "city"))).Field)
            Assert.Equal(Color.White.ToArgb, t.Pixel(New Point(cell.Rect.Right - 5, cell.Rect.Top + 3)).ToArgb)
            t.Setting.CaptionStyle = ECaptionStyle.FLAT
            t.Render()
            ' With the flat caption style, the caption at (250, 3) is drawn silver.
            Assert.Equal(Color.Silver.ToArgb, t.Pixel(New Point(250, 3)).ToArgb)
        End Using
    End Sub

    <Fact> Public Sub EditsCellThroughEditor()
        Using t = TestTable.Create(People)
            t.F(0, "city").Focus()
            ' Typing on a focused field opens a text editor that starts with the typed character.
            t.Type("K"c)
            Dim ed = Assert.IsType(Of CTextBoxEditor)(t.Editor)
            Assert.Equal("K", ed.Text)
            ed.AppendText("obe")
            ' Value follows the editor at once, while CommittedValue keeps the old text until the
            ' edit is left.
            Assert.Equal("Kobe", t.F(0, "city").Value)
            Assert.Equal("Tokyo", t.F(0, "city").CommittedValue)
            ' Leaving with ENTER commits the value and moves focus down one record.
            Assert.True(t.LeaveEdit("ENTER"))
            Assert.Equal("Kobe", t.F(0, "city").Value)
            Assert.Same(t.F(1, "city"), t.FocusField)
        End Using
    End Sub

    <Fact> Public Sub ValidatingCancelKeepsEditorAndValue()
        Using t = TestTable.Create(People)
            Dim seen As New List(Of String), asked As Integer = 0
            ' Cancel is set only for "bad", so that value keeps the editor open and nothing is
            ' committed.
            AddHandler t.FieldValidating, Sub(f, e)
                                              asked += 1
                                              e.Cancel = CStr(f.Value) = "bad"
                                          End Sub
            AddHandler t.FieldValidated, Sub(f) seen.Add(CStr(f.Value))
            t.F(1, "name").Focus()
            t.StartEdit().Value = "bad"
            Assert.False(t.LeaveEdit("ENTER"))
            Assert.NotNull(t.Editor)
            Assert.Equal(1, asked)
            Assert.Equal("Suzuki", t.F(1, "name").CommittedValue)
            t.Editor.Value = "good"
            Assert.True(t.LeaveEdit("ENTER"))
            Assert.Equal("good", t.F(1, "name").Value)
            ' SetValueIfValidated runs the same validation outside editing. "bad" is refused, the
            ' value stays, and FieldValidated is not raised, so seen holds only "good".
            Assert.False(t.F(2, "name").SetValueIfValidated("bad"))
            Assert.Equal("Takahashi", t.F(2, "name").Value)
            Assert.Equal({"good"}, seen.ToArray)
        End Using
    End Sub

    <Fact> Public Sub SortsByCodeAndByCaptionClick()
        Using t = TestTable.Create(People)
            t.Content.Sort("age", CSortState.EOrder.DESCEND)
            Assert.Equal("45,39,34,28", t.Values("age"))
            Dim cap As CField = t.CaptionRecord.Fields(UTable.CaptionKey("name"))
            ' The first caption click sorts the column ascending, and a second click reverses it.
            t.Mouse("click", t.At(cap))
            Assert.Equal("Sato,Suzuki,Takahashi,Tanaka", t.Values("name"))
            t.Mouse("click", t.At(cap))
            Assert.Equal("Tanaka,Takahashi,Suzuki,Sato", t.Values("name"))
            Assert.Equal(CSortState.EOrder.DESCEND, t.SortState.Order)
        End Using
    End Sub

    <Fact> Public Sub UndoesAndRedoesValueAddAndSort()
        Using t = TestTable.Create(People)
            ' Undo records nothing unless the buffer is enabled first.
            t.UndoBufferEnabled = True
            t.F(0, "name").Value = "Abe"
            Using t.EditBlock()
                t.Add({"Ueda", "Kyoto", 50, False})
            End Using
            t.Content.Sort("age")
            Assert.Equal("28,34,39,45,50", t.Values("age"))
            t.Undo()
            ' One undo reverts only the sort. The added record is still last, and the value change
            ' is kept.
            Assert.Equal("Abe,Suzuki,Takahashi,Tanaka,Ueda", t.Values("name"))
            ' Ctrl+Z undoes like Undo does: together they revert the add and then the value
            ' change.
            t.Key(Keys.Control Or Keys.Z)
            t.Undo()
            Assert.Equal("Sato,Suzuki,Takahashi,Tanaka", t.Values("name"))
            t.Redo()
            ' Ctrl+Y acts like Redo. Three redos restore the value, the add and the sort, leaving
            ' nothing to redo.
            t.Key(Keys.Control Or Keys.Y)
            t.Redo()
            Assert.Equal("28,34,39,45,50", t.Values("age"))
            Assert.Equal(0, t.RedoBuffer.Count)
        End Using
    End Sub

    <Fact> Public Sub ResizesFixesAndHidesColumns()
        Using t = TestTable.Create(People)
            ' This is the right border of column 1 (name) at y 10, inside the caption row.
            Dim border As New Point(t.RenderCache.Cols(1).To, 10)
            t.Mouse("move", border, System.Windows.Forms.MouseButtons.None)
            t.Mouse("down", border)
            t.Mouse("move", New Point(border.X + 30, 10))
            t.Mouse("up", New Point(border.X + 30, 10))
            ' Dragging the border 30 pixels widens name from 120 to 150, and the press on the
            ' caption does not sort.
            Assert.Equal(150, t.Cols(1).Size)
            Assert.Equal("Sato,Suzuki,Takahashi,Tanaka", t.Values("name"))
            ' Double-clicking column 3's border sets its width to somewhere between 20 and 50.
            t.Mouse("double", New Point(t.RenderCache.Cols(3).To, 10), System.Windows.Forms.MouseButtons.Left)
            Assert.InRange(t.Cols(3).Size, 20, 50)
            t.Cols(2).Visible = False
            t.Render()
            ' A hidden column's fields have no entry in the render cache.
            Assert.Null(t.RenderCache.FindField(t.F(0, "city")))
            ' A hidden row of one record: the records after it are still drawn.
            t.Content.Records(1).Rows(0).Visible = False
            t.Render()
            Assert.NotNull(t.RenderCache.FindField(t.F(2, "name")))
            t.Content.Records(1).Rows(0).Visible = True
            ' A field in a hidden column can't take focus.
            Assert.False(t.F(0, "city").Focusable)
            ' name is now 150 wide, so the fixed columns end at 40 + 150 = 190. member is drawn
            ' there once age has scrolled out.
            t.FixedCols = 2
            t.Form.Width = 250
            Application.DoEvents()
            t.HScrollTo(t.F(0, "member").GetRectangle)
            Assert.True(t.HScrollBar.Value > 0)
            Assert.Equal(40, t.RenderCache.FindField(t.F(0, "name")).Rect.X)
            Assert.Null(t.RenderCache.FindField(t.F(0, "age")))
            Assert.Equal(190, t.RenderCache.FindField(t.F(0, "member")).Rect.X)
        End Using
    End Sub

    <Fact> Public Sub ScrollsToFocusedRecordAndByWheel()
        Using t = TestTable.Create(People)
            ' 34 records no longer fit the client area, so the vertical bar appears.
            For i As Integer = 1 To 30
                t.Add({"n" & i, "c", i, False})
            Next
            t.Render()
            Assert.True(t.VScrollBar.Visible)
            t.F(33, "name").Focus()
            Dim v As Integer = t.VScrollBar.Value
            Assert.True(v > 0)
            Dim cell As Rectangle = t.RenderCache.FindField(t.F(33, "name")).Rect
            ' After focusing, the cell's bottom lies within the caption height plus the client
            ' height.
            Assert.True(cell.Bottom <= t.HeaderContent.LayoutCache.RowsSize + t.ClientSize.Height)
            t.SetVScrollValue(0)
            ' One wheel step scrolls 60 pixels, which is three 20-pixel records. Record 3 then
            ' sits at y 20, just under the caption, and record 2 has scrolled out.
            t.Mouse("wheel", New Point(50, 50), System.Windows.Forms.MouseButtons.None)
            Assert.Equal(60, t.VScrollBar.Value)
            Assert.Equal(New Rectangle(40, 20, 120, 20), t.RenderCache.FindField(t.F(3, "name")).Rect)
            Assert.Null(t.RenderCache.FindField(t.F(2, "name")))
            t.SetVScrollValue(100000)
            ' Larger values clamp to Maximum - LargeChange + 1, the last position a WinForms
            ' scroll bar can reach.
            Assert.Equal(t.VScrollBar.Maximum - t.VScrollBar.LargeChange + 1, t.VScrollBar.Value)
        End Using
    End Sub

    <Fact> Public Sub NavigatesByKeyboard()
        Using t = TestTable.Create(People)
            Assert.Same(t.F(0, "name"), t.FocusField)
            t.Key(Keys.Right)
            t.Key(Keys.Down)
            Assert.Same(t.F(1, "city"), t.FocusField)
            t.Key(Keys.Tab)
            Assert.Same(t.F(1, "age"), t.FocusField)
            t.Key(Keys.Enter)
            Assert.Same(t.F(2, "age"), t.FocusField)
            t.Key(Keys.Home)
            ' Home lands on name, not no, the row's first column.
            Assert.Same(t.F(2, "name"), t.FocusField)
            t.Key(Keys.Control Or Keys.End)
            Assert.Same(t.F(3, "member"), t.FocusField)
            t.Key(Keys.Shift Or Keys.Tab)
            Assert.Same(t.F(3, "age"), t.FocusField)
        End Using
    End Sub

    <Fact> Public Sub SelectsRangeByKeysAndMouse()
        Using t = TestTable.Create(People)
            t.F(1, "city").Focus()
            ' Shift with arrows extends the selection from the focused field into a 2 × 2 block of
            ' city and age.
            t.Key(Keys.Shift Or Keys.Down)
            t.Key(Keys.Shift Or Keys.Right)
            Dim m = t.SelectRange.FieldMatrix
            Assert.Equal({"Osaka", "28", "Nagoya", "45"}, m.SelectMany(Function(l) l).Select(Function(f) CStr(f.Value)).ToArray)
            Assert.True(t.SelectRange.IsInclude(t.F(2, "age")))
            Assert.False(t.SelectRange.IsInclude(t.F(0, "age")))
            t.Mouse("down", t.At(t.F(0, "name")))
            ' A mouse press clears the earlier selection, and the drag that follows selects name
            ' in four records.
            Assert.Null(t.SelectRange)
            t.Mouse("move", t.At(t.F(3, "name")))
            t.Mouse("up", t.At(t.F(3, "name")))
            Assert.Equal(4, t.SelectRange.FieldMatrix.Count)
            t.Key(Keys.Delete)
            ' Delete empties every selected field.
            Assert.Equal(",,,", t.Values("name"))
            t.Key(Keys.Control Or Keys.A)
            ' Ctrl+A selects all five columns.
            Assert.Equal(5, t.SelectRange.FieldMatrix(0).Count)
        End Using
    End Sub

    <Fact> Public Sub CopiesAndPastesRangeText()
        Using t = TestTable.Create(People)
            t.F(0, "name").Focus()
            t.SelectRange = t.CreateRange(t.F(0, "name"), t.F(1, "city"))
            Dim text As String = UTable.ClipboardText(t.SelectRange)
            ' Cells are joined by tabs, and every record ends with CRLF, including the last one.
            Assert.Equal("Sato" & vbTab & "Tokyo" & vbCrLf & "Suzuki" & vbTab & "Osaka" & vbCrLf, text)
            t.F(2, "name").Focus()
            t.ClipboardPaste(text, False)
            ' Pasting at record 2 fills two records and both columns, starting from the focused
            ' field.
            Assert.Equal("Sato,Suzuki,Sato,Suzuki", t.Values("name"))
            Assert.Equal("Tokyo,Osaka,Tokyo,Osaka", t.Values("city"))
            t.F(3, "name").Focus()
            t.ClipboardPaste("x" & vbCrLf & "y" & vbCrLf, True)
            ' With True, pasting past the end adds records: two lines pasted from record 3 need a
            ' fifth record.
            Assert.Equal(5, t.Content.Records.Count)
            Assert.Equal("y", t.F(4, "name").Value)
        End Using
    End Sub

    <Fact> Public Sub CopiesAndPastesThroughClipboardKeys()
        Using t = TestTable.Create(People)
            t.F(0, "city").Focus()
            t.Key(Keys.Control Or Keys.C)
            ' Ctrl+C puts the focused field on the system clipboard in the same text form.
            Assert.Equal("Tokyo" & vbCrLf, Clipboard.GetText())
            t.F(3, "city").Focus()
            t.Key(Keys.Control Or Keys.V)
            Assert.Equal("Tokyo", t.F(3, "city").Value)
        End Using
    End Sub

    <Fact> Public Sub DragsRecordByDraggableField()
        Using t = TestTable.Create(People)
            t.UndoBufferEnabled = True
            t.Mouse("down", t.At(t.F(0, "no")))
            ' Pressing on the no field starts dragging its record.
            Assert.Same(t.Content.Records(0), t.DraggingRecord)
            t.Mouse("move", t.At(t.F(1, "name")))
            t.Mouse("move", t.At(t.F(2, "name")))
            t.Mouse("up", t.At(t.F(2, "name")))
            Assert.Null(t.DraggingRecord)
            Assert.Equal("Suzuki,Takahashi,Sato,Tanaka", t.Values("name"))
            ' Dropping on record 2 moves record 0 there, and the whole move is a single undo step.
            Assert.Equal(1, t.UndoBuffer.Count)
            t.Undo()
            Assert.Equal("Sato,Suzuki,Takahashi,Tanaka", t.Values("name"))
        End Using
    End Sub

    <Fact> Public Sub MergesEqualValuesVertically()
        Using t = TestTable.Create(People)
            t.Content.Sort("city")
            t.Content.RecordProvider.FieldDescs("city").VerticalMerge = True
            ' After sorting, equal cities are adjacent. LayoutCacheInvalid forces a new layout so
            ' the merge takes effect.
            t.Content.LayoutCacheInvalid = True
            t.Render()
            Assert.Equal("Nagoya,Osaka,Osaka,Tokyo", t.Values("city"))
            Dim merged As CRenderCache.CField = t.RenderCache.FindField(t.F(1, "city"))
            ' The two equal values become one 40-high cell at record 1, and record 2's city gets
            ' no cell of its own.
            Assert.Equal(40, merged.Rect.Height)
            Assert.Null(t.RenderCache.FindField(t.F(2, "city")))
            t.F(2, "name").Focus()
            ' With record 2 focused, a point in the merged cell on record 1's row resolves to
            ' record 2's city.
            Assert.Same(t.F(2, "city"), t.RenderCache.FindField(t.At(t.F(1, "name")) + New Size(100, 0)).Field)
        End Using
    End Sub

    <Fact> Public Sub AppliesStyleLayers()
        Using t = TestTable.Create(People)
            ' The alternating color is made transparent so the content's yellow shows on record 1.
            t.Setting.AlterBackColor = Color.Transparent
            t.Content.Setting.BackColor = Color.Yellow
            t.F(1, "city").Setting.BackColor = Color.Red
            ' The handler replaces the setting only for record 1's age, over both the content
            ' color and the field color.
            AddHandler t.SetupSetting, Sub(f, ByRef s)
                                           If f.Key.Equals("age") AndAlso f.Record.Index = 1 Then s = New CSetting With {.BackColor = Color.Blue}
                                       End Sub
            t.Render()
            ' Samples the pixel 6 above the point At gives for the field.
            Dim px = Function(f As CField) t.Pixel(t.At(f) + New Size(0, -6)).ToArgb
            Assert.Equal(Color.Yellow.ToArgb, px(t.F(1, "name")))
            Assert.Equal(Color.Red.ToArgb, px(t.F(1, "city")))
            Assert.Equal(Color.Blue.ToArgb, px(t.F(1, "age")))
            t.F(1, "name").Focus()
            ' Focus turns the focused field light cyan, over the yellow.
            Assert.Equal(Color.LightCyan.ToArgb, px(t.F(1, "name")))
            ' The focused record's color is read from member on the same record 1.
            Assert.Equal(Color.PeachPuff.ToArgb, t.F(1, "no").Record.Fields("member").DynamicSetting.FocusRecordBackColor.ToArgb)
        End Using
    End Sub
End Class
