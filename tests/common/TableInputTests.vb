''' <summary>
''' A schema-driven input table (UInputTableBase through a table provider) with a drop-down and
''' an auto-suggest field.
''' </summary>
Public Class TableInputTests

    ''' <summary>
    ''' Returns a one-column table of the fixed names that start with the typed value; "Ap" keeps
    ''' Apple and Apricot. StartsWith is case-sensitive, and an empty value keeps all three.
    ''' </summary>
    Private Class Suggest
        Implements ISuggestTableBuilder
        Public Function CreateSuggestTable(a As CAutoSuggest) As DataTable Implements ISuggestTableBuilder.CreateSuggestTable
            Dim t As New DataTable
            t.Columns.Add("name", GetType(String))
            For Each s In {"Apple", "Apricot", "Banana"}
                If s.StartsWith(CStr(a.Value)) Then t.Rows.Add(s)
            Next
            Return t
        End Function
    End Class

    ''' <summary>
    ''' The record provider is handed back through ByRef so the caller could use it later. Each
    ''' l.Next places the next field in the layout: a 10-long auto-suggest text, a 3-digit number,
    ''' and the fruit drop-down.
    ''' </summary>
    Private Shared Function Table(ByRef rp As TestInputTable.RecordProvider) As TestInputTable
        Dim t As New TestInputTable With {.Size = New Size(400, 200)}
        rp = New TestInputTable.RecordProvider
        Dim l As New CLayoutBuilder
        rp.AddField(MSCM.String(10).KeyIs("name").FieldNameIs("name").AutoSuggestIs(True).SuggestTableBuilderIs(New Suggest), l.Next)
        rp.AddField(MSCM.Number(3).KeyIs("qty").FieldNameIs("qty"), l.Next)
        rp.AddField(InputTests.FruitSchema("fruit"), l.Next)
        t.Content.SetRecordProvider(rp)
        Return t
    End Function

    <Fact> Public Sub InputTableShowsRowsAndEditsWithDropDownAndSuggest()
        Dim rp As TestInputTable.RecordProvider = Nothing
        Dim t = Table(rp)
        Using f = TestForm.Open(t)
            Dim data As New DataTable
            data.Columns.Add("NAME") : data.Columns.Add("QTY", GetType(Decimal)) : data.Columns.Add("FRUIT")
            data.Rows.Add("Apple", 3, "A") : data.Rows.Add("Banana", 12, "B")
            ' The data columns are upper case (NAME, QTY, FRUIT) while the field names are lower
            ' case. The asserts on record 1 show that ShowData still fills each field.
            Assert.True(t.ShowData(data))
            Assert.Equal(2, t.Content.Records.Count)
            Dim fruit = CType(t.Content.Records(1).Fields("fruit"), CInputField)
            ' The drop-down field shows its code followed by the name, so the value B reads "B
            ' Banana".
            Assert.Equal("B Banana", fruit.GetText)
            Assert.Equal("12", CType(t.Content.Records(1).Fields("qty"), CInputField).GetText)

            ' A number too long for the schema is refused as it is typed.
            t.Focus()
            Dim qty = CType(t.Content.Records(0).Fields("qty"), CInputField)
            t.FocusField = qty
            ' StartEdit returns the editor for the focused field, and for a number field that is
            ' _innerNumber.
            Dim num = Assert.IsType(Of _innerNumber)(t.StartEdit())
            num.Text = "12"
            ' Number(3) allows at most three digits, so "1234" is rejected as it is set and the
            ' previous text "12" stays.
            num.Text = "1234"
            Assert.Equal("12", num.Text)
            ' LeaveEdit with ENTER commits the editor's text into the field's value and reports
            ' success.
            Assert.True(t.LeaveEdit("ENTER"))
            Assert.Equal(12D, CDec(qty.Value))

            ' Drop-down: the editor opens with the list, Down and Enter choose the next row.
            t.FocusField = fruit
            fruit.StartEditWithDropDown()
            Dim ed = Assert.IsType(Of _innerRichCombo)(t.Editor)
            Assert.NotNull(CType(ed, URichComboBox).DropDown.DropDownForm)
            ' Pumping lets the drop-down form finish showing before any key reaches it. Down then
            ' moves from B to the next row, C.
            TestForm.Pump(200)
            InputTests.Key(ed, Keys.Down)
            InputTests.Key(ed, Keys.Enter)
            t.LeaveEdit("ENTER")
            Assert.Equal("C", fruit.Value)

            ' Auto-suggest: typing "Ap" offers Apple and Apricot; Down picks the first.
            Dim name = CType(t.Content.Records(1).Fields("name"), CInputField)
            t.FocusField = name
            t.StartEdit()
            Dim box = Assert.IsType(Of _innerText)(t.Editor)
            box.Focus()
            box.Text = "Ap"
            Dim sw = Stopwatch.StartNew
            ' The suggestion list shows up only after messages are pumped, so the loop waits for
            ' it for at most 3 seconds.
            Do While box.AutoSuggest.DropDownForm Is Nothing AndAlso sw.ElapsedMilliseconds < 3000
                TestForm.Pump(50)
            Loop
            Assert.Equal(2, box.AutoSuggest.DropDownForm.Table.Content.Records.Count)
            ' Down selects the first suggestion, Apple, and Enter accepts it. Apple replaces the
            ' Banana shown before.
            InputTests.Key(box, Keys.Down)
            InputTests.Key(box, Keys.Enter)
            t.LeaveEdit("ENTER")
            Assert.Equal("Apple", name.Value)
        End Using
    End Sub

End Class
