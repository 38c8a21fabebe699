Imports System.ComponentModel
Imports System.IO
Imports System.Reflection

Public Class InputTests

    ''' <summary>
    ''' ClassicCombo picks the plain combo (_innerCombo) instead of the rich one (_innerRichCombo),
    ''' as CombosShowRowsOfTheSelectTable checks.
    ''' </summary>
    Friend Shared Function Inp(schema As CInputSchema, Optional classicCombo As Boolean = False) As TestInput
        Dim i As New TestInput With {.ClassicCombo = classicCombo}
        i.Schema = schema
        Return i
    End Function

    ''' <summary>Hands a key to the control as Windows Forms does for a dialog key.</summary>
    Friend Shared Sub Key(c As Object, k As Keys)
        ' ProcessDialogKey is protected on Control, so it is reached by reflection. DoEvents lets
        ' the messages the key posts, such as opening a drop-down, run before the caller asserts.
        GetType(Control).GetMethod("ProcessDialogKey", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(c, {k})
        Application.DoEvents()
    End Sub

    ''' <summary>Types the characters as the message loop hands a key on: the key down first, then its character.</summary>
    Friend Shared Sub Type(c As Control, text As String)
        For Each ch In text
            ' &H100 is WM_KEYDOWN, offered to PreProcessMessage. Only when that does not handle it
            ' is &H102 (WM_CHAR) sent straight to the protected WndProc, so a key eaten in
            ' pre-processing yields no character. The character code doubles as the key code,
            ' which matches Keys for digits and upper-case letters.
            If Not c.PreProcessMessage(Message.Create(c.Handle, &H100, New IntPtr(AscW(ch)), IntPtr.Zero)) Then
                c.GetType().GetMethod("WndProc", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(c, {Message.Create(c.Handle, &H102, New IntPtr(AscW(ch)), IntPtr.Zero)})
            End If
        Next
    End Sub

    ''' <summary>The select table of the combos: code, name.</summary>
    Friend Class Fruits
        Implements ISelectTableBuilder
        Public Function CreateSelectTable(schema As CInputSchema) As DataTable Implements ISelectTableBuilder.CreateSelectTable
            Dim t As New DataTable
            t.Columns.Add("code", GetType(String))
            t.Columns.Add("name", GetType(String))
            t.Rows.Add("A", "Apple") : t.Rows.Add("B", "Banana") : t.Rows.Add("C", "Cherry")
            Return t
        End Function
    End Class

    ''' <summary>
    ''' A one-character code combo whose drop-down also shows the 10-character name column from
    ''' Fruits.
    ''' </summary>
    Friend Shared Function FruitSchema(key As String) As CInputSchema
        Return MSCM.String(1).KeyIs(key).FieldNameIs("code").ControlTypeIs(MEnum.EControlType.COMBO) _
            .DropDownFieldsAre(MSCM.String(10).FieldNameIs("name")).SelectTableBuilderIs(New Fruits)
    End Function

    <Fact> Public Sub FormInputsTakeValuesAndRejectBadOnes()
        ' A five-character field that accepts digits only, so text breaking the pattern or the
        ' length is refused and the box keeps its last good text.
        Dim txt = Inp(MSCM.String(5, , , "^[0-9]*$").KeyIs("code"))
        ' Six digits with two decimals and a maximum of 5000. 9999 is over the maximum, so the
        ' value is expected to become Nothing.
        Dim num = Inp(MSCM.Number(6, 2, False, False, True).KeyIs("price").MaxValueIs(5000D))
        Dim masked = Inp(MSCM.String(8).KeyIs("tel").MaskIs("0000-000"))
        Dim lbl = Inp(MSCM.Date().KeyIs("shown").ControlTypeIs(MEnum.EControlType.LABEL))
        Dim chk = Inp(MSCM.Bool("Done").KeyIs("done"))
        Dim memo = Inp(MSCM.String(40, ImeMode.NoControl, True).KeyIs("memo").CaptionIs("Memo"))
        Dim free = Inp(MSCM.String(0).KeyIs("free"))
        Dim fkeys As New TestFunctionKey
        Dim r1 As New URadioButtonBase With {.Text = "one"}, r2 As New URadioButtonBase With {.Text = "two"}
        Using f = TestForm.Open(txt, num, masked, lbl, chk, memo, free, r1, r2, fkeys)
            Assert.True(f.IsLoaded)
            Dim box = Assert.IsType(Of _innerText)(txt.InnerControl)
            box.Text = "12"
            box.Text = "12a"
            Assert.Equal("12", txt.Value)
            box.Text = "123456"
            Assert.Equal("12", box.Text)
            ' Length 0 is no limit.
            free.InnerControl.Control.Text = "abc"
            Assert.Equal("abc", free.Value)
            num.Value = 1234.5D
            Assert.Equal(1234.5D, CDec(num.Value))
            Assert.Equal("1,234.50", num.GetText)
            num.Value = 9999D
            Assert.Null(num.Value)
            Assert.IsType(Of _innerMaskedText)(masked.InnerControl)
            ' The mask 0000-000 puts the seven digits around the dash: 0312345 becomes 0312-345.
            masked.Value = "0312345"
            Assert.Equal("0312-345", masked.InnerControl.Control.Text)
            lbl.Value = #2024/02/29#
            Assert.Equal("2024/02/29", CType(lbl.InnerControl, ULabel).Text)
            Assert.False(lbl.InnerControl.Focusable)
            chk.Value = True
            Assert.True(CType(chk.InnerControl, CheckBox).Checked)
            ' A multi-line text is edited in FmInputText; a line too long for the schema is refused there.
            Dim timer As New Timer With {.Interval = 100}
            ' OpenDropDown shows the dialog modally and does not return until it closes, so the
            ' timer's tick acts inside the dialog's loop. The 41-character line is over the memo's
            ' 40, so it is refused and the two-line text is what OK saves.
            AddHandler timer.Tick, Sub()
                                       timer.Stop()
                                       Dim dlg = Application.OpenForms.OfType(Of FmInputText).Single
                                       Dim tb = dlg.Controls.OfType(Of UTextBox).Single
                                       tb.Text = "one" & vbCrLf & "two"
                                       tb.Text = New String("x"c, 41)
                                       dlg.BtnOK.PerformClick()
                                   End Sub
            timer.Start()
            CType(memo.InnerControl, _innerText).OpenDropDown()
            Assert.Equal("one" & vbCrLf & "two", memo.Value)
            ' The radio maps value 1 to r1 and value 2 to r2; setting 2 checks r2 and reading it
            ' back gives 2.
            Dim radio As New CInputRadio(MSCM.Number(1).KeyIs("r"))
            radio.Add(1, r1) : radio.Add(2, r2)
            radio.Value = 2
            Assert.True(r2.Checked)
            Assert.Equal(2D, CDec(radio.Value))

            ' The function-key bar runs the proc of F1 after the form's inputs validate.
            Dim proc As New TestProc
            fkeys.Assign(Keys.F1, proc)
            fkeys.UpdateButtons()
            Assert.Same(fkeys, f.FunctionControl)
            Assert.Equal("Run", fkeys.Buttons(Keys.F1).Text)
            ' F2 has no proc assigned, so it adds no call and the count stays at 1.
            fkeys.InvokeProc(Keys.F1)
            fkeys.InvokeProc(Keys.F2)
            Assert.Equal(1, proc.Calls)
        End Using
    End Sub

    <Fact> Public Sub CombosShowRowsOfTheSelectTable()
        Dim rich = Inp(FruitSchema("fruit"))
        Dim classic = Inp(FruitSchema("fruit2").ComboNullItemIs(False), True)
        Using f = TestForm.Open(rich, classic)
            Dim inner = Assert.IsType(Of _innerRichCombo)(rich.InnerControl)
            rich.Value = "B"
            Assert.Equal("B Banana", inner.Text)
            ' Z is not a code in the select table, so the value is cleared.
            rich.Value = "Z"
            Assert.Null(rich.Value)
            rich.Value = "A"
            inner.Focus()
            ' Alt+Down opens the drop-down on A. The pump lets it show, Down moves to B, and Enter
            ' takes B and closes the drop-down.
            Key(inner, Keys.Alt Or Keys.Down)
            Assert.NotNull(CType(inner, URichComboBox).DropDown.DropDownForm)
            TestForm.Pump(200)
            Key(inner, Keys.Down)
            Key(inner, Keys.Enter)
            Assert.Null(CType(inner, URichComboBox).DropDown.DropDownForm)
            Assert.Equal("B", rich.Value)

            Dim box = Assert.IsType(Of _innerCombo)(classic.InnerControl)
            ' ComboNullItemIs(False) leaves no blank entry, so only the three fruit rows are
            ' listed.
            Assert.Equal(3, box.Items.Count)
            classic.Value = "C"
            Assert.Equal("C Cherry", box.Text)
        End Using
    End Sub

    <Fact> Public Sub DateBoxOpensCalendarAndTakesTheDate()
        Dim dt = Inp(MSCM.Date().KeyIs("day"))
        Using f = TestForm.Open(dt)
            dt.Value = #2024/02/29#
            Assert.Equal("2024/02/29", dt.GetText)
            Dim box = Assert.IsType(Of _innerDate)(dt.InnerControl)
            box.Focus()
            box.DropDown()
            Assert.NotNull(box.CalendarForm)
            dt.ExteriorClicked()
            Assert.Null(box.CalendarForm)
            ' A date chosen in the calendar closes it and becomes the value.
            box.DropDown()
            Dim cal = box.CalendarForm.Controls.OfType(Of MonthCalendar).Single
            cal.SetDate(#2024/03/15#)
            ' SetDate only moves the selection and does not raise DateSelected, so the protected
            ' OnDateSelected is invoked by reflection, as a user's pick would do.
            GetType(MonthCalendar).GetMethod("OnDateSelected", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(cal, {New DateRangeEventArgs(#2024/03/15#, #2024/03/15#)})
            Assert.Null(box.CalendarForm)
            Assert.Equal(#2024/03/15#, CDate(dt.Value))
            ' Month 13 is not a date, so validation is expected to clear the value.
            box.Text = "2024/13/01"
            dt.RaiseValidate()
            Assert.Null(dt.Value)
        End Using
    End Sub

    <Fact> Public Sub TypedDigitsMakeTheDateAndTheCalendarShowsItsDays()
        Dim dt = Inp(MSCM.Date().KeyIs("day"))
        Using f = TestForm.Open(dt)
            Dim box = Assert.IsType(Of _innerDate)(dt.InnerControl)
            ' 8.25 points is the small grid font the comment below refers to.
            box.Font = New Font(box.Font.FontFamily, 8.25F)
            box.Focus()
            ' Eight digits typed in a row are expected to make 2024/03/15 without separators.
            Type(box, "20240315")
            Assert.Equal(#2024/03/15#, CDate(dt.Value))
            ' At a grid's small font the calendar still draws its day numbers (dark pixels in its lower half).
            box.DropDown()
            Dim cal = box.CalendarForm.Controls.OfType(Of MonthCalendar).Single
            Using bmp As New Bitmap(cal.Width, cal.Height)
                cal.DrawToBitmap(bmp, New Rectangle(Point.Empty, cal.Size))
                ' Each index i covers the lower half row by row: x = i Mod width and y = height \
                ' 2 + i \ width. For a 200-wide calendar, i = 450 is x 50 on the third row of that
                ' half. Pixels darker than 0.3 brightness count as drawn day numbers.
                Dim dark = Enumerable.Range(0, cal.Width * (cal.Height \ 2)).Count(Function(i) bmp.GetPixel(i Mod cal.Width, cal.Height \ 2 + i \ cal.Width).GetBrightness < 0.3)
                Assert.True(dark > 100, dark & " dark pixels")
            End Using
        End Using
    End Sub

    ''' <summary>Counts Enter on the input; a second, nested one is not passed on.</summary>
    Private Class EnterCountingInput
        Inherits TestInput
        Public Entered As Integer
        Protected Overrides Sub OnEnter(e As EventArgs)
            Entered += 1
            ' Only the first Enter reaches the base class; the count still records any later one.
            If Entered = 1 Then MyBase.OnEnter(e)
        End Sub
    End Class

    <Fact> Public Sub ClickIntoAnotherInputEntersItOnce()
        Dim code = Inp(MSCM.String(6).KeyIs("code"))
        Dim price As New EnterCountingInput With {.Schema = MSCM.Number(8).KeyIs("price")}
        Using f = TestForm.Open(code, price)
            code.Select()
            ' A mouse click focuses the inner box as Focus does.
            price.InnerControl.Control.Focus()
            ' Exactly one Enter shows that focusing the inner box entered the input once, not
            ' twice.
            Assert.Equal(1, price.Entered)
            Assert.True(price.InnerControl.Control.Focused)
        End Using
    End Sub

    <Fact> Public Sub PostalCodeFillsTheAddressFromThePostalFile()
        Dim dir = Path.Combine(Path.GetTempPath, "common-postal-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(dir)
        ' The file is named by the first three digits of the code and written in code page 932.
        ' Its line holds the code, three kana parts and three kanji parts.
        File.WriteAllText(Path.Combine(dir, "100"), "1000001,ﾄｳｷｮｳﾄ,ﾁﾖﾀﾞｸ,ﾁﾖﾀﾞ,東京都,千代田区,千代田" & vbCrLf, Text.Encoding.GetEncoding(932))
        ' The trailing slash is kept because the path is set as a directory prefix.
        MFrameworkSettings.PostalPath = dir & "/"
        Dim zip = Inp(MSCM.Postal().KeyIs("zip").ValidateHandlerFactoryIs(New CPostalHandler.Factory))
        Dim kanji = Inp(MSCM.String(40, ImeMode.NoControl).KeyIs("kanji"))
        Dim kana = Inp(MSCM.String(40, ImeMode.NoControl).KeyIs("kana"))
        AddHandler zip.SetUpValidateHandler, Sub(s As Object, ByRef h As CValidateHandler)
                                                 h.AddField(Postal.MPostal.ADDRESS_KANJI, kanji)
                                                 h.AddField(Postal.MPostal.ADDRESS_KANA, kana)
                                             End Sub
        Using f = TestForm.Open(zip, kanji, kana)
            zip.Value = "1000001"
            Assert.True(zip.RaiseValidate())
            ' Validation fills both fields with their parts joined, and the code is shown with a
            ' dash after three digits.
            Assert.Equal("100-0001", zip.GetText)
            Assert.Equal("東京都千代田区千代田", kanji.Value)
            Assert.Equal("ﾄｳｷｮｳﾄﾁﾖﾀﾞｸﾁﾖﾀﾞ", kana.Value)
            ' A two-digit code is incomplete, so validation is expected to clear it.
            zip.Value = "12"
            zip.RaiseValidate()
            Assert.Null(zip.Value)
        End Using
        ' The directory is removed only after the form closes; an assertion that fails first
        ' leaves it in the temp folder.
        Directory.Delete(dir, True)
    End Sub

End Class
