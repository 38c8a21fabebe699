Imports System.Reflection
Imports System.Windows.Forms
Imports rapidreport.designer
Imports teltarix.common
Imports teltarix.table
Imports Xunit

''' <summary>
''' The property table of the designer shows what is selected, commits edits through the
''' controller (undo, redo, save) and opens the editors of text, expressions, formats and sort keys.
''' </summary>
Public Class PropertyTableTests

    ''' <summary>
    ''' Builds a designer form that is already shown, over a report held in memory. The data source
    ''' is the edit type, with a string column name and a number column price. The paper is A4 with
    ''' a top margin of 20, and there is one content of height 100. Its elements are a text element
    ''' at index 0 and a field element at index 1, and the tests address elements by these indexes.
    ''' </summary>
    Private Shared Function NewDesigner() As FmDesigner
        MFramework.InitializeFramework()
        Style.MStyle.Load(New Hashtable())
        Dim env As New Environment(New Environment.StartupLogClass(), New List(Of Assembly), New List(Of Hashtable), Nothing, Nothing)
        Dim runner As New Runner(New Controller(env), New ExecuteOptions())
        runner.NewInstance()
        runner.Instance.DataSrcType = Runner.EDataSrcType.EDIT
        runner.Instance.Cols = New Fetch.Cols()
        runner.Instance.Cols.AddCol("name", Fetch.EType.STRING)
        runner.Instance.Cols.AddCol("price", Fetch.EType.NUMBER)
        runner.Instance.ReportDesc = Json.MJson.MakeHash(New IO.StringReader(
            "{paper: {type: 'a4', margin: {top: 20}}, group: {contents: [{size: {initial: 100}, elements: [" &
            "{type: 'text', text: 'abc', layout: {x1: 0, y1: 0, x2: 100, y2: 20}}," &
            "{type: 'field', exp: '.name', layout: {x1: 0, y1: 30, x2: 100, y2: 50}}]}]}}"))
        ' Showing the form and pumping messages with DoEvents lets its load handling run before
        ' the tests touch the controller and its property table.
        Dim fm As New FmDesigner(runner)
        fm.Show()
        Application.DoEvents()
        Return fm
    End Function

    ''' <summary>
    ''' Reads an element straight from the description held by the controller's report design, so
    ''' asserts see what the edits wrote into the design.
    ''' </summary>
    Private Shared Function Elem(c As Controller, i As Integer) As Hashtable
        Return c.Env.ReportDesign.GroupDesign.ContentDesigns(0).Desc("elements")(i)
    End Function

    ''' <summary>
    ''' Scans the table's records and returns the field of the first record that has the key. It
    ''' returns Nothing when no row shows that property, and the tests use this to assert that a
    ''' property is hidden.
    ''' </summary>
    Private Shared Function Field(t As UPropertyTable, key As String) As CInputField
        For Each r As UTable.CRecord In t.Content.Records
            If r.Fields.ContainsKey(key) Then Return CType(r.Fields(key), CInputField)
        Next
        Return Nothing
    End Function

    ''' <summary>Types a value into a property's field and leaves it, as the user does.</summary>
    Private Shared Sub Enter(t As UPropertyTable, key As String, value As String)
        ' Gives the table focus and points it at the property's field. StartEdit then hands back
        ' the editor control, whose Text is set. LeaveEdit("ENTER") commits the edit as the Enter
        ' key would, and DoEvents lets queued window messages run before the caller asserts.
        t.Focus()
        t.FocusField = Field(t, key)
        CType(t.StartEdit(), Control).Text = value
        t.LeaveEdit("ENTER")
        Application.DoEvents()
    End Sub

    ''' <summary>Pushes the button of a property's row, as a click does.</summary>
    Private Shared Sub PushButton(t As UPropertyTable, key As String)
        ' Each property row has a companion field under "_button". The click handler is a
        ' non-public instance method of UTable, so it is called through reflection with that field
        ' as its only argument.
        Dim b As UTable.CField = Field(t, key).Record.Fields("_button")
        GetType(UTable).GetMethod("raiseFieldButtonClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(t, {b})
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Controls.Find searches nested controls too, and the first match is used; a name with no
    ''' match makes the (0) index throw.
    ''' </summary>
    Private Shared Sub SetText(f As Form, name As String, text As String)
        f.Controls.Find(name, True)(0).Text = text
    End Sub

    Private Shared Sub Ok(f As Form, name As String)
        CType(f.Controls.Find(name, True)(0), Button).PerformClick()
    End Sub

    ''' <summary>
    ''' Edits go through the property table into the element. They are undone newest first, and the
    ''' element is saved as part of the description under "report".
    ''' </summary>
    <Fact>
    Public Sub SelectedElementIsShownEditedUndoneRedoneAndSaved()
        Dim fm As FmDesigner = NewDesigner()
        Dim path As String = IO.Path.GetTempFileName()
        Try
            Dim c As Controller = fm.Controller
            Dim t As UPropertyTable = c.PropertyTable
            ' The text element has no expression row, so exp is Nothing while text and layout.x2
            ' show the element's values.
            c.SelectElement(c.Env.ReportDesign.GroupDesign.ContentDesigns(0), Elem(c, 0))
            Assert.Equal("abc", Field(t, "text").Value)
            Assert.Equal("100", Field(t, "layout.x2").Value)
            Assert.Null(Field(t, "exp"))

            Enter(t, "text", "xyz")
            Enter(t, "layout.x2", "120.5")
            Assert.Equal("xyz", Elem(c, 0)("text"))
            ' The typed "120.5" is stored as a number, so it is read back with CDbl rather than
            ' compared as text.
            Assert.Equal(120.5, CDbl(Elem(c, 0)("layout")("x2")))

            ' The first Undo reverses only the x2 edit, back to 100, and the second restores the
            ' text. Redo then reapplies only the text edit, and the row shows "xyz" again.
            c.Undo()
            Assert.Equal(100, CInt(Elem(c, 0)("layout")("x2")))
            c.Undo()
            Assert.Equal("abc", Elem(c, 0)("text"))
            Assert.Equal("abc", Field(t, "text").Value)
            c.Redo()
            Assert.Equal("xyz", Field(t, "text").Value)

            ' Entering a row shows its help (the text element's own before the general one);
            ' pasting commits like typing.
            t.FocusField = Field(t, "text")
            Assert.Equal(c.Env.PropertyHelp("text.text"), fm.Controls.Find("TxtPropertyHelp", True)(0).Text)
            ' The Windows Forms clipboard needs an STA thread, so this line relies on the test
            ' running on one.
            Clipboard.SetText("pasted")
            t.ClipboardPaste()
            Assert.Equal("pasted", Elem(c, 0)("text"))

            fm.Runner.Save(path)
            ' The saved file wraps the design under "report", one level above the group path used
            ' in memory.
            Dim saved As Hashtable = Json.MJson.MakeHash(path)
            Assert.Equal("pasted", saved("report")("group")("contents")(0)("elements")(0)("text"))
        Finally
            fm.Runner.Step = Runner.EStep.FETCH
            fm.Close()
            IO.File.Delete(path)
        End Try
    End Sub

    <Fact>
    Public Sub TextExpressionFormatAndSortKeysChangeThroughTheirEditors()
        Dim fm As FmDesigner = NewDesigner()
        Try
            Dim c As Controller = fm.Controller
            Dim t As UPropertyTable = c.PropertyTable
            Dim cd = c.Env.ReportDesign.GroupDesign.ContentDesigns(0)
            ' The robot answers forms by type. Each handler here is registered before the button
            ' push that opens its form, and robot.Messages collects the messages that are shown.
            Using robot As New DataSourceTests.Robot()
                c.SelectElement(cd, Elem(c, 0))
                ' A sample value with a quote and a brace is embedded, then opened again from inside
                ' its expression.
                Dim mocks As New List(Of String)
                ' The text editor first types "TOTAL" plus CRLF with the caret at the end, then
                ' embeds an expression. That first embed is answered by the handler registered
                ' below, before the push on text.
                robot.On(Of FrmEditText)(Sub(f)
                                             Dim box = CType(f.Controls.Find("TxtText", True)(0), TextBox)
                                             SetText(f, "TxtText", "TOTAL" & vbCrLf)
                                             box.SelectionStart = box.Text.Length
                                             Ok(f, "BtnEmbedExp")
                                             ' This handler is registered only after the first
                                             ' embed, so it answers the second embed. It records
                                             ' what the expression editor shows and cancels.
                                             robot.On(Of FrmEditExpWithMock)(Sub(g)
                                                                                  mocks.Add(g.Controls.Find("TxtExp", True)(0).Text)
                                                                                  mocks.Add(g.Controls.Find("TxtMock", True)(0).Text)
                                                                                  Ok(g, "BtnCancel")
                                                                              End Sub)
                                             ' The text at this point is "TOTAL", then CRLF, then
                                             ' #{.name,'it\'s}'}. Length minus 2 puts the caret
                                             ' before the final "'}", inside the embedded
                                             ' expression, so the editor reopens on it.
                                             box.SelectionStart = box.Text.Length - 2
                                             Ok(f, "BtnEmbedExp")
                                             Ok(f, "BtnOK")
                                         End Sub)
                ' The sample it's} comes out embedded as #{.name,'it\'s}'}. The quote is escaped
                ' with a backslash, and the brace stays inside the quoted sample.
                robot.On(Of FrmEditExpWithMock)(Sub(f)
                                                     SetText(f, "TxtExp", ".name")
                                                     SetText(f, "TxtMock", "it's}")
                                                     Ok(f, "BtnOK")
                                                 End Sub)
                PushButton(t, "text")
                Assert.Equal("TOTAL" & vbCrLf & "#{.name,'it\'s}'}", Elem(c, 0)("text"))
                ' Reopening from inside the embed parses the expression and sample back to .name
                ' and the unescaped it's}.
                Assert.Equal({".name", "it's}"}, mocks.ToArray())

                ' The field element's expression editor opens on its current .name, and its field
                ' list includes the price column.
                c.SelectElement(cd, Elem(c, 1))
                robot.On(Of FrmEditExpWithMock)(Sub(f)
                                                     Assert.Equal(".name", f.Controls.Find("TxtExp", True)(0).Text)
                                                     Assert.Contains(".price", CType(f.Controls.Find("LstField", True)(0), ListBox).Items.Cast(Of Object).Select(Function(o) o.ToString()))
                                                     SetText(f, "TxtExp", ".price")
                                                     SetText(f, "TxtMock", "100")
                                                     Ok(f, "BtnOK")
                                                 End Sub)
                PushButton(t, "exp")
                Assert.Equal(".price", Elem(c, 1)("exp"))
                ' The sample typed into TxtMock is stored under the element's "mock" key.
                Assert.Equal("100", Elem(c, 1)("mock"))

                ' Choosing a formatter brings its format row, whose button opens the format editor.
                Enter(t, "formatter", "default")
                robot.On(Of FmEditFormat)(Sub(f)
                                              SetText(f, "TxtFormat", "#,##0")
                                              Ok(f, "BtnOk")
                                          End Sub)
                PushButton(t, "formatter.format")
                Assert.Equal("#,##0", Elem(c, 1)("formatter")("format"))
                Assert.Equal("default", Elem(c, 1)("formatter")("type"))

                ' Group properties are edited after SelectGroup. The comment typed with CRLF is
                ' stored with a bare LF.
                c.SelectGroup(c.Env.ReportDesign.GroupDesign)
                robot.On(Of FrmEditComment)(Sub(f)
                                                SetText(f, "TxtComment", "A" & vbCrLf & "B")
                                                Ok(f, "BtnOk")
                                            End Sub)
                PushButton(t, "comment")
                Assert.Equal("A" & vbLf & "B", c.Env.ReportDesign.GroupDesign.Desc("comment"))
                robot.On(Of FrmEditSortKeys)(Sub(f)
                                                 SetText(f, "TxtKeys", "name,^price")
                                                 Ok(f, "BtnOK")
                                             End Sub)
                ' The comma-separated keys become a list of two strings, and the row shows them
                ' joined back as typed.
                PushButton(t, "sort_keys")
                Assert.Equal(New ArrayList From {"name", "^price"}, c.Env.ReportDesign.GroupDesign.Desc("sort_keys"))
                Assert.Equal("name,^price", Field(t, "sort_keys").Value)
                Assert.False(robot.TimedOut)
            End Using
            ' The group had no sort_keys before, so undoing the last edit removes the key rather
            ' than leaving an empty list.
            c.Undo()
            Assert.Null(c.Env.ReportDesign.GroupDesign.Desc("sort_keys"))
        Finally
            fm.Runner.Step = Runner.EStep.FETCH
            fm.Close()
        End Try
    End Sub

    <Fact>
    Public Sub ValueTheTypeRefusesIsRejectedWithTheMessage()
        Dim fm As FmDesigner = NewDesigner()
        Try
            Dim c As Controller = fm.Controller
            Dim t As UPropertyTable = c.PropertyTable
            c.SelectReport()
            ' Counting undo steps first shows that a rejected value adds none.
            Dim steps As Integer = c.UndoBuffer.Buff.Count
            Using robot As New DataSourceTests.Robot()
                ' A non-numeric value in a numeric property shows a single message. The row and
                ' the description keep 20, and no undo step is added.
                Enter(t, "paper.margin.top", "abc")
                Assert.Equal({"「上余白」には数値を入力してください"}, robot.Messages)
            End Using
            Assert.Equal("20", Field(t, "paper.margin.top").Value)
            Assert.Equal(20, CInt(c.Env.ReportDesign.Desc("paper")("margin")("top")))
            Assert.Equal(steps, c.UndoBuffer.Buff.Count)
            ' A value typed into a drop-down property that is not in its list.
            c.SelectElement(c.Env.ReportDesign.GroupDesign.ContentDesigns(0), Elem(c, 0))
            ' The valid value center is committed first, so the rejected "middle" can be checked
            ' to leave center in place.
            Enter(t, "halign", "center")
            Using robot As New DataSourceTests.Robot()
                Enter(t, "halign", "middle")
                Assert.Equal({"「横位置」には一覧の値を指定してください"}, robot.Messages)
            End Using
            Assert.Equal("center", Elem(c, 0)("halign"))
        Finally
            fm.Runner.Step = Runner.EStep.FETCH
            fm.Close()
        End Try
    End Sub

    <Fact>
    Public Sub EditOfSeveralElementsWritesEachAndKeepsWhatTheyDoNotShare()
        Dim fm As FmDesigner = NewDesigner()
        Try
            Dim c As Controller = fm.Controller
            Dim t As UPropertyTable = c.PropertyTable
            Dim cd = c.Env.ReportDesign.GroupDesign.ContentDesigns(0)
            ' Only properties that both types have are shown. layout.x1 is 0 in both elements and
            ' shows "0". layout.y1 is 0 and 30, so its field value is Nothing.
            c.SelectElements(cd, New List(Of Hashtable) From {Elem(c, 0), Elem(c, 1)})
            ' Only properties both types have are shown; differing values show empty.
            Assert.Null(Field(t, "text"))
            Assert.Null(Field(t, "layout.y1").Value)
            Assert.Equal("0", Field(t, "layout.x1").Value)
            ' The value is written into each element. y1, which was not edited, keeps each
            ' element's own value.
            Enter(t, "layout.x1", "5")
            Assert.Equal(5, CInt(Elem(c, 0)("layout")("x1")))
            Assert.Equal(5, CInt(Elem(c, 1)("layout")("x1")))
            Assert.Equal(0, CInt(Elem(c, 0)("layout")("y1")))
            Assert.Equal(30, CInt(Elem(c, 1)("layout")("y1")))
            ' One Undo restores x1 in both elements, so the edit of several elements is a single
            ' undo step.
            c.Undo()
            Assert.Equal(0, CInt(Elem(c, 1)("layout")("x1")))
        Finally
            fm.Runner.Step = Runner.EStep.FETCH
            fm.Close()
        End Try
    End Sub

End Class
