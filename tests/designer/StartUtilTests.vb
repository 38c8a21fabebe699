Imports RD = rapidreport.designer
Imports Xunit

''' <summary>
''' Rules of the start's helpers: connection string encryption, the trial mark, descriptions.
''' </summary>
Public Class StartUtilTests

    <Fact>
    Public Sub ConStringsAreEncryptedInSaveJsonAndReadBack()
        ' The password part holds non-ASCII characters, and the DoesNotContain check below makes
        ' sure that exact text never appears in the saved token.
        Dim con As String = "Driver={PostgreSQL Unicode};Server=127.0.0.1;Uid=u;Pwd=秘密;"
        ' The fourth argument takes a settings table, as the second environment shows. Here it is
        ' Nothing, so the string added next is expected at index 0.
        Dim env As New RD.Environment(New RD.Environment.StartupLogClass(), New List(Of Reflection.Assembly), New List(Of Hashtable), Nothing, Nothing)
        env.AddToRecentConStringOdbc(con)
        ' UpdateSettingDesc has to run before SettingDesc is read, because it is what puts the
        ' recent strings into the settings table.
        env.UpdateSettingDesc()
        Dim token As String = env.SettingDesc("recentconstrings_odbc")(0)
        Assert.DoesNotContain("秘密", token)
        ' The stored token must differ from a fresh EncryptConString of the same string. A stored
        ' value therefore can't be checked by encrypting again and comparing; only decryption
        ' gives it back.
        Assert.NotEqual(token, RD.CryptUtil.EncryptConString(con))
        ' A second environment built from the first one's settings table must decrypt the token
        ' back to the original string.
        Dim env2 As New RD.Environment(New RD.Environment.StartupLogClass(), New List(Of Reflection.Assembly), New List(Of Hashtable), env.SettingDesc, Nothing)
        Assert.Equal(con, env2.RecentConStringsOdbc(0))
        ' Text that is not a token makes decryption throw. ThrowsAny accepts any exception type.
        Assert.ThrowsAny(Of Exception)(Function() RD.CryptUtil.DecryptConString("not a token"))
    End Sub

    <Fact>
    Public Sub LicenceKeysAreAllRefused()
        Dim env As New RD.Environment(New RD.Environment.StartupLogClass(), New List(Of Reflection.Assembly), New List(Of Hashtable), Nothing, Nothing)
        ' This serial and code pair is refused with INVALID, and the licensing stays TRIAL
        ' afterwards.
        Assert.Equal(RD.Environment.ERegistResult.INVALID, env.Regist("SERIAL", "202912"))
        Assert.Equal(RD.Environment.ELicensing.TRIAL, env.Licensing)
    End Sub

    <Fact>
    Public Sub TrialElementIsAddedToACopyAndRemovedAtEveryDepth()
        ' The top group's first content holds one text element. A nested group, one level deeper,
        ' holds an element already flagged trial: true.
        Dim report As Hashtable = teltarix.common.Json.MJson.MakeHash(New IO.StringReader(
            "{group: {contents: [{elements: [{type: 'text', text: 'a'}]}, {group: {contents: [{elements: [{type: 'text', trial: true}]}]}}]}}"))
        ' AddTrialElement returns a new table. The mark goes only into the returned copy, and the
        ' input's element list keeps its single entry.
        Dim marked As Hashtable = RD.DesignerUtil.AddTrialElement(report)
        Dim top As ArrayList = marked("group")("contents")(0)("elements")
        Assert.Equal(2, top.Count)
        Assert.Equal(True, top(1)("trial"))
        Assert.Single(report("group")("contents")(0)("elements"))

        ' RemoveTrialElement works in place and walks nested groups. It drops the added mark at
        ' the top and also the earlier trial element two levels down, leaving that inner list
        ' empty.
        RD.DesignerUtil.RemoveTrialElement(marked)
        Assert.Single(marked("group")("contents")(0)("elements"))
        Assert.Empty(marked("group")("contents")(1)("group")("contents")(0)("elements"))
    End Sub

    <Fact>
    Public Sub DescriptionsCompareCloneAndWriteForEditing()
        Dim a As Hashtable = teltarix.common.Json.MJson.MakeHash(New IO.StringReader("{type: 'field', layout: {x1: 1, y1: 2.5}, exp: '.a b'}"))
        Dim b = RD.DesignerUtil.CloneDesc(a)
        ' The original x1 is the integer 1. Setting the Double 1.0 still leaves DescEq true, so
        ' numbers compare by value, not by boxed type.
        b("layout")("x1") = 1.0
        Assert.True(RD.DesignerUtil.DescEq(a, b))
        ' Changing y1 from 2.5 to 3 makes the two differ while the original keeps 2.5, so
        ' CloneDesc copied the nested layout table instead of sharing it.
        b("layout")("y1") = 3
        Assert.False(RD.DesignerUtil.DescEq(a, b))
        Assert.Equal(2.5, a("layout")("y1"))

        Dim sw As New IO.StringWriter()
        ' Two elements give four non-empty lines, with element a on the second. Each element line
        ' is indented two spaces, with type first and exp right after it.
        RD.WriteUtil.WriteElements(sw, New ArrayList From {a, b})
        Dim lines = sw.ToString().Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal(4, lines.Length)
        Assert.StartsWith("  {type:""field"",exp:", lines(1))
        ' Reading the written text back must give elements equal to the originals by DescEq.
        Dim read = RD.DesignerUtil.JsonToElement(sw.ToString(), Nothing)
        Assert.True(read.Valid)
        Assert.True(RD.DesignerUtil.DescEq(New ArrayList From {a, b}, read.Elements))
        ' An element without a type, and text that is not JSON, both give Valid = False instead of
        ' throwing.
        Assert.False(RD.DesignerUtil.JsonToElement("[{text: 'no type'}]", Nothing).Valid)
        Assert.False(RD.DesignerUtil.JsonToElement("plain text", Nothing).Valid)
    End Sub

    <Fact>
    Public Sub ScaleUnitTranslationConvertsEveryLengthOfACopy()
        Dim desc As Hashtable = teltarix.common.Json.MJson.MakeHash(New IO.StringReader(
            "{paper: {type: 'a4', scale_unit: 'mm', margin: {top: 25.4, left: 10}}, group: {contents: [{size: {initial: 25.4}, elements: [{type: 'text', layout: {x1: 0, y1: 12.7, x2: 25.4, y2: 50.8}}]}]}}"))
        Dim design As New jp.co.teltarix.report.ReportDesign(desc, New jp.co.teltarix.report.ReportSetting())
        ' TranslateScaleUnit returns a converted copy, and the description itself still says mm.
        ' For example, 25.4 mm × 72 / 25.4 = 72 pt, 12.7 mm = 36 pt, and 10 mm = 28.3464 pt, which
        ' is expected as 28.346.
        Dim pt As Hashtable = RD.DesignerUtil.TranslateScaleUnit(design, jp.co.teltarix.report.Report.EScaleUnit.POINT)
        Assert.Equal("point", pt("paper")("scale_unit"))
        Assert.Equal(72.0, pt("paper")("margin")("top"))
        Assert.Equal(28.346, pt("paper")("margin")("left"))
        Assert.Equal(72.0, pt("group")("contents")(0)("size")("initial"))
        Assert.Equal(36.0, pt("group")("contents")(0)("elements")(0)("layout")("y1"))
        Assert.Equal("mm", desc("paper")("scale_unit"))
        ' The conversion starts again from the design, not from the point copy: 50.8 mm / 25.4 =
        ' 2.0 inches.
        Dim inch As Hashtable = RD.DesignerUtil.TranslateScaleUnit(design, jp.co.teltarix.report.Report.EScaleUnit.INCH)
        Assert.Equal(2.0, inch("group")("contents")(0)("elements")(0)("layout")("y2"))
    End Sub

    <Fact>
    Public Sub EveryFormFindsItsIconsAndTheProgramItsTextResources()
        Dim asm = GetType(RD.Runner).Assembly
        Dim names = asm.GetManifestResourceNames().Where(Function(n) n.StartsWith("rapidreport.designer.Fm")).ToList()
        ' The count check stops the loop from passing when the list is empty.
        Assert.True(names.Count >= 18)
        For Each n In names
            ' Cutting the ".resources" suffix off a resource name gives the form's type name.
            ' GetType must then find that type, because throwOnError is True.
            Dim t = asm.GetType(n.Substring(0, n.Length - ".resources".Length), True)
            ' "$this.Icon" is the resource key the forms designer uses for a form's own icon.
            Dim icon = New ComponentModel.ComponentResourceManager(t).GetObject("$this.Icon")
            Assert.IsType(Of Drawing.Icon)(icon)
        Next
        Assert.IsType(Of Drawing.Bitmap)(New ComponentModel.ComponentResourceManager(GetType(RD.FmDesigner)).GetObject("BtnUndo.Image"))
        Assert.StartsWith("帳票に表示する列", RD.My.Resources.wizard_guide_gen_select)
        Assert.Equal(9, RD.My.Resources.dropdown_button.Height)
    End Sub

    <Fact>
    Public Sub FieldNamesAreQuotedOnlyWhenTheExpressionNeedsIt()
        Assert.Equal("金額", RD.DesignerUtil.SanitizeField("金額"))
        ' A space in the name forces single quotes around it.
        Assert.Equal("'unit price'", RD.DesignerUtil.SanitizeField("unit price"))
        ' An apostrophe is doubled inside the quotes, and the parentheses are kept.
        Assert.Equal("'it''s(1)'", RD.DesignerUtil.SanitizeField("it's(1)"))
    End Sub

End Class
