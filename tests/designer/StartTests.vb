Imports System.Collections.ObjectModel
Imports RD = rapidreport.designer
Imports Xunit

''' <summary>
''' Command line, start-up loading, licence (trial), data source choice.
''' </summary>
Public Class StartTests

    ''' <summary>
    ''' Wraps the arguments in the ReadOnlyCollection form that DesignerMain takes.
    ''' </summary>
    Private Shared Function Args(ParamArray a() As String) As ReadOnlyCollection(Of String)
        Return New ReadOnlyCollection(Of String)(a)
    End Function

    ''' <summary>
    ''' Builds a runner with the same empty environment that NewDesigner uses, but with no instance
    ''' and no form.
    ''' </summary>
    Private Shared Function NewRunner() As RD.Runner
        Dim env As New RD.Environment(New RD.Environment.StartupLogClass(), New List(Of Reflection.Assembly), New List(Of Hashtable), Nothing, Nothing)
        Return New RD.Runner(New RD.Controller(env), New RD.ExecuteOptions())
    End Function

    ''' <summary>
    ''' Console output is captured and restored in Finally. -preview without an rrrn file, and a
    ''' third positional argument "c", each return RETURNCODE_ERROR with their message.
    ''' </summary>
    <Fact>
    Public Sub BadArgumentsPrintTheMessageAndReturn4()
        Dim out As New IO.StringWriter()
        Dim old As IO.TextWriter = Console.Out
        Console.SetOut(out)
        Try
            Assert.Equal(RD.RETURNCODE_ERROR, RD.DesignerMain(Args("-preview")))
            Assert.Equal(RD.RETURNCODE_ERROR, RD.DesignerMain(Args("a.rrrn", "b.json", "c")))
        Finally
            Console.SetOut(old)
        End Try
        Assert.Contains("-previewオプションを指定する場合はrrrnファイルの指定が必要です。", out.ToString())
        Assert.Contains("c という指定は不正です。", out.ToString())
    End Sub

    <Fact>
    Public Sub StartupLoadsFilesShowsTheLogOfABrokenOneAndSavesPreferences()
        ' Writes these inputs into the application directory: save.json with a recent file,
        ' skip_wizard and margin_top 30; setting.json with one font; and ext holding a valid
        ' a.json and a malformed b.json. Removing license makes the run a trial, and Finally
        ' deletes everything written.
        Dim dir As String = AppDir()
        Dim ext As String = IO.Path.Combine(dir, "ext")
        Dim files As String() = {"save.json", "setting.json", "default.rrpt", "license"}
        Try
            IO.Directory.CreateDirectory(ext)
            IO.File.WriteAllText(IO.Path.Combine(dir, "save.json"), "{recentfiles: [""x.rrrn""], skip_wizard: true, margin_top: 30}")
            IO.File.WriteAllText(IO.Path.Combine(dir, "setting.json"), "{font: [{key: ""setfont""}]}")
            IO.File.WriteAllText(IO.Path.Combine(ext, "a.json"), "{font: [{key: ""extfont""}], method: [{key: ""extmethod"", help: ""h""}]}")
            IO.File.WriteAllText(IO.Path.Combine(ext, "b.json"), "{font ]")
            IO.File.WriteAllText(IO.Path.Combine(dir, "default.rrpt"), "{group: {contents: [{elements: [{type: ""text"", trial: true}]}]}}")
            IO.File.Delete(IO.Path.Combine(dir, "license"))

            Dim env As RD.Environment = Nothing
            Dim ret As Integer
            ' Each entry of seen reads as the form type name, a colon and the title, in the order
            ' the forms appear. The callback takes the environment from the start-up log form.
            Dim seen = WithFormCloser(Sub() ret = RD.DesignerMain(Args()),
                                      Sub(f) If TypeOf f Is RD.FmStartupLog Then env = DirectCast(f, RD.FmStartupLog).Env)
            Assert.Equal(RD.RETURNCODE_OK, ret)
            ' The broken ext file brings up the start-up log, then the data source choice opens
            ' in trial mode.
            Assert.Equal("FmStartupLog", seen(0).Split(":"c)(0))
            Assert.StartsWith("FmSetupSelect:(新規) - ", seen(1))
            Assert.EndsWith("[評価版]", seen(1))
            ' The malformed file goes to the error log, the files that loaded go to the message
            ' log, and fonts from both setting.json and ext are merged.
            Assert.Contains("b.json", env.StartupLog.GetError())
            Dim log As String = env.StartupLog.GetMessage()
            Assert.Contains("a.json", log)
            Assert.Contains("setting.json", log)
            Assert.Contains("default.rrpt", log)
            Assert.Contains("extfont", env.FontNames)
            Assert.Contains("setfont", env.FontNames)
            Assert.True(env.DesignerSetting.SkipWizard)
            Assert.Equal(30.0F, env.DesignerSetting.MarginTop)
            Assert.Equal(RD.Environment.ELicensing.TRIAL, env.Licensing)

            ' save.json is written back after the UI run, unknown keys and all.
            Dim saved As Hashtable = teltarix.common.Json.MJson.MakeHash(IO.Path.Combine(dir, "save.json"))
            Assert.Equal("x.rrrn", saved("recentfiles")(0))
            Assert.True(saved.ContainsKey("skip_startuplog"))
            Assert.Equal(True, saved("skip_wizard"))
        Finally
            For Each f In files
                IO.File.Delete(IO.Path.Combine(dir, f))
            Next
            If IO.Directory.Exists(ext) Then IO.Directory.Delete(ext, True)
        End Try
    End Sub

    <Fact>
    Public Sub TrialRunsWithoutALicenceAndFmRegistRefusesAKey()
        ' With no license file the runner starts in TRIAL, and the title carries the trial marker.
        Dim runner = NewRunner()
        Dim env = runner.Controller.Env
        Assert.Equal(RD.Environment.ELicensing.TRIAL, env.Licensing)
        Assert.EndsWith("[評価版]", runner.GetTitle())

        ' Registering a made-up serial and token is refused. Licensing stays TRIAL, SerialNo stays
        ' Nothing, and no license file is written.
        Dim fm As New RD.FmRegist(runner.Controller)
        Dim seen = WithFormCloser(
            Sub()
                fm.Show()
                fm.TxtSerialNo.Text = "SERIAL-0001"
                fm.TxtToken.Text = "TOKEN-0001"
                fm.BtnRegist.PerformClick()
                fm.Close()
            End Sub)
        Assert.Contains(seen, Function(s) s.Contains("ライセンスキーが不正です"))
        Assert.Equal(RD.Environment.ELicensing.TRIAL, env.Licensing)
        Assert.Null(env.SerialNo)
        Assert.False(IO.File.Exists(IO.Path.Combine(AppDir(), "license")))
        ' The update check goes to the stand-in server, which refuses.
        Assert.Null(RD.DesignerUtil.RequestUpdate(runner.Controller))
    End Sub

    <Fact>
    Public Sub SetupSelectChoosesASourceAndOpensARecentFile()
        Dim runner = NewRunner()
        ' The edit button sets the step to SETUP and chooses the edit data source.
        Dim fm As New RD.FmSetupSelect(runner)
        fm.Show()
        fm.BtnEdit.PerformClick()
        Assert.Equal(RD.Runner.EStep.SETUP, runner.Step)
        Assert.Equal(RD.Runner.EDataSrcType.EDIT, runner.Instance.DataSrcType)

        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), "h-start-test.rrrn")
        IO.File.WriteAllText(path, "{datasrc_type: ""edit"", cols: [{name: ""a"", type: ""string""}], report: {}}")
        Try
            ' Both recent entries are listed even though missing.rrrn does not exist. Clicking the
            ' second entry loads the written file.
            runner.Controller.Env.RecentFiles = New ArrayList From {"missing.rrrn", path}
            ' Clearing the instance means that after ApplyInstance, the EDIT source checked below
            ' can only come from the loaded file.
            runner.Instance = Nothing
            fm = New RD.FmSetupSelect(runner)
            fm.Show()
            Assert.Equal(2, fm.MnRecentFiles.DropDownItems.Count)
            fm.MnRecentFiles.DropDownItems(1).PerformClick()
            ' The click moves the runner to LOAD. ApplyInstance then applies the file, puts its
            ' path first in RecentFiles, and puts its name in the title.
            Assert.Equal(RD.Runner.EStep.LOAD, runner.Step)
            runner.ApplyInstance()
            Assert.Equal(RD.Runner.EDataSrcType.EDIT, runner.Instance.DataSrcType)
            Assert.Equal(path, runner.Controller.Env.RecentFiles(0))
            Assert.EndsWith("h-start-test.rrrn - RapidReportRunner[評価版]", runner.GetTitle())
        Finally
            IO.File.Delete(path)
        End Try
    End Sub

End Class
