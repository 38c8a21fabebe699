Imports System.ComponentModel
Imports System.IO
Imports teltarix.common.Cast

Public Class UtilTests

    ''' <summary>
    ''' The same class serves as factory and handler. The instance made with Nothing is only a
    ''' factory, and GetHandler builds a fresh handler for each owner. Search writes "found" to the
    ''' owner and "also" to the field registered as "other".
    ''' </summary>
    Private Class FindHandler
        Inherits CSearchHandlerBase
        Implements ISearchHandlerFactory
        Public Sub New(owner As IInput)
            MyBase.New(owner)
        End Sub
        Public Function GetHandler(owner As IInput) As CSearchHandlerBase Implements ISearchHandlerFactory.GetHandler
            Return New FindHandler(owner)
        End Function
        Public Overrides Sub Search(sender As IInput)
            Decide("found")
            Decide("other", "also")
        End Sub
    End Class

    <Fact> Public Sub ValidationAndSearchHandlersReachTheForm()
        ' a has a caption and a search handler factory; b has only a caption.
        Dim a = InputTests.Inp(MSCM.String(10).KeyIs("a").CaptionIs("A").SearchHandlerFactoryIs(New FindHandler(Nothing)))
        Dim b = InputTests.Inp(MSCM.String(10).KeyIs("b").CaptionIs("B"))
        ' The validating handler requires a value in a. While a is empty, validation fails and
        ' ERR_REQUIRED reaches the form's ShowMessage.
        AddHandler a.SmartValidating, Sub(s, e) MValidate.Required(a)
        ' The handler is passed ByRef; adding b under "other" is what lets Decide("other", "also")
        ' write into b.
        AddHandler a.SetUpSearchHandler, Sub(s As Object, ByRef h As CSearchHandlerBase) h.AddField("other", b)
        Using f = TestForm.Open(a, b)
            Assert.False(a.RaiseValidate())
            Assert.Equal(CommonMessage.MCommonMessage.ERR_REQUIRED, f.Messages.Last)
            a.RaiseSearch()
            Assert.Equal("found", a.Value)
            Assert.Equal("also", b.Value)
            ' After the search, a holds "found", so Required passes.
            Assert.True(a.RaiseValidate())
            b.Value = "found"
            ' With a and b both "found", Unique throws. It names the later duplicate, b, as the
            ' cause and passes b's caption as the message parameter.
            Dim ex = Assert.Throws(Of CValidateException)(Sub() MValidate.Unique(New List(Of IInput) From {a, b}))
            Assert.Same(b, ex.CauseInput)
            Assert.Equal({"B"}, ex.MessageParam.ToArray)
        End Using
    End Sub

    <Fact> Public Sub JsonTreesAreSavedAndLoaded()
        Dim file = Path.GetTempFileName
        ' The tree covers a non-ASCII string, a list holding an integer, a decimal, a boolean and
        ' a null, and a nested hash.
        Dim tree As New Hashtable From {{"name", "表"}, {"rows", New ArrayList From {1, 2.5D, True, Nothing}}, {"sub", New Hashtable From {{"k", "v"}}}}
        MJson.WriteTree(tree, file)
        Dim back = MJson.MakeHash(file)
        Assert.Equal("表", back("name"))
        Assert.Equal(4, CType(back("rows"), ArrayList).Count)
        ' CDec is needed because the number read back is not guaranteed to be a Decimal.
        Assert.Equal(2.5D, CDec(CType(back("rows"), ArrayList)(1)))
        Assert.Null(CType(back("rows"), ArrayList)(3))
        Assert.Equal("v", CType(back("sub"), Hashtable)("k"))
        ' Only top-level elements are counted: a number, an array and an object make 3.
        Assert.Equal(3, MJson.MakeArray(New StringReader("[1,[2],{""a"":3}]")).Count)
        IO.File.Delete(file)
    End Sub

    <Fact> Public Sub StyleIsAppliedToFormInputAndTableSetting()
        ' The form section sets form colours, input applies to every input, and input_number
        ' applies to number inputs only.
        MStyle.Load(MJson.MakeHash(New StringReader("{""form"":{""backcolor"":""#102030""},""input"":{""focusbackcolor"":""#FFFFE0"",""font"":{""size"":14}}," &
                                                    """input_number"":{""halign"":""left"",""forecolor"":""#FF0000""}}")))
        Try
            Dim n = InputTests.Inp(MSCM.Number(5).KeyIs("n"))
            Using f = TestForm.Open(n)
                ' Colours are compared by ARGB, so a named colour and the same value in another
                ' form count as equal.
                Assert.Equal(Color.FromArgb(&H10, &H20, &H30).ToArgb, f.BackColor.ToArgb)
                Assert.Equal(14.0F, n.InnerControl.Control.Font.Size)
                Assert.Equal(Color.FromArgb(&HFF, &HFF, &HE0).ToArgb, n.InnerControl.Control.BackColor.ToArgb)
            End Using
            ' The number provider's table setting: its style class gives colour, its own alignment wins.
            Dim s = New CNumberInputProvider(MSCM.Number(5), Nothing, False).GetFieldSetting
            ' The number style class supplies red and left alignment.
            Assert.Equal(Color.Red.ToArgb, s.ForeColor.ToArgb)
            Assert.Equal(UTable.EHAlign.LEFT, s.HorizontalAlignment)
            Assert.Equal(UTable.EHAlign.RIGHT, New CNumberInputProvider(MSCM.Number(5).HAlignIs(MEnum.EHAlign.RIGHT), Nothing, False).GetFieldSetting.HorizontalAlignment)
        Finally
            ' Finally clears the style even when an assert fails, so later tests run unstyled.
            MStyle.Load(CType(Nothing, Hashtable))
        End Try
        ' With no style loaded there is no table setting.
        Assert.Null(MStyle.GetTableSetting("_table_header"))
    End Sub

    <Fact> Public Sub CastRoundAndDateFormatters()
        Assert.Equal(#2024/03/05#, StrToDate("2024/03/05"))
        Assert.Equal("2024/03/05 07:08:09", ToDateTimeStr(#2024/03/05 07:08:09#))
        ' Down with -2 keeps two decimals toward zero, so 123.456 becomes 123.45. Up moves away
        ' from zero, so -123.451 becomes -123.46.
        Assert.Equal(123.45D, Round.MRound.Down(123.456D, -2))
        Assert.Equal(-123.46D, Round.MRound.Up(-123.451D, -2))
        ' Code page 932 counts あ as 2 bytes and a as 1, which gives 3.
        Assert.Equal(3, LenB("あa", 932))
        ' LimitStr cuts at 3 bytes; adding い would reach 5, so it is dropped.
        Assert.Equal("あa", LimitStr("あaい", 3))
        ' YEAR2K writes a two-digit year, and True appends the weekday in brackets.
        Dim fmt = New CDateFormatterFactory(MEnum.EDateFormatPattern.YEAR2K, True).GetFormatter(MEnum.EValueType.DATE)
        Assert.Equal("24年02月29日(木)", fmt.FormatValue(#2024/02/29#))
        ' 2025/02/10 falls in the fiscal year that starts on 2024/04/01.
        Assert.Equal(#2024/04/01#, CDate(ToFiscalStartDate(ToDateValue(#2025/02/10#)).Value))
    End Sub

End Class
