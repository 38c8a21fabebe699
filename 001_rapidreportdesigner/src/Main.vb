' Starts the report designer and wires this assembly's controls into the input framework.
' DesignerMain initialises the framework and style, then parses the options. It reads the save
' file, the extension folder's JSON settings and assemblies, an optional setting file and the
' default report definition, and logs every success or failure to a startup log. It then builds
' the Environment, applies the licence file, checks licensing, runs the Runner and, in interactive
' mode, saves settings. The classes below subclass library controls, and TableProvider,
' CInputFieldProvider and CInputProviderFactory route every nested table and input back through
' CInputProviderFactory.
Imports jp.co.teltarix.report.renderer.pdf
Imports teltarix.common
Imports teltarix.common.FrameworkSettings
Imports teltarix.common.Style
Imports teltarix.table
Imports jp.co.teltarix.report.renderer.xlsx
Imports System.IO
Imports System.Collections.ObjectModel
Imports System.Reflection
Imports teltarix.report
Imports jp.co.teltarix.report.renderer.xls

Module Main

    ''' <summary>
    ''' Exit codes for DesignerMain; the expired-licence path returns the literal 3, which equals
    ''' RETURNCODE_NOLICENSE.
    ''' </summary>
    Public Const RETURNCODE_OK As Integer = 0
    Public Const RETURNCODE_NODATA As Integer = 1
    Public Const RETURNCODE_CANCELED As Integer = 2
    Public Const RETURNCODE_NOLICENSE As Integer = 3
    Public Const RETURNCODE_ERROR As Integer = 4

    Public Function DesignerMain(ByVal args As ReadOnlyCollection(Of String)) As Integer

        ' The framework is initialised and its global settings are assigned before any form or
        ' dialog is created further down.
        MFramework.InitializeFramework()
        initializeApplication()
        MFrameworkSettings.NewLineByAltEnter = True

        Dim options As New ExecuteOptions

        ' Both paths are built from AppPath() with a leading backslash; a missing file is simply
        ' skipped below.
        Dim settingFilePath = AppPath() + "\save.json"

        Dim defaultRepFilePath = AppPath() + "\default.rrpt"

        Dim preference As Hashtable = Nothing
        Dim settings As New List(Of Hashtable)
        Dim asms As New List(Of Assembly)

        Dim defaultRepeortDef As Hashtable = Nothing

        Dim startupLog As New Environment.StartupLogClass

        Try
            ' A malformed command line prints the parser's message and returns RETURNCODE_ERROR
            ' before any file is read or any window is shown.
            options.Parse(args)
        Catch ex As ArgumentException
            Console.WriteLine(ex.Message)
            Return RETURNCODE_ERROR
        End Try

        Dim ret As Integer = RETURNCODE_OK

        '重複コード
        Try
            ' If the save file is missing or unreadable, preference stays Nothing and startup
            ' continues; a read failure is only recorded in startupLog.Errors.
            If File.Exists(settingFilePath) Then
                preference = Json.MJson.MakeTree(settingFilePath)
                startupLog.Messages.Add("セーブファイル: " & settingFilePath & "を読み込みました")
            End If
        Catch ex As Exception
            startupLog.Errors.Add("セーブファイル: " & settingFilePath & "の読み込みに失敗しました" & vbCrLf & ex.Message)
        End Try

        '設定ファイルフォルダの指定があった場合はそのフォルダに含まれる設定ファイルを読み込む
        If Directory.Exists(options.ExtensionPath) Then
            Dim jsonFiles = Directory.GetFiles(options.ExtensionPath, "*.json")
            ' The JSON files are sorted so settings receive them in a predictable order; the DLL
            ' and EXE loops below use GetFiles order unsorted.
            Array.Sort(jsonFiles)
            For Each filePath In jsonFiles
                Try
                    Dim setting As Hashtable = Json.MJson.MakeTree(filePath)
                    ' The "__src" key records which file each setting came from, for use by the
                    ' Environment.
                    setting("__src") = filePath
                    settings.Add(setting)
                    startupLog.Messages.Add("設定ファイル: " & filePath & "を読み込みました")
                Catch ex As Exception
                    startupLog.Errors.Add("設定ファイル: " & filePath & "の読み込みに失敗しました" & vbCrLf & ex.Message)
                End Try
            Next
            ' Each assembly is loaded independently, so one bad DLL or EXE is logged and the
            ' remaining files are still loaded.
            For Each filePath In Directory.GetFiles(options.ExtensionPath, "*.dll")
                Try
                    asms.Add(System.Reflection.Assembly.LoadFrom(filePath))
                    startupLog.Messages.Add("アセンブリファイル: " & filePath & "を読み込みました")
                Catch ex As Exception
                    startupLog.Errors.Add("アセンブリファイル: " & filePath & "の読み込みに失敗しました" & vbCrLf & ex.Message)
                End Try
            Next
            For Each filePath In Directory.GetFiles(options.ExtensionPath, "*.exe")
                Try
                    asms.Add(System.Reflection.Assembly.LoadFrom(filePath))
                    startupLog.Messages.Add("アセンブリファイル: " & filePath & "を読み込みました")
                Catch ex As Exception
                    startupLog.Errors.Add("アセンブリファイル: " & filePath & "の読み込みに失敗しました" & vbCrLf & ex.Message)
                End Try
            Next
        End If

        '設定ファイルが指定されている場合設定ファイルを読み込む
        Try
            ' The explicitly named setting file is appended after all extension-folder settings,
            ' so it is always the last entry in settings.
            If File.Exists(options.SettingFilePath) Then
                Dim setting As Hashtable = Json.MJson.MakeTree(options.SettingFilePath)
                setting("__src") = options.SettingFilePath
                settings.Add(setting)
                startupLog.Messages.Add("設定ファイル: " & options.SettingFilePath & "を読み込みました")
            End If
        Catch ex As Exception
            startupLog.Errors.Add("設定ファイル: " & options.SettingFilePath & "の読み込みに失敗しました" & vbCrLf & ex.Message)
        End Try

        '簡易帳票の定義があった場合読み込む
        If File.Exists(defaultRepFilePath) Then
            Try
                defaultRepeortDef = Json.MJson.MakeHash(defaultRepFilePath)
                ' RemoveTrialElement is applied to the loaded definition before the Environment
                ' receives it; if loading fails, defaultRepeortDef stays Nothing.
                DesignerUtil.RemoveTrialElement(defaultRepeortDef)
                startupLog.Messages.Add("デフォルト帳票定義ファイル: " & defaultRepFilePath & "を読み込みました")
            Catch ex As Exception
                startupLog.Errors.Add("デフォルト帳票定義ファイル: " & defaultRepFilePath & "の読み込みに失敗しました" & vbCrLf & ex.Message)
            End Try
        End If

        Dim env As New Environment(startupLog, asms, settings, preference, defaultRepeortDef)
        ' The log dialog appears only when at least one load failed and SkipStartupLog is off;
        ' messages alone never open it.
        If Not env.DesignerSetting.SkipStartupLog Then
            If env.StartupLog.Errors.Count > 0 Then
                Dim logDialog As New FmStartupLog(env)
                logDialog.ShowDialog()
            End If
        End If


        Dim licFilePath = AppPath() + "\license"
        If File.Exists(licFilePath) Then
            Using sr As New StreamReader(licFilePath, System.Text.Encoding.UTF8)

                Dim key As String = Nothing
                Dim adminKey As String = Nothing

                ' The first line is the key and the second the admin key; a shorter file leaves
                ' the missing values Nothing, and Regist is still called.
                If Not sr.EndOfStream Then
                    key = sr.ReadLine()
                End If
                If Not sr.EndOfStream Then
                    adminKey = sr.ReadLine()
                End If

                env.Regist(key, adminKey)
            End Using
        End If

        Try
            Dim ctrl = New Controller(env)
            ' In interactive mode the registration dialog lets the user enter a new key. Licensing
            ' is checked again afterwards, so a successful registration continues to the run
            ' instead of returning.
            If env.Licensing = Environment.ELicensing.OBSOLETE Then
                Dim msg As String = "登録したキーの有効期限が切れています" &
                    ControlChars.NewLine &
                    "RapidReportRunner" & "を引き続きご利用いただくには、キーの購入が必要です"
                If options.Mode = ExecuteOptions.EMode.INTERACTIVE Then
                    MessageBox.Show(msg)
                    Dim reg As New FmRegist(ctrl)
                    reg.ShowDialog()
                Else
                    Console.WriteLine(msg)
                End If
                If env.Licensing = Environment.ELicensing.OBSOLETE Then
                    Return 3
                End If
            ElseIf options.Mode = ExecuteOptions.EMode.INTERACTIVE Then
                ' The update request is made only for interactive runs whose licence is not
                ' expired.
                DesignerUtil.RequestUpdateAsync(ctrl)
            End If
            Dim runner As New Runner(ctrl, options)
            ret = runner.Run()
            ' Settings are saved only after an interactive run; a save failure shows a message but
            ' does not change the return code from the Runner.
            If options.Mode = ExecuteOptions.EMode.INTERACTIVE Then
                Try
                    ctrl.Env.UpdateSettingDesc()
                    Json.MJson.WriteTree(ctrl.Env.SettingDesc, AppPath() & "save.json")
                Catch ex As Exception
                    MessageBox.Show("設定ファイルの保存に失敗しました")
                End Try
            End If
        Catch ex As Exception
            ' Any exception from creating the controller through saving ends here. It is reported
            ' to the user, appended to error.log with its stack trace and one level of inner
            ' exception, and turned into RETURNCODE_ERROR.
            Dim msg As String = "エラーが発生しました"
            If options.Mode = ExecuteOptions.EMode.INTERACTIVE Then
                MessageBox.Show(msg)
            Else
                Console.WriteLine(msg)
            End If
            Try
                Using sw As New StreamWriter(AppPath() & "\error.log", True)
                    sw.WriteLine(ex.Message)
                    sw.WriteLine(ex.StackTrace)
                    If ex.InnerException IsNot Nothing Then
                        sw.WriteLine("-----------")
                        sw.WriteLine(ex.InnerException.Message)
                        sw.WriteLine(ex.InnerException.StackTrace)
                    End If
                End Using
            Catch exx As Exception

            End Try
            ret = RETURNCODE_ERROR
        End Try
        Return ret
    End Function

    Private Sub initializeApplication()
        Try
            ' If the style file cannot be loaded, an empty Hashtable is loaded instead so MStyle
            ' is always initialised.
            MStyle.Load(AppPath() + "style.json")
        Catch ex As Exception
            MStyle.Load(New Hashtable)
        End Try
        MFrameworkSettings.DropDownValidateMode = MEnum.EDropDownValidateMode.MANUAL
        MFrameworkSettings.MultiLineEditDialog = False
    End Sub
End Module

''' <summary>
''' This class and the other empty subclasses below add no behaviour; they expose the library
''' controls as types defined in this assembly.
''' </summary>
Public Class USlider
    Inherits jp.co.teltarix.report.renderer.gdi.Slider
End Class

Public Class UButton
    Inherits teltarix.common.UButtonBase
End Class

Public Class UCaption
    Inherits teltarix.common.UCaptionBase
End Class

Public Class URadioButton
    Inherits teltarix.common.URadioButtonBase
End Class

Public Class UCheckBox
    Inherits teltarix.common.UCheckBoxBase
End Class

Public Class UPanel
    Inherits teltarix.common.UPanelBase
End Class

Public Class UTabControl
    Inherits teltarix.common.UTabControlBase
End Class

''' <summary>
''' Tables come back as UInputTable with its custom keyboard handling, and field providers as
''' CInputFieldProvider, which in turn hands out CInputProviderFactory.
''' </summary>
Public Class TableProvider
    Implements teltarix.common.ITableProvider
    Public Function CreateTable() As teltarix.common.UInputTableBase Implements teltarix.common.ITableProvider.CreateTable
        Return New UInputTable()
    End Function

    Public Function CreateFieldProvider(schema As teltarix.common.CInputSchema) As teltarix.common.CInputFieldProviderBase Implements teltarix.common.ITableProvider.CreateFieldProvider
        Return New CInputFieldProvider(schema)
    End Function
End Class

Public Class CInputProviderFactory
    Implements IInputProviderFactory

    ''' <summary>
    ''' Each control type maps to one provider. COMBO and LABEL receive this factory so their nested
    ''' inputs come from it as well, and COMBO, NUMBER and TEXT each get a new TableProvider. Any
    ''' unlisted control type returns Nothing, which callers must handle.
    ''' </summary>
    Public Overridable Function [Get](schema As CInputSchema, controlType As MEnum.EControlType, Optional nested As Boolean = False) As IInputProvider Implements IInputProviderFactory.Get
        Dim input As IInputProvider
        Select Case controlType
            Case MEnum.EControlType.CHECK
                input = New CCheckInputProvider(schema, nested)
            Case MEnum.EControlType.COMBO
                input = New CRichComboInputProvider(schema, Me, New TableProvider(), nested)
            Case MEnum.EControlType.DATE
                input = New CDateInputProvider(schema, nested)
            Case MEnum.EControlType.LABEL
                input = New CLabelInputProvider(schema, Me, nested)
            Case MEnum.EControlType.NUMBER
                input = New CNumberInputProvider(schema, New TableProvider(), nested)
            Case MEnum.EControlType.POSTAL
                input = New CPostalInputProvider(schema, nested)
            Case MEnum.EControlType.TEXT
                input = New CTextInputProvider(schema, New TableProvider(), nested)
            Case MEnum.EControlType.NONE
                input = New CDefaultInputProvider(schema, nested)
            Case Else
                input = Nothing
        End Select
        Return input
    End Function
End Class

Public Class CInputFieldProvider
    Inherits CInputFieldProviderBase

    Public Sub New(schema As CInputSchema)
        MyBase.New(schema)
    End Sub

    Public Overrides Function GetProviderFactory() As IInputProviderFactory
        ' A new factory is created on every call; it holds no state, so the instances are
        ' interchangeable.
        Return New CInputProviderFactory()
    End Function

End Class

Friend Class MyKeyboardOperation
    Inherits CKeyboardOperation

    ''' <summary>
    ''' Before searching, the focused grid row is moved to the bottom row of the focused field's
    ''' layout, so the next-row search starts below a field spanning several rows. If nextRowField
    ''' finds nothing, focus stays where it is.
    ''' </summary>
    Protected Overrides Sub nextRow(table As UTable)
        table.FocusGrid.Row = table.FocusField.Desc.Layout.BottomRow()
        Dim nextField = nextRowField(table.FocusGrid, table.FocusRecord)
        If nextField IsNot Nothing Then
            table.MoveFocusField(nextField)
        End If
    End Sub

End Class

Public Class UInputTable
    Inherits teltarix.common.UInputTableBase

    Public Event RenderFinished()

    Public Sub New()
        ' The keyboard operation is replaced first so the two settings that follow apply to the
        ' MyKeyboardOperation instance.
        Me.KeyboardOperation = New MyKeyboardOperation
        Me.KeyboardOperation.EnterBehavior = CKeyboardOperation.EBehavior.LEAVE_SELECT
        Me.KeyboardOperation.LeaveFromLastField = False
    End Sub

    ''' <summary>
    ''' The library calls RenderFin when rendering ends; re-raising it as RenderFinished lets forms
    ''' handle the event without subclassing.
    ''' </summary>
    Protected Overrides Sub RenderFin()
        RaiseEvent RenderFinished()
    End Sub

    Public Class InputRecordProvider
        Inherits CInputRecordProviderBase

        ''' <summary>
        ''' Fields of each record are built by CInputFieldProvider, so record inputs also use
        ''' CInputProviderFactory.
        ''' </summary>
        Protected Overrides Function GetInputFieldProvider(schema As CInputSchema) As CInputFieldProviderBase
            Return New CInputFieldProvider(schema)
        End Function

    End Class
End Class


Public Class UInput
    Inherits teltarix.common.UInputBase

    ''' <summary>
    ''' Standalone inputs use the same factory as tables, so a given control type produces the same
    ''' provider everywhere.
    ''' </summary>
    Public Overrides Function GetProviderFactory() As IInputProviderFactory
        Return New CInputProviderFactory()
    End Function
End Class

Public Class UPrintPreview
    Inherits jp.co.teltarix.report.renderer.gdi.PrintPreview

End Class

Public Class UPrintPreviewPage
    Inherits jp.co.teltarix.report.renderer.gdi.PrintPreviewPage

End Class

Public Class UPrintPreviewZoom
    Inherits jp.co.teltarix.report.renderer.gdi.PrintPreviewZoom

End Class

Public Class UPrintPreviewSearch
    Inherits jp.co.teltarix.report.renderer.gdi.PrintPreviewSearch

End Class

Public Class UPrintPreviewSearchPanel
    Inherits jp.co.teltarix.report.renderer.gdi.PrintPreviewSearchPanel

End Class

Public Class UPrintPreviewMultiPage
    Inherits jp.co.teltarix.report.renderer.gdi.PrintPreviewMultiPage

End Class
