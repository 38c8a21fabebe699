' Parses the command-line arguments that decide how the program starts: which rrrn file to run,
' its parameter file, the setting file, the extension folder, the output paths and the run mode.
' Parse is a small state machine. Each argument is either an option starting with a hyphen, which
' _ParseOption turns into the kind of value expected next, or a value that fills the field the
' current state points to. Mode options check through _MustRunnerFile that the rrrn file has
' already been given, so argument order matters. Fields not set by arguments keep their defaults
' beside the executable.
Imports teltarix.common

''' <summary>
''' 実行時のコマンドライン引数を解析します。
''' </summary>
Public Class ExecuteOptions

#Region "実行モード"

    ''' <summary>
    ''' 実行モード
    ''' </summary>
    Public Enum EMode
        ''' <summary>
        ''' 対話型
        ''' </summary>
        INTERACTIVE

        ''' <summary>
        ''' プレビュー
        ''' </summary>
        PREVIEW

        ''' <summary>
        ''' 印刷
        ''' </summary>
        PRINT

        ''' <summary>
        ''' 印刷ダイアログなし
        ''' </summary>
        PRINT_NODIALOG

        ''' <summary>
        ''' PDFファイル出力
        ''' </summary>
        OUTPUT_PDF

        ''' <summary>
        ''' Excelファイル出力
        ''' </summary>
        OUTPUT_EXCEL
    End Enum

    ''' <summary>
    ''' 実行モード
    ''' </summary>
    Public Mode As EMode = EMode.INTERACTIVE

#End Region

#Region "オプション引数型"

    ''' <summary>
    ''' オプション引数型
    ''' </summary>
    Public Enum EOption
        ''' <summary>
        ''' デフォルト
        ''' </summary>
        [DEFAULT]

        ''' <summary>
        ''' rrrnファイル
        ''' </summary>
        REPORTRUNNER_FILE

        ''' <summary>
        ''' 変数ファイル
        ''' </summary>
        PARAM_FILE

        ''' <summary>
        ''' 設定ファイル
        ''' </summary>
        SETTING

        ''' <summary>
        ''' 拡張フォルダ
        ''' </summary>
        EXTENSION

        ''' <summary>
        ''' PDFファイル
        ''' </summary>
        PDF

        ''' <summary>
        ''' Excelファイル
        ''' </summary>
        EXCEL
    End Enum

#End Region

#Region "オプション引数"

    ''' <summary>
    ''' rrrnファイルのパス
    ''' </summary>
    Public ReportRunnerFilePath As String = Nothing

    ''' <summary>
    ''' rrrnファイル実行時の引数ファイルパス
    ''' </summary>
    Public ParamFilePath As String = Nothing

    ''' <summary>
    ''' 設定ファイルパス
    ''' </summary>
    Public SettingFilePath As String = AppPath() & "\setting.json"

    ''' <summary>
    ''' 拡張機能フォルダのパス
    ''' </summary>
    Public ExtensionPath As String = AppPath() & "\ext\"

    ''' <summary>
    ''' 出力するPDFファイルパス
    ''' </summary>
    Public PdfOutputPath As String = Nothing

    ''' <summary>
    ''' 出力するExcelファイルパス
    ''' </summary>
    Public ExcelOutputPath As String = Nothing

#End Region

#Region "解析"

    ''' <summary>
    ''' コマンドライン引数を解析します。
    ''' </summary>
    Public Sub Parse(ByVal args As System.Collections.ObjectModel.ReadOnlyCollection(Of String))
        ' o is the kind of value the next argument must supply. Starting at REPORTRUNNER_FILE
        ' makes the first plain argument the rrrn file and the second the parameter file; after
        ' that a plain argument is rejected.
        Dim o As EOption = EOption.REPORTRUNNER_FILE
        ' b remembers the state in force before -setting or -ext, so parsing can resume there once
        ' their value is read.
        Dim b As EOption = o
        For Each a In args
            ' Example "a -setting s b": "a" sets the rrrn file a.rrrn and moves to PARAM_FILE. At
            ' "-setting", b becomes PARAM_FILE and o becomes SETTING. At "s", b is left alone,
            ' SettingFilePath becomes s.json and o returns to PARAM_FILE. "b" then becomes b.json.
            If o <> EOption.SETTING AndAlso o <> EOption.EXTENSION Then b = o
            Select Case o
                Case EOption.DEFAULT
                    If _IsOption(a) Then
                        o = _ParseOption(a)
                    Else
                        Throw New ArgumentException(a & " という指定は不正です。")
                    End If
                Case EOption.REPORTRUNNER_FILE
                    If _IsOption(a) Then
                        o = _ParseOption(a)
                    Else
                        ReportRunnerFilePath = _AddExt(a, ".rrrn")
                        ' The parameter file path gets a default derived from the rrrn file; a
                        ' following plain argument overrides it.
                        ParamFilePath = Runner.GetParamFilePath(ReportRunnerFilePath)
                        o = EOption.PARAM_FILE
                    End If
                Case EOption.PARAM_FILE
                    If _IsOption(a) Then
                        o = _ParseOption(a)
                    Else
                        ParamFilePath = _AddExt(a, ".json")
                        o = EOption.DEFAULT
                    End If
                Case EOption.SETTING
                    If _IsOption(a) Then
                        Throw New ArgumentException("-settingオプションの後には、設定ファイルのパスを指定する必要があります。")
                    Else
                        SettingFilePath = _AddExt(a, ".json")
                        ' Returns to the remembered state, so -setting can appear between the rrrn
                        ' file and the parameter file without consuming a positional slot.
                        o = b
                    End If
                Case EOption.EXTENSION
                    If _IsOption(a) Then
                        Throw New ArgumentException("-extオプションの後には、拡張フォルダのパスを指定する必要があります。")
                    Else
                        ' The extension folder is only trimmed; no extension or trailing separator
                        ' is added, unlike the default path.
                        ExtensionPath = a.Trim
                        o = b
                    End If
                Case EOption.PDF
                    If _IsOption(a) Then
                        Throw New ArgumentException("-pdfオプションの後には、出力するPDFファイルのパスを指定する必要があります。")
                    Else
                        PdfOutputPath = _AddExt(a, ".pdf")
                        o = EOption.DEFAULT
                    End If
                Case EOption.EXCEL
                    If _IsOption(a) Then
                        Throw New ArgumentException("-excelオプションの後には、出力するExcelファイルのパスを指定する必要があります。")
                    Else
                        ExcelOutputPath = _AddExt(a, ".xlsx")
                        o = EOption.DEFAULT
                    End If
            End Select
        Next
        ' A value-taking option left without its value at the end of the arguments is an error;
        ' ending in any positional or DEFAULT state is accepted.
        Select Case o
            Case EOption.SETTING : Throw New ArgumentException("-settingオプションの後には、設定ファイルのパスを指定する必要があります。")
            Case EOption.EXTENSION : Throw New ArgumentException("-extオプションの後には、拡張フォルダのパスを指定する必要があります。")
            Case EOption.PDF : Throw New ArgumentException("-pdfオプションの後には、出力するPDFファイルのパスを指定する必要があります。")
            Case EOption.EXCEL : Throw New ArgumentException("-excelオプションの後には、出力するExcelファイルのパスを指定する必要があります。")
        End Select
    End Sub

    ''' <summary>
    ''' 拡張子が不足している場合は追加します。
    ''' </summary>
    Public Function _AddExt(ByVal path As String, ByVal ext As String) As String
        Dim p As String = path.Trim
        ' The comparison lowercases only the path, so "OUT.PDF" is kept as is and "out" becomes
        ' "out.pdf"; this relies on callers passing ext in lowercase.
        If p.ToLower.EndsWith(ext) Then
            Return p
        Else
            Return p & ext
        End If
    End Function

    ''' <summary>
    ''' オプション指定か否か判定します。
    ''' </summary>
    Private Function _IsOption(ByVal a As String) As Boolean
        ' Any argument beginning with a hyphen counts as an option, so a path that starts with "-"
        ' cannot be given as a value.
        Return a.StartsWith("-")
    End Function

    ''' <summary>
    ''' オプション文字を判定します。
    ''' </summary>
    Private Function _ParseOption(ByVal a As String) As EOption
        ' Matching is exact and case-sensitive. When several mode options are given, the last one
        ' parsed sets Mode.
        Select Case a
            Case "-setting" : Return EOption.SETTING
            Case "-ext" : Return EOption.EXTENSION
            Case "-preview" : _MustRunnerFile(a) : Mode = EMode.PREVIEW : Return EOption.DEFAULT
            Case "-print" : _MustRunnerFile(a) : Mode = EMode.PRINT : Return EOption.DEFAULT
            Case "-print-nodialog" : _MustRunnerFile(a) : Mode = EMode.PRINT_NODIALOG : Return EOption.DEFAULT
            ' -pdf and -excel return a state that demands an output path next, while the other
            ' mode options return DEFAULT and take no value.
            Case "-pdf" : _MustRunnerFile(a) : Mode = EMode.OUTPUT_PDF : Return EOption.PDF
            Case "-excel" : _MustRunnerFile(a) : Mode = EMode.OUTPUT_EXCEL : Return EOption.EXCEL
            Case Else : Throw New ArgumentException(a & " という指定は不正です。")
        End Select
    End Function

    ''' <summary>
    ''' rrrnファイルが指定されていない場合、例外をスローします。
    ''' </summary>
    Private Sub _MustRunnerFile(ByVal a As String)
        ' Only the rrrn path is checked, so a mode option placed before the rrrn file argument is
        ' rejected even if that file follows later.
        If ReportRunnerFilePath Is Nothing Then
            Throw New ArgumentException(a & "オプションを指定する場合はrrrnファイルの指定が必要です。")
        End If
    End Sub

#End Region

End Class
