' Holds the state shared by the report designer and runner: registries of element types,
' formatters, methods, operators and fonts built from extension descriptions, plus user
' preferences, recent-item histories, working directories, the loaded report design and license
' data. The constructor fixes the order of work. It seeds the built-in renderers and the runner
' method, then merges the extension descriptions into the registries and logs each success or
' failure to the startup log. After that it sets default directories, overlays saved settings,
' parses help resources, measures fixed-pitch fonts and loads a blank report. Extension classes
' are found by name in the supplied assemblies and created with Activator. GDI element types,
' formatters, methods and operators that end up with no working implementation get a placeholder
' object. UpdateSettingDesc writes the current state back into the same settings Hashtable that
' was read at start-up.
Imports jp.co.teltarix.report
Imports jp.co.teltarix.report.component
Imports jp.co.teltarix.report.expression
Imports jp.co.teltarix.report.renderer
Imports System.Drawing
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports teltarix.common
Imports teltarix.common.Json

''' <summary>
''' デザイナとレポートランナーの環境変数クラス
''' </summary>
Public Class Environment

    ''' <summary>履歴上限数</summary>
    Public Const RECENT_ENTRY_MAX As Integer = 20
    ''' <summary>
    ''' RECENT_ENTRY_MAX caps every file and connection-string history, while the query history uses
    ''' this larger cap in AddToRecentQuery.
    ''' </summary>
    Public Const RECENT_QUERY_MAX As Integer = 100


#Region "フレームワーク的パラメータ-----------------------------"
    ''' <summary>交換処理用のバージョン</summary>
    Public Version As Integer = 0

    ''' <summary>シリアル</summary>
    Public SerialNo As String = Nothing
    ''' <summary>有効期限月</summary>
    Public LimitMonth As DateTime
    ''' <summary>アンケートを行うかどうか</summary>
    Public Enquete As Boolean = False
#End Region

#Region "要素情報-----------------------------------------------"
    ''' <summary>要素情報</summary>
    Public ElementTypes As ArrayList
    ''' <summary>
    ''' Indexes ElementTypes by their "type" string. It is rebuilt only at the end of the element
    ''' merge in _LoadExtension_Element, and it backs IsKnownType and GetElementType.
    ''' </summary>
    Private _ElementTypeMap As Hashtable

    ''' <summary>フォーマッタ情報</summary>
    Public FormatterTypes As ArrayList
    ''' <summary>フォーマッタ情報</summary>
    Public FormatterTypeMap As Hashtable
#End Region

#Region "デザイナ設定-------------------------------------------"
    ''' <summary>
    ''' Path of the report runner file currently in use. Set it through SetReportRunnerFilePath,
    ''' which also updates ReportRunnerDirectory and the recent-file history.
    ''' </summary>
    Public ReportRunnerFilePath As String = Nothing

    ''' <summary>デザイナ設定</summary>
    Public DesignerSetting As New DesignerSettingClass()
    ''' <summary>
    ''' The defaults here stay in force whenever the settings Hashtable lacks the matching key.
    ''' _SetSettingDesc reads each field from a snake_case key, and UpdateSettingDesc writes it back
    ''' under that same key.
    ''' </summary>
    Public Class DesignerSettingClass
        ''' <summary>スケール単位</summary>
        Public ScaleUnit As String = "point"
        ''' <summary>上余白</summary>
        Public MarginTop As Single = 20
        ''' <summary>下余白</summary>
        Public MarginBottom As Single = 20
        ''' <summary>左余白</summary>
        Public MarginLeft As Single = 20
        ''' <summary>右余白</summary>
        Public MarginRight As Single = 20
        ''' <summary>多言語対応するかどうか</summary>
        Public Translate As Boolean = True
        ''' <summary>IME制御するかどうか</summary>
        Public ImeControl As Boolean = True
        ''' <summary>未使用フィールドを無視するかどうか</summary>
        Public IgnoreUnknownField As Boolean = False
        ''' <summary>実データプレビューの際の上書き確認</summary>
        Public PreviewDataConfirm As Boolean = True
        ''' <summary>実データプレビューの自動保存</summary>
        Public PreviewDataAutoSave As Boolean = True
        ''' <summary>バージョンチェックを行わない</summary>
        Public SkipVersionCheck As Boolean = False
        ''' <summary>起動ログを表示しない</summary>
        Public SkipStartupLog As Boolean = False
        ''' <summary>クイックステップを表示しない</summary>
        Public SkipWizard As Boolean = False
        ''' <summary>PDFをHeiseiFont埋め込みにする</summary>
        Public PdfHeiseiFont As Boolean = False
        ''' <summary>実データプレビュー時にプレビューを開かない</summary>
        Public PreviewNoOpenOnDataLoad As Boolean = False
    End Class
#End Region

    ''' <summary>フォント名一覧</summary>
    Public FontNames As List(Of String)

#Region "起動ログ-----------------------------------------------"
    ''' <summary>起動ログ</summary>
    Public StartupLog As StartupLogClass
    ''' <summary>
    ''' Collects informational and error lines produced while extensions load. Entries are appended
    ''' in load order and are never removed by this class.
    ''' </summary>
    Public Class StartupLogClass
        Public Messages As New List(Of String)()
        Public Errors As New List(Of String)()

        ''' <summary>
        ''' Joins every message with a line break after each one, so the result ends with a newline.
        ''' With no messages it returns an empty string.
        ''' </summary>
        Public Function GetMessage() As String
            Dim sb As New StringBuilder()
            For Each msg As String In Me.Messages
                sb.AppendLine(msg)
            Next
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' Joins the same way as GetMessage, but over Errors. An empty result means no extension
        ''' entry was rejected or failed to load.
        ''' </summary>
        Public Function GetError() As String
            Dim sb As New StringBuilder()
            For Each msg As String In Me.Errors
                sb.AppendLine(msg)
            Next
            Return sb.ToString()
        End Function
    End Class
#End Region

#Region "プレビューの背景画像絡みのプロパティ-------------------"
    ''' <summary>プレビューの背景画像</summary>
    Public BackgroundImage As Image = Nothing
    ''' <summary>プレビューの背景画像の設定</summary>
    Public BackgroundSetting As New jp.co.teltarix.report.renderer.gdi.Printer.PreviewBackgroundSettingClass()
#End Region


#Region "メソッドヘルプと直接指定数式---------------------------"
    ''' <summary>
    ''' Keys of methods flagged as field accessors. The built-in method help resource fills the list
    ''' first, and extension entries with a boolean field_accessor can then add or remove keys.
    ''' </summary>
    Public FieldAccessors As List(Of String) = Nothing
    ''' <summary>メソッドヘルプ</summary>
    Public MethodHelpSet As EditContext.MethodHelpSet = Nothing
    ''' <summary>オペレータヘルプ</summary>
    Public OperatorHelpSet As EditContext.OperatorHelpSet = Nothing
    ''' <summary>コンポーネントタイプヘルプ</summary>
    Public ComponentHelp As Hashtable
    ''' <summary>コンポーネントプロパティヘルプ</summary>
    Public PropertyHelp As Hashtable
#End Region

    ''' <summary>
    ''' デフォルトのレンダリング設定 (ReportRunnerにも反映される)
    ''' </summary>
    Public PreviewData As Hashtable = Nothing

    ''' <summary>ReportSetting</summary>
    Public ReportSetting As New ReportSetting()

    ''' <summary>デフォルトのRendererSetting</summary>
    Public RendererSetting As New jp.co.teltarix.report.renderer.gdi.GdiRendererSetting()


#Region "レポートデザイン----------------------------------------"
    ''' <summary>
    ''' Searched in list order by _FindType when an extension names a class. It must be set before
    ''' _LoadExtension runs.
    ''' </summary>
    Public Assemblies As List(Of Assembly)
    ''' <summary>設定</summary>
    Public SettingDesc As Hashtable
    ''' <summary>ReportDesign</summary>
    Public ReportDesign As ReportDesign = Nothing

    ''' <summary>
    ''' Renderer maps for PDF, XLS and XLSX output, keyed by element type. _InitSettings puts the
    ''' field renderer into this PDF map first, and _LoadExtension_Element then carries it over as a
    ''' default while replacing all three maps.
    ''' </summary>
    Public PdfElementRendererMap As New Dictionary(Of String, jp.co.teltarix.report.renderer.pdf.elementrenderer.IElementRenderer)()
    Public XlsElementRendererMap As New Dictionary(Of String, jp.co.teltarix.report.renderer.xls.elementrenderer.IElementRenderer)()
    Public XlsxElementRendererMap As New Dictionary(Of String, jp.co.teltarix.report.renderer.xlsx.elementrenderer.IElementRenderer)()
    ''' <summary>
    ''' Holds one record per font judged fixed-pitch by _CreateMonospacedFontDesc. Load injects this
    ''' same list into every report description under monospaced_fonts.
    ''' </summary>
    Public MonospacedFontDesc As ArrayList = Nothing
#End Region

    ''' <summary>履歴</summary>
    Public RecentFiles As New ArrayList
    ''' <summary>
    ''' The AddTo methods keep each history most-recent-first, and each call builds a fresh
    ''' ArrayList rather than editing the old one. Connection strings are held as plain text in
    ''' memory and are encrypted only when UpdateSettingDesc writes them out.
    ''' </summary>
    Public RecentReportFiles As New ArrayList
    Public RecentConStringsOracle As New ArrayList
    Public RecentConStringsMySql As New ArrayList
    Public RecentConStringsPostgres As New ArrayList
    Public RecentConStringsSqlServer As New ArrayList
    Public RecentConStringsOdbc As New ArrayList
    Public RecentConStringsOle As New ArrayList
    Public RecentQueries As New ArrayList

    ''' <summary>ディレクトリ</summary>
    Public ReportRunnerDirectory As String = Nothing
    ''' <summary>
    ''' The constructor points every directory except TourDirectory and DataFileDirectory at the
    ''' user's Documents folder, and saved settings can then override any of them.
    ''' </summary>
    Public ReportDirectory As String = Nothing
    Public TourDirectory As String = Nothing
    Public ImportDirectory As String = Nothing
    Public DataFileDirectory As String = Nothing
    Public ExportDirectory As String = Nothing
    Public PreviewDataDirectory As String = Nothing
    Public SqlDirectory As String = Nothing
    Public BackgroundDirectory As String = Nothing
    Public ImageDirectory As String = Nothing

    ''' <summary>代替コンテンツの設定場所マップ</summary>
    Public AlternativeContentMap As Dictionary(Of GroupDesign, ContentDesign) = Nothing

    ''' <summary>
    ''' コンストラクタ
    ''' </summary>
    ''' <param name="startupLog">起動ログオブジェクト</param>
    ''' <param name="settingDesc">エディタ設定情報</param>
    ''' <param name="defaultReportDesc">レポートデザイン情報</param>
    Public Sub New(ByVal startupLog As StartupLogClass, _
                   ByVal assemblies As List(Of Assembly), _
                   ByVal extensionDescs As List(Of Hashtable), _
                   ByVal settingDesc As Hashtable, _
                   ByVal defaultReportDesc As Hashtable)
        ' The log and the assemblies must be stored first. _LoadExtension writes to the log and
        ' resolves class names through the assemblies. _InitSettings also runs before the
        ' extension load so that its entries are already in the maps the load keeps aside as
        ' fallbacks.
        Me.StartupLog = startupLog
        Me.Assemblies = assemblies

        ' 設定の初期化
        Me._InitSettings()
        ' 拡張の読み込み
        Me._LoadExtension(extensionDescs)

        ' ディレクトリの設定
        Dim parentDir As DirectoryInfo = Directory.GetParent(System.Environment.CurrentDirectory)
        ' The tour folder is example\tour under the parent of the current directory; for a current
        ' directory X\bin it becomes X\example\tour\. At a drive root there is no parent, so
        ' Documents is used.
        If Not (parentDir Is Nothing) Then
            Me.TourDirectory = parentDir.FullName & "\example\tour\"
        Else
            ' 見つからなければDocumentsなどをデフォルトディレクトリとしてセット
            Me.TourDirectory = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal)
        End If
        ' DataFileDirectory is not set here and stays Nothing unless the saved settings supply it.
        Dim def As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal)
        Me.ReportDirectory = def
        Me.ImportDirectory = def
        Me.ReportRunnerDirectory = def
        Me.ExportDirectory = def
        Me.PreviewDataDirectory = def
        Me.SqlDirectory = def
        Me.BackgroundDirectory = def
        Me.ImageDirectory = def

        ' This runs after the defaults above, so any directory or preference found in the saved
        ' settings replaces them.
        Me._SetSettingDesc(settingDesc)

        ' Component and property help are parsed from embedded JSON resources into Hashtables.
        Me.ComponentHelp = MJson.MakeHash(New StringReader(My.Resources.help_component))
        Me.PropertyHelp = MJson.MakeHash(New StringReader(My.Resources.help_property))
        ' Font measuring must come after _LoadExtension so that font keys added by extensions are
        ' measured. It must also come before NewReport, because Load injects MonospacedFontDesc
        ' into the blank report.
        Me._CreateMonospacedFontDesc()
        ' Loading the blank report here means ReportDesign and AlternativeContentMap are set by
        ' the time construction finishes.
        Me.NewReport()
    End Sub

    ''' <summary>
    ''' Seeds the runner method and the GDI and PDF field renderers. These entries become fallbacks
    ''' when _LoadExtension_Element rebuilds the renderer maps, and they become lookup targets when
    ''' _LoadExtension_Method reads MethodMap.
    ''' </summary>
    Private Sub _InitSettings()
        Me.ReportSetting.MethodMap.Add("runner", New RunnerMethod())
        Me.RendererSetting.ElementRendererMap("field") = New GdiFieldRenderer()
        Me.PdfElementRendererMap("field") = New PdfFieldRenderer()
    End Sub

    ''' <summary>
    ''' Returns the object registered under "runner" by _InitSettings. If an extension method entry
    ''' with key runner replaced it with another class, DirectCast throws.
    ''' </summary>
    Public Function GetRunnerMethod() As RunnerMethod
        Return DirectCast(Me.ReportSetting.MethodMap("runner"), RunnerMethod)
    End Function

    ''' <summary>
    ''' 拡張を読み込み
    ''' </summary>
    Private Sub _LoadExtension(ByVal descs As List(Of Hashtable))
        '--- 要素
        Me._LoadExtension_Element(descs)
        '--- フォーマッタ
        Me._LoadExtension_Formatter(descs)
        '--- メソッド
        Me._LoadExtension_Method(descs)
        '--- オペレータ
        Me._LoadExtension_Operator(descs)
        '--- フォント
        Me._LoadExtension_Font(descs)
    End Sub

    ''' <summary>
    ''' 要素を読み込み
    ''' </summary>
    Private Sub _LoadExtension_Element(ByVal descs As List(Of Hashtable))
        '--- 要素一覧読み込み
        Me.ElementTypes = DesignerUtil.GetInitialElementTypes()
        ' This set is shared across every extension description, so a custom type may be defined
        ' only once; the first file in descs wins and later ones are logged as duplicates. A type
        ' matching a built-in one is not counted as a duplicate and is merged into the built-in
        ' entry instead.
        Dim loadedTypes As New Dictionary(Of String, Boolean)
        ' Each description carries a __src entry that names its source, and that name prefixes
        ' every log line about it.
        For Each desc As Hashtable In descs
            If desc.ContainsKey("element") Then
                ' A non-list element value rejects only this description's element section; its
                ' formatter, method, operator and font sections still load.
                If Not TypeOf desc("element") Is ArrayList Then
                    Me.StartupLog.Errors.Add(desc("__src") & ": elementにはリストを指定してください")
                Else
                    Me._LoadElementTypes(DirectCast(desc("element"), ArrayList), loadedTypes, desc("__src"))
                End If
            End If
        Next
        ' The map is built only after all merging. Hashtable.Add throws on a repeated key, so
        ' ElementTypes must hold each type once, which _LoadElementTypes_Aux keeps true by
        ' updating an existing entry in place.
        Me._ElementTypeMap = New Hashtable()
        For Each desc As Hashtable In Me.ElementTypes
            Me._ElementTypeMap.Add(desc("type"), desc)
        Next

        '--- プリプロセッサ
        Dim preproMap As Dictionary(Of String, jp.co.teltarix.report.elementpreprocessor.IElementPreprocessor) = _
        Me.ReportSetting.ElementPreprocessorMap
        ' The current preprocessor map is kept aside as a fallback and replaced by an empty one.
        ' As a result, only types still present in ElementTypes keep a preprocessor.
        Me.ReportSetting.ElementPreprocessorMap = New Dictionary(Of String, jp.co.teltarix.report.elementpreprocessor.IElementPreprocessor)
        For Each desc As Hashtable In Me.ElementTypes
            Dim type As String = desc("type")
            ' A named preprocessor_class takes priority. If that class fails to load, the type is
            ' left with no preprocessor, because the fallback branch below runs only when no class
            ' is named.
            If desc.ContainsKey("preprocessor_class") Then
                Dim preproClass As String = desc("preprocessor_class")
                Try
                    Dim elementPreprocessor As jp.co.teltarix.report.elementpreprocessor.IElementPreprocessor = DirectCast( _
                        Activator.CreateInstance(Me._FindType(preproClass)), jp.co.teltarix.report.elementpreprocessor.IElementPreprocessor)
                    If Me.ReportSetting.ElementPreprocessorMap.ContainsKey(type) Then
                        Me.ReportSetting.ElementPreprocessorMap(type) = elementPreprocessor
                    Else
                        Me.ReportSetting.ElementPreprocessorMap.Add(type, elementPreprocessor)
                    End If
                    Me.StartupLog.Messages.Add("要素プリプロセッサクラス: " & preproClass & "をロードしました")
                Catch ex As Exception
                    Me.StartupLog.Errors.Add("要素プリプロセッサクラス: " & preproClass & "のロードに失敗しました" & vbCrLf & ex.Message)
                End Try
            Else
                If preproMap.ContainsKey(type) Then
                    Me.ReportSetting.ElementPreprocessorMap.Add(type, preproMap(type))
                End If
            End If
        Next

        '--- 要素レンダラ
        Dim elementRendererMap As Dictionary(Of String, jp.co.teltarix.report.renderer.gdi.elementrenderer.IElementRenderer) = Me.RendererSetting.ElementRendererMap
        ' Same snapshot-and-rebuild as for preprocessors. The old GDI map, which already holds the
        ' field renderer from _InitSettings, becomes the fallback.
        Me.RendererSetting.ElementRendererMap = New Dictionary(Of String, jp.co.teltarix.report.renderer.gdi.elementrenderer.IElementRenderer)()
        For Each desc As Hashtable In Me.ElementTypes
            Dim type As String = desc("type")
            ' A renderer named by class wins. If the class cannot be found or created, the type
            ' still reaches the fallback step below rather than being left out.
            If desc.ContainsKey("class") Then
                Dim renderClass As String = desc("class")
                Try
                    Dim renderer As jp.co.teltarix.report.renderer.gdi.elementrenderer.IElementRenderer = DirectCast( _
                        Activator.CreateInstance(Me._FindType(renderClass)), jp.co.teltarix.report.renderer.gdi.elementrenderer.IElementRenderer)
                    If Me.RendererSetting.ElementRendererMap.ContainsKey(type) Then
                        Me.RendererSetting.ElementRendererMap(type) = renderer
                    Else
                        Me.RendererSetting.ElementRendererMap.Add(type, renderer)
                    End If
                    Me.StartupLog.Messages.Add("要素レンダラクラス: " & renderClass & "をロードしました")
                Catch ex As Exception
                    Me.StartupLog.Errors.Add("要素レンダラクラス: " & renderClass & "のロードに失敗しました" & vbCrLf & ex.Message)
                End Try
            End If
            ' Every element type ends up with a GDI renderer: the named class, else the previous
            ' renderer for that type, else the placeholder. For example, a custom type with no
            ' class and no earlier renderer gets _DummyElementRenderer, which only draws its type
            ' name in the designer.
            If Not Me.RendererSetting.ElementRendererMap.ContainsKey(type) Then
                If elementRendererMap.ContainsKey(type) Then
                    Me.RendererSetting.ElementRendererMap.Add(type, elementRendererMap(type))
                Else
                    ' _DummyElementRenderer is an instance field declared near the end of the
                    ' class. VB runs field initializers before the constructor body, so the field
                    ' already holds an object when this line runs.
                    Me.RendererSetting.ElementRendererMap.Add(type, Me._DummyElementRenderer)
                End If
            End If
        Next

        '--- 要素レンダラ(PDF)
        Dim pdfRendererMap As Dictionary(Of String, jp.co.teltarix.report.renderer.pdf.elementrenderer.IElementRenderer) = (New jp.co.teltarix.report.renderer.pdf.PdfRendererSetting()).ElementRendererMap
        For Each initRenderer In Me.PdfElementRendererMap
            pdfRendererMap(initRenderer.Key) = initRenderer.Value
        Next
        Me.PdfElementRendererMap = New Dictionary(Of String, jp.co.teltarix.report.renderer.pdf.elementrenderer.IElementRenderer)()
        For Each desc As Hashtable In Me.ElementTypes
            Dim type As String = desc("type")
            ' A pdf_class renderer replaces the default; when it fails to load, the default for
            ' that type is used if one exists.
            If desc.ContainsKey("pdf_class") Then
                Dim rendererClass As String = desc("pdf_class")
                Try
                    Dim renderer As jp.co.teltarix.report.renderer.pdf.elementrenderer.IElementRenderer = DirectCast( _
                        Activator.CreateInstance(Me._FindType(rendererClass)), jp.co.teltarix.report.renderer.pdf.elementrenderer.IElementRenderer)
                    If Me.PdfElementRendererMap.ContainsKey(type) Then
                        Me.PdfElementRendererMap(type) = renderer
                    Else
                        Me.PdfElementRendererMap.Add(type, renderer)
                    End If
                    Me.StartupLog.Messages.Add("要素レンダラクラス(PDF): " & rendererClass & "をロードしました")
                Catch ex As Exception
                    Me.StartupLog.Errors.Add("要素レンダラクラス(PDF): " & rendererClass & "のロードに失敗しました" & vbCrLf & ex.Message)
                End Try
            End If
            ' The fallback here is the set of defaults in a newly created PdfRendererSetting,
            ' with the renderers registered in _InitSettings over them.
            If (Not Me.PdfElementRendererMap.ContainsKey(type)) AndAlso pdfRendererMap.ContainsKey(type) Then
                Me.PdfElementRendererMap.Add(type, pdfRendererMap(type))
            End If
        Next

        '--- 要素レンダラ(XLS)
        Dim xlsRendererMap As Dictionary(Of String, jp.co.teltarix.report.renderer.xls.elementrenderer.IElementRenderer) = (New jp.co.teltarix.report.renderer.xls.XlsRendererSetting()).ElementRendererMap
        ' Unlike GDI, XLS gets no placeholder renderer. A type with neither a working xls_class
        ' nor a default in a fresh XlsRendererSetting has no entry at all.
        Me.XlsElementRendererMap = New Dictionary(Of String, jp.co.teltarix.report.renderer.xls.elementrenderer.IElementRenderer)()
        For Each desc As Hashtable In Me.ElementTypes
            Dim type As String = desc("type")
            If desc.ContainsKey("xls_class") Then
                Dim rendererClass As String = desc("xls_class")
                Try
                    Dim renderer As jp.co.teltarix.report.renderer.xls.elementrenderer.IElementRenderer = DirectCast( _
                        Activator.CreateInstance(Me._FindType(rendererClass)), jp.co.teltarix.report.renderer.xls.elementrenderer.IElementRenderer)
                    If Me.XlsElementRendererMap.ContainsKey(type) Then
                        Me.XlsElementRendererMap(type) = renderer
                    Else
                        Me.XlsElementRendererMap.Add(type, renderer)
                    End If
                    Me.StartupLog.Messages.Add("要素レンダラクラス(XLS): " & rendererClass & "をロードしました")
                Catch ex As Exception
                    Me.StartupLog.Errors.Add("要素レンダラクラス(XLS): " & rendererClass & "のロードに失敗しました" & vbCrLf & ex.Message)
                End Try
            End If
            ' The default applies whenever no xls_class renderer was registered for this type,
            ' including when loading that class failed.
            If (Not Me.XlsElementRendererMap.ContainsKey(type)) AndAlso xlsRendererMap.ContainsKey(type) Then
                Me.XlsElementRendererMap.Add(type, xlsRendererMap(type))
            End If
        Next

        '--- 要素レンダラ(XLSX)
        Dim xlsxRendererMap As Dictionary(Of String, jp.co.teltarix.report.renderer.xlsx.elementrenderer.IElementRenderer) = (New jp.co.teltarix.report.renderer.xlsx.XlsxRendererSetting()).ElementRendererMap
        ' XLSX follows the XLS rules, taking defaults from a fresh XlsxRendererSetting and giving
        ' no placeholder to unmatched types.
        Me.XlsxElementRendererMap = New Dictionary(Of String, jp.co.teltarix.report.renderer.xlsx.elementrenderer.IElementRenderer)()
        For Each desc As Hashtable In Me.ElementTypes
            Dim type As String = desc("type")
            If desc.ContainsKey("xlsx_class") Then
                Dim rendererClass As String = desc("xlsx_class")
                Try
                    Dim renderer As jp.co.teltarix.report.renderer.xlsx.elementrenderer.IElementRenderer = DirectCast( _
                        Activator.CreateInstance(Me._FindType(rendererClass)), jp.co.teltarix.report.renderer.xlsx.elementrenderer.IElementRenderer)
                    If Me.XlsxElementRendererMap.ContainsKey(type) Then
                        Me.XlsxElementRendererMap(type) = renderer
                    Else
                        Me.XlsxElementRendererMap.Add(type, renderer)
                    End If
                    Me.StartupLog.Messages.Add("要素レンダラクラス(XLSX): " & rendererClass & "をロードしました")
                Catch ex As Exception
                    Me.StartupLog.Errors.Add("要素レンダラクラス(XLSX): " & rendererClass & "のロードに失敗しました" & vbCrLf & ex.Message)
                End Try
            End If
            If (Not Me.XlsxElementRendererMap.ContainsKey(type)) AndAlso xlsxRendererMap.ContainsKey(type) Then
                Me.XlsxElementRendererMap.Add(type, xlsxRendererMap(type))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Validates one description's element list entry by entry. Each entry must be a Hashtable with
    ''' a string type not already loaded from an earlier entry or file. A failed check logs the
    ''' entry's index and skips only that entry.
    ''' </summary>
    Private Sub _LoadElementTypes(ByVal configs As ArrayList, ByVal loadedTypes As Dictionary(Of String, Boolean), ByVal src As String)
        Dim i As Integer
        For i = 0 To configs.Count - 1
            If Not TypeOf configs(i) Is Hashtable Then
                Me.StartupLog.Errors.Add(src & ": element[" & i & "]にはハッシュを指定してください")
            Else
                Dim config As Hashtable = DirectCast(configs(i), Hashtable)
                If Not config.ContainsKey("type") Then
                    Me.StartupLog.Errors.Add(src & ": element[" & i & "]にはtype要素が必要です")
                Else
                    If Not TypeOf config("type") Is String Then
                        Me.StartupLog.Errors.Add(src & ": element[" & i & "].typeには文字列を指定してください")
                    Else
                        ' The caller shares loadedTypes across files, so this check catches
                        ' repeats both within one file and across files. A type is recorded only
                        ' after its merge has run, even if that merge logged property errors.
                        If loadedTypes.ContainsKey(config("type")) Then
                            Me.StartupLog.Errors.Add(src & ": element[" & i & "] (type=" & config("type") & ") は重複しているため、反映されませんでした")
                        Else
                            Me._LoadElementTypes_Aux(config, src, i)
                            Me.StartupLog.Messages.Add("カスタム要素: " & config("type") & "を追加しました")
                            loadedTypes.Add(config("type"), True)
                        End If
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Merges one validated entry into ElementTypes. An existing type, built-in or earlier custom,
    ''' is updated in place. A new type starts with base property lists parsed from embedded
    ''' resources and an empty properties list, and is appended.
    ''' </summary>
    Private Sub _LoadElementTypes_Aux(ByVal config As Hashtable, ByVal src As String, ByVal i As Integer)
        Dim elementType As Hashtable = Nothing
        For Each definedType As Hashtable In Me.ElementTypes
            If definedType("type") = config("type") Then
                elementType = definedType
                Exit For
            End If
        Next
        If elementType Is Nothing Then
            elementType = New Hashtable()
            elementType("base_properties") = MJson.MakeArray(New StringReader(My.Resources.element_base_def))
            elementType("properties") = New ArrayList()
            elementType("base_properties2") = MJson.MakeArray(New StringReader(My.Resources.element_base2_def))
            Me.ElementTypes.Add(elementType)
        End If
        ' Every top-level key except properties overwrites the stored value. An extension can
        ' therefore replace class, pdf_class and similar keys of a built-in type.
        For Each key As String In config.Keys
            If key <> "properties" Then
                elementType(key) = config(key)
            End If
        Next
        ' Properties are merged by key rather than replaced as a whole list.
        If config.ContainsKey("properties") Then
            If Not TypeOf config("properties") Is ArrayList Then
                Me.StartupLog.Errors.Add(src & ": element[" & i & "].propertiesにはリストを指定してください")
            Else
                Dim props As ArrayList = DirectCast(config("properties"), ArrayList)
                Dim definedProps As ArrayList = DirectCast(elementType("properties"), ArrayList)
                For j As Integer = 0 To props.Count - 1
                    If Not TypeOf props(j) Is Hashtable Then
                        Me.StartupLog.Errors.Add(src & ": element[" & i & "].properties[" & j & "]にはハッシュを指定してください")
                    Else
                        Dim prop As Hashtable = DirectCast(props(j), Hashtable)
                        If Me._IsPropValid(src & ": element[" & i & "].properties[" & j & "]", prop) Then
                            If Not prop.ContainsKey("key") Then
                                Me.StartupLog.Errors.Add(src & ": element[" & i & "].properties[" & j & "]にはkey要素が必要です")
                            Else
                                ' A truthy hidden removes the stored property with the same key. A
                                ' missing hidden reads as Nothing and counts as False. Example:
                                ' stored keys [a, b, c] with entries {key:b, hidden:true} and
                                ' {key:d} become [a, c, d].
                                If prop("hidden") Then
                                    For l As Integer = 0 To definedProps.Count - 1
                                        If definedProps(l)("key") = prop("key") Then
                                            definedProps.RemoveAt(l)
                                            Exit For
                                        End If
                                    Next
                                Else
                                    Dim found As Boolean = False
                                    For l As Integer = 0 To definedProps.Count - 1
                                        If definedProps(l)("key") = prop("key") Then
                                            ' A matching key replaces the whole stored property at
                                            ' the same position, so fields the extension leaves
                                            ' out are dropped rather than kept from the old
                                            ' property.
                                            definedProps(l) = prop
                                            found = True
                                            Exit For
                                        End If
                                    Next
                                    If Not found Then
                                        definedProps.Add(prop)
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        End If
    End Sub


    ''' <summary>
    ''' Follows the element pattern: the built-in formatter list comes from an embedded resource,
    ''' extension entries are merged into it, and then the type map and formatter instances are
    ''' rebuilt.
    ''' </summary>
    Private Sub _LoadExtension_Formatter(ByVal descs As List(Of Hashtable))
        '--- フォーマッタ一覧読み込み
        Me.FormatterTypes = MJson.MakeArray(New StringReader(My.Resources.formatter_def))
        Dim loadedTypes As New Dictionary(Of String, Boolean)
        For Each desc As Hashtable In descs
            If desc.ContainsKey("formatter") Then
                If Not TypeOf desc("formatter") Is ArrayList Then
                    Me.StartupLog.Errors.Add(desc("__src") & ": formatterにはリストを指定してください")
                Else
                    Me._LoadFormatterTypes(DirectCast(desc("formatter"), ArrayList), loadedTypes, desc("__src"))
                End If
            End If
        Next
        ' Hashtable.Add here depends on FormatterTypes holding each type once, which the in-place
        ' merge in _LoadFormatterTypes_Aux keeps true.
        Me.FormatterTypeMap = New Hashtable()
        For Each desc As Hashtable In Me.FormatterTypes
            Me.FormatterTypeMap.Add(desc("type"), desc)
        Next

        '--- フォーマッタ
        Dim formatterMap As Dictionary(Of String, jp.co.teltarix.report.textformatter.ITextFormatter) = Me.ReportSetting.TextFormatterMap
        ' The old TextFormatterMap is kept aside as the fallback for formatter types that name no
        ' class.
        Me.ReportSetting.TextFormatterMap = New Dictionary(Of String, jp.co.teltarix.report.textformatter.ITextFormatter)()
        For Each desc As Hashtable In Me.FormatterTypes
            Dim type As String = desc("type")
            If desc.ContainsKey("class") Then
                Dim classType As String = desc("class")
                Try
                    Dim formatter As jp.co.teltarix.report.textformatter.ITextFormatter = DirectCast( _
                        Activator.CreateInstance(Me._FindType(classType)), jp.co.teltarix.report.textformatter.ITextFormatter)
                    If Me.ReportSetting.TextFormatterMap.ContainsKey(type) Then
                        Me.ReportSetting.TextFormatterMap(type) = formatter
                    Else
                        Me.ReportSetting.TextFormatterMap.Add(type, formatter)
                    End If
                    Me.StartupLog.Messages.Add("フォーマッタクラス: " & classType & "をロードしました")
                Catch ex As Exception
                    Me.StartupLog.Errors.Add("フォーマッタクラス: " & classType & "のロードに失敗しました" & vbCrLf & ex.Message)
                    ' Unlike element renderers, a formatter class that fails to load goes straight
                    ' to the DefaultTextFormatter placeholder, not to the previous formatter. The
                    ' Add cannot collide because the map is fresh and each type is visited once.
                    Me.ReportSetting.TextFormatterMap.Add(type, Me._DummyTextFormatter)
                End Try
            Else
                ' Every formatter type ends up with an entry: the previous formatter for that
                ' type, else the DefaultTextFormatter placeholder.
                If formatterMap.ContainsKey(type) Then
                    Me.ReportSetting.TextFormatterMap.Add(type, formatterMap(type))
                Else
                    Me.ReportSetting.TextFormatterMap.Add(type, Me._DummyTextFormatter)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Validation mirrors _LoadElementTypes, applied to the formatter section and its own shared
    ''' loadedTypes set.
    ''' </summary>
    Private Sub _LoadFormatterTypes(ByVal configs As ArrayList, ByVal loadedTypes As Dictionary(Of String, Boolean), ByVal src As String)
        Dim i As Integer
        For i = 0 To configs.Count - 1
            If Not TypeOf configs(i) Is Hashtable Then
                Me.StartupLog.Errors.Add(src & ": formatter[" & i & "]にはハッシュを指定してください")
            Else
                Dim config As Hashtable = DirectCast(configs(i), Hashtable)
                If Not config.ContainsKey("type") Then
                    Me.StartupLog.Errors.Add(src & ": formatter[" & i & "]にはtype要素が必要です")
                Else
                    If Not TypeOf config("type") Is String Then
                        Me.StartupLog.Errors.Add(src & ": formatter[" & i & "].typeには文字列を指定してください")
                    Else
                        If loadedTypes.ContainsKey(config("type")) Then
                            Me.StartupLog.Errors.Add(src & ": formatter[" & i & "] (type=" & config("type") & ") は重複しているため、反映されませんでした")
                        Else
                            Me._LoadFormatterTypes_Aux(config, src, i)
                            Me.StartupLog.Messages.Add("カスタムフォーマッタ: " & config("type") & "を追加しました")
                            loadedTypes.Add(config("type"), True)
                        End If
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Mirrors _LoadElementTypes_Aux, except that a new formatter starts with only an empty
    ''' properties list and no base property lists.
    ''' </summary>
    Private Sub _LoadFormatterTypes_Aux(ByVal config As Hashtable, ByVal src As String, ByVal i As Integer)
        Dim formatterType As Hashtable = Nothing
        For Each definedType As Hashtable In Me.FormatterTypes
            If definedType("type") = config("type") Then
                formatterType = definedType
                Exit For
            End If
        Next
        If formatterType Is Nothing Then
            formatterType = New Hashtable()
            formatterType("properties") = New ArrayList()
            Me.FormatterTypes.Add(formatterType)
        End If
        For Each key As String In config.Keys
            If key <> "properties" Then
                formatterType(key) = config(key)
            End If
        Next
        If config.ContainsKey("properties") Then
            If Not TypeOf config("properties") Is ArrayList Then
                Me.StartupLog.Errors.Add(src & ": formatter[" & i & "].propertiesにはリストを指定してください")
            Else
                Dim props As ArrayList = DirectCast(config("properties"), ArrayList)
                Dim definedProps As ArrayList = DirectCast(formatterType("properties"), ArrayList)
                For j As Integer = 0 To props.Count - 1
                    If Not TypeOf props(j) Is Hashtable Then
                        Me.StartupLog.Errors.Add(src & ": formatter[" & i & "].properties[" & j & "]にはハッシュを指定してください")
                    Else
                        Dim prop As Hashtable = DirectCast(props(j), Hashtable)
                        If Me._IsPropValid(src & ": formatter[" & i & "].properties[" & j & "]", prop) Then
                            If Not prop.ContainsKey("key") Then
                                Me.StartupLog.Errors.Add(src & ": formatter[" & i & "].properties[" & j & "]にkey要素が必要です")
                            Else
                                If prop("hidden") Then
                                    For l As Integer = 0 To definedProps.Count - 1
                                        If definedProps(l)("key") = prop("key") Then
                                            definedProps.RemoveAt(l)
                                            Exit For
                                        End If
                                    Next
                                Else
                                    Dim found As Boolean = False
                                    For l As Integer = 0 To definedProps.Count - 1
                                        If definedProps(l)("key") = prop("key") Then
                                            definedProps(l) = prop
                                            found = True
                                            Exit For
                                        End If
                                    Next
                                    If Not found Then
                                        definedProps.Add(prop)
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' メソッドを読み込み
    ''' </summary>
    Private Sub _LoadExtension_Method(ByVal descs As List(Of Hashtable))
        '--- メソッド一覧
        Me.MethodHelpSet = New EditContext.MethodHelpSet()
        ' Both collections start empty. Built-in entries come from the help_method resource, and
        ' extension entries are applied after them.
        Me.FieldAccessors = New List(Of String)()
        Dim help As ArrayList = MJson.MakeArray(New StringReader(My.Resources.help_method))
        For Each desc As Hashtable In help
            Dim key As String = desc("key")
            ' A built-in method's usable context is read from the method object already in
            ' ReportSetting.MethodMap, so each key in the help resource is looked up there.
            Dim context As jp.co.teltarix.report.Report.EEvalContext = Me.ReportSetting.MethodMap(key).GetAvaliableContext()
            Dim h As New EditContext.MethodHelp(key, context, desc("group_layout_only"))
            ' Help can be a list of param/help pairs, giving one detail each, or a single text,
            ' giving one detail with no parameter.
            If TypeOf desc("help") Is ArrayList Then
                For Each det As Hashtable In desc("help")
                    h.AddDetail(New EditContext.MethodHelpDetail(det("param"), det("help")))
                Next
            Else
                h.AddDetail(New EditContext.MethodHelpDetail(Nothing, desc("help")))
            End If
            Me.MethodHelpSet.Put(h)
            ' A missing field_accessor reads as Nothing and counts as False, so only methods
            ' explicitly flagged are listed.
            If desc("field_accessor") Then
                Me.FieldAccessors.Add(h.Key)
            End If
        Next
        '--- メソッド拡張
        Dim loadedKeys As New Dictionary(Of String, Boolean)
        For Each desc As Hashtable In descs
            If desc.ContainsKey("method") Then
                If Not TypeOf desc("method") Is ArrayList Then
                    Me.StartupLog.Errors.Add(desc("__src") & ": methodにはリストを指定してください")
                Else
                    Dim methods As ArrayList = DirectCast(desc("method"), ArrayList)
                    For i As Integer = 0 To methods.Count - 1
                        If Not TypeOf methods(i) Is Hashtable Then
                            Me.StartupLog.Errors.Add(desc("__src") & ": method[" & i & "]にはハッシュを指定してください")
                        Else
                            Dim config As Hashtable = DirectCast(methods(i), Hashtable)
                            If Not config.ContainsKey("key") Then
                                Me.StartupLog.Errors.Add(desc("__src") & ": method[" & i & "]にはkey要素が必要です")
                            Else
                                If Not TypeOf config("key") Is String Then
                                    Me.StartupLog.Errors.Add(desc("__src") & ": method[" & i & "].keyには文字列を指定してください")
                                Else
                                    If loadedKeys.ContainsKey(config("key")) Then
                                        Me.StartupLog.Errors.Add(desc("__src") & ": method[" & i & "] (key=" & config("key") & ") は重複しているため、反映されませんでした")
                                    Else
                                        Me._LoadMethodKeys_Aux(config, desc("__src"), i)
                                        Me.StartupLog.Messages.Add("カスタムメソッド: " & config("key") & "を追加しました")
                                        loadedKeys.Add(config("key"), True)
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            End If
        Next
        ' SetUp runs once, after both built-in and extension entries are in the set.
        Me.MethodHelpSet.SetUp()
    End Sub

    ''' <summary>
    ''' Applies one extension method entry in this order: find or create its help record, register
    ''' its class if one is named, then apply context, help and field_accessor overrides. Because of
    ''' that order, an explicit context beats the one reported by the class.
    ''' </summary>
    Private Sub _LoadMethodKeys_Aux(ByVal desc As Hashtable, ByVal src As String, ByVal i As Integer)
        Dim key As String = desc("key")
        Dim help As EditContext.MethodHelp
        If Me.MethodHelpSet.Map.ContainsKey(key) Then
            help = Me.MethodHelpSet.Map(key)
        Else
            ' A new help record starts with context 0, the same value the "any" option below sets.
            help = New EditContext.MethodHelp(key, CType(0, jp.co.teltarix.report.Report.EEvalContext), False)
            Me.MethodHelpSet.Put(help)
        End If

        ' A class value that is not a String is ignored without a log line. The key then keeps the
        ' existing method or falls to the placeholder.
        If desc.ContainsKey("class") AndAlso TypeOf desc("class") Is String Then
            Dim classType As String = desc("class")
            Try
                Dim method As jp.co.teltarix.report.method.IMethod = DirectCast( _
                    Activator.CreateInstance(Me._FindType(classType)), jp.co.teltarix.report.method.IMethod)
                If Me.ReportSetting.MethodMap.ContainsKey(key) Then
                    Me.ReportSetting.MethodMap(key) = method
                Else
                    Me.ReportSetting.MethodMap.Add(key, method)
                End If
                ' Context is taken from the loaded method, but an explicit context entry further
                ' down overrides it.
                help.Context = method.GetAvaliableContext()
                Me.StartupLog.Messages.Add("メソッドクラス: " & classType & "をロードしました")
            Catch ex As Exception
                Me.StartupLog.Errors.Add("メソッドクラス: " & classType & "のロードに失敗しました" & vbCrLf & ex.Message)
            End Try
        End If
        ' Ensures every extension key resolves to a method. Without a working class, the key gets
        ' DummyMethod, which evaluates to Nothing.
        If Not Me.ReportSetting.MethodMap.ContainsKey(key) Then
            Me.ReportSetting.MethodMap.Add(key, Me._DummyMethod)
        End If

        ' "any" maps to 0, while "content" and "page" map to their enum members. Any other value
        ' logs an error and leaves the context as it was.
        If desc.ContainsKey("context") Then
            Dim errFlag As Boolean = False
            If TypeOf desc("context") Is String Then
                Select Case desc("context")
                    Case "any"
                        help.Context = 0
                    Case "content"
                        help.Context = jp.co.teltarix.report.Report.EEvalContext.CONTENT
                    Case "page"
                        help.Context = jp.co.teltarix.report.Report.EEvalContext.PAGE
                    Case Else
                        errFlag = True
                End Select
            Else
                errFlag = True
            End If
            If errFlag Then
                Me.StartupLog.Errors.Add(src & ": method[" & i & "].contextにはany,content,pageのいずれかの文字列を指定してください")
            End If
        End If

        If desc.ContainsKey("help") Then
            ' A string or null help replaces all existing details with one detail that has no
            ' parameter.
            If desc("help") Is Nothing Or TypeOf desc("help") Is String Then
                help.ClearDetails()
                help.AddDetail(New EditContext.MethodHelpDetail(Nothing, desc("help")))
            ElseIf TypeOf desc("help") Is ArrayList Then
                ' A list clears the existing details first. Entries rejected below therefore leave
                ' the method with fewer details, possibly none.
                help.ClearDetails()
                For j As Integer = 0 To DirectCast(desc("help"), ArrayList).Count - 1
                    If Not TypeOf DirectCast(desc("help"), ArrayList)(j) Is Hashtable Then
                        Me.StartupLog.Errors.Add(src & ": method[" & i & "].help[" & j & "]にはハッシュを指定してください")
                    Else
                        Dim config As Hashtable = DirectCast(DirectCast(desc("help"), ArrayList)(j), Hashtable)
                        ' param is optional but must be a string when present. help may be absent
                        ' or null.
                        If config.ContainsKey("param") AndAlso Not TypeOf config("param") Is String Then
                            Me.StartupLog.Errors.Add(src & ": method[" & i & "].help[" & j & "].paramには文字列を指定してください")
                        ElseIf config("help") IsNot Nothing AndAlso Not TypeOf config("help") Is String Then
                            Me.StartupLog.Errors.Add(src & ": method[" & i & "].help[" & j & "].helpには文字列を指定してください")
                        Else
                            help.AddDetail(New EditContext.MethodHelpDetail(config("param"), config("help")))
                        End If
                    End If
                Next
            Else
                Me.StartupLog.Errors.Add(src & ": method[" & i & "].helpには文字列またはリストを指定してください")
            End If
        End If

        ' A boolean field_accessor adds the key to FieldAccessors if it is absent, or removes it
        ' if present. This lets an extension turn the flag off for a built-in method.
        If desc.ContainsKey("field_accessor") Then
            If Not TypeOf desc("field_accessor") Is Boolean Then
                Me.StartupLog.Errors.Add(src & ": method[" & i & "].field_accessorにはブール値を指定してください")
            Else
                If desc("field_accessor") Then
                    If Me.FieldAccessors.Contains(key) = False Then
                        Me.FieldAccessors.Add(key)
                    End If
                Else
                    If Me.FieldAccessors.Contains(key) Then
                        Me.FieldAccessors.Remove(key)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' オペレータを読み込み
    ''' </summary>
    Private Sub _LoadExtension_Operator(ByVal descs As List(Of Hashtable))
        '--- オペレータ一覧
        If Me.OperatorHelpSet Is Nothing Then
            ' Built-in operator help loads only while the set is still Nothing. The field starts
            ' as Nothing and only the constructor path calls this method, so the help loads once.
            Me.OperatorHelpSet = New EditContext.OperatorHelpSet()
            Dim help As ArrayList = MJson.MakeArray(New StringReader(My.Resources.help_operator))
            For Each desc As Hashtable In help
                Me.OperatorHelpSet.Put(New EditContext.OperatorHelp(desc("key"), desc("help")))
            Next
        End If
        '--- オペレータ拡張
        Dim loadedKeys As New Dictionary(Of String, Boolean)
        ' Operator entries get the same validation as method entries, and each key may appear only
        ' once across all files.
        For Each desc As Hashtable In descs
            If desc.ContainsKey("operator") Then
                If Not TypeOf desc("operator") Is ArrayList Then
                    Me.StartupLog.Errors.Add(desc("__src") & ": operatorにはリストを指定してください")
                Else
                    Dim ops As ArrayList = DirectCast(desc("operator"), ArrayList)
                    For i As Integer = 0 To ops.Count - 1
                        If Not TypeOf ops(i) Is Hashtable Then
                            Me.StartupLog.Errors.Add(desc("__src") & ": operator[" & i & "]にはハッシュを指定してください")
                        Else
                            Dim config As Hashtable = DirectCast(ops(i), Hashtable)
                            If Not config.ContainsKey("key") Then
                                Me.StartupLog.Errors.Add(desc("__src") & ": operator[" & i & "]にはkey要素が必要です")
                            Else
                                If Not TypeOf config("key") Is String Then
                                    Me.StartupLog.Errors.Add(desc("__src") & ": operator[" & i & "].keyには文字列を指定してください")
                                Else
                                    If loadedKeys.ContainsKey(config("key")) Then
                                        Me.StartupLog.Errors.Add(desc("__src") & ": Operator[" & i & "] (key=" & config("key") & ") は重複しているため、反映されませんでした")
                                    Else
                                        Me._LoadOperatorKeys_Aux(config, desc("__src"), i)
                                        Me.StartupLog.Messages.Add("カスタムオペレータ: " & config("key") & "を追加しました")
                                        loadedKeys.Add(config("key"), True)
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Registers one operator. Its help record is found or created with empty help, and its class,
    ''' if named, is loaded into ReportSetting.OperatorMap. DummyOperator fills in when nothing
    ''' loads, so every listed key resolves.
    ''' </summary>
    Private Sub _LoadOperatorKeys_Aux(ByVal desc As Hashtable, ByVal src As String, ByVal i As Integer)
        Dim key As String = desc("key")
        Dim help As EditContext.OperatorHelp
        If Me.OperatorHelpSet.Map.ContainsKey(key) Then
            help = Me.OperatorHelpSet.Map(key)
        Else
            help = New EditContext.OperatorHelp(key, Nothing)
            Me.OperatorHelpSet.Put(help)
        End If

        If desc.ContainsKey("class") AndAlso TypeOf desc("class") Is String Then
            Dim classType As String = desc("class")
            Try
                Dim op As jp.co.teltarix.report.[operator].IOperator = DirectCast( _
                    Activator.CreateInstance(Me._FindType(classType)), jp.co.teltarix.report.[operator].IOperator)
                If Me.ReportSetting.OperatorMap.ContainsKey(key) Then
                    Me.ReportSetting.OperatorMap(key) = op
                Else
                    Me.ReportSetting.OperatorMap.Add(key, op)
                End If
                Me.StartupLog.Messages.Add("オペレータクラス: " & classType & "をロードしました")
            Catch ex As Exception
                Me.StartupLog.Errors.Add("オペレータクラス: " & classType & "のロードに失敗しました" & vbCrLf & ex.Message)
            End Try
        End If
        If Not Me.ReportSetting.OperatorMap.ContainsKey(key) Then
            Me.ReportSetting.OperatorMap.Add(key, Me._DummyOperator)
        End If

        ' Only a string or null help is accepted, and it replaces the previous help text.
        If desc.ContainsKey("help") Then
            If desc("help") Is Nothing Or TypeOf desc("help") Is String Then
                help.Help = desc("help")
            Else
                Me.StartupLog.Errors.Add(src & ": operator[" & i & "].helpには文字列を指定してください")
            End If
        End If
    End Sub

    ''' <summary>
    ''' フォントを読み込み
    ''' </summary>
    ''' <param name="descs">拡張記述</param>
    Private Sub _LoadExtension_Font(ByVal descs As List(Of Hashtable))
        ' Starts from the built-in font name list, and extension keys are appended after it.
        Me.FontNames = DesignerUtil.GetInitialFontNames
        ' Font keys are checked for duplicates across all files. A key already in FontMap is not
        ' treated as a duplicate; its font name is simply replaced.
        Dim defined As New Dictionary(Of String, Boolean)
        For Each desc As Hashtable In descs
            If desc.ContainsKey("font") Then
                If Not TypeOf desc("font") Is ArrayList Then
                    Me.StartupLog.Errors.Add(desc("__src") & ": fontにはリストを指定してください")
                Else
                    Dim fonts As ArrayList = DirectCast(desc("font"), ArrayList)
                    For i As Integer = 0 To fonts.Count - 1
                        If Not TypeOf fonts(i) Is Hashtable Then
                            Me.StartupLog.Errors.Add(desc("__src") & ": font[" & i & "]にはハッシュを指定してください")
                        Else
                            Dim config As Hashtable = DirectCast(fonts(i), Hashtable)
                            If Not config.ContainsKey("key") Then
                                Me.StartupLog.Errors.Add(desc("__src") & ": font[" & i & "]にはkey要素が必要です")
                            Else
                                If Not TypeOf config("key") Is String Then
                                    Me.StartupLog.Errors.Add(desc("__src") & ": font[" & i & "].keyには文字列を指定してください")
                                Else
                                    If defined.ContainsKey(config("key")) Then
                                        Me.StartupLog.Errors.Add(desc("__src") & ": font[" & i & "] (key=" & config("key") & ") は重複しているため、反映されませんでした")
                                    Else
                                        Me._LoadFontKeys_Aux(config, desc("__src"), i)
                                        Me.StartupLog.Messages.Add("カスタムフォント: " & config("key") & "を追加しました")
                                        defined.Add(config("key"), True)
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Maps a font key to a font name in RendererSetting.FontMap. When font_name is missing or not
    ''' a string, the key maps to RendererSetting.DefaultFont and is still registered despite the
    ''' logged error.
    ''' </summary>
    Private Sub _LoadFontKeys_Aux(ByVal desc As Hashtable, ByRef src As String, ByVal i As Integer)
        Dim key As String = desc("key")

        Dim fontName As String = Me.RendererSetting.DefaultFont
        If desc.ContainsKey("font_name") Then
            If Not TypeOf desc("font_name") Is String Then
                Me.StartupLog.Errors.Add(src & ": font[" & i & "].font_nameには文字列を指定してください")
            Else
                fontName = desc("font_name")
            End If
        End If
        If Me.RendererSetting.FontMap.ContainsKey(key) Then
            Me.RendererSetting.FontMap(key) = fontName
        Else
            Me.RendererSetting.FontMap.Add(key, fontName)
        End If
        ' The designer lists the key, not the underlying font name, and adds it only once.
        If Not Me.FontNames.Contains(key) Then
            Me.FontNames.Add(key)
        End If
    End Sub

    ''' <summary>
    ''' Checks the optional property fields by type: key, ja and type must be strings, values must
    ''' be a list of strings, and ime must be a boolean. It stops at the first failure, logs one
    ''' error, and returns False so the caller skips the property. Whether key is present at all is
    ''' checked by the caller.
    ''' </summary>
    Private Function _IsPropValid(ByVal caption As String, ByVal prop As Hashtable) As Boolean
        If prop.ContainsKey("key") AndAlso Not TypeOf prop("key") Is String Then
            Me.StartupLog.Errors.Add(caption & ".keyには文字列を指定してください")
            Return False
        End If
        If prop.ContainsKey("ja") AndAlso Not TypeOf prop("ja") Is String Then
            Me.StartupLog.Errors.Add(caption & ".jaには文字列を指定してください")
            Return False
        End If
        If prop.ContainsKey("type") AndAlso Not TypeOf prop("type") Is String Then
            Me.StartupLog.Errors.Add(caption & ".typeには文字列を指定してください")
            Return False
        End If
        If prop.ContainsKey("values") Then
            If Not TypeOf prop("values") Is ArrayList Then
                Me.StartupLog.Errors.Add(caption & ".valuesにはリストを指定してください")
                Return False
            End If
            For Each value As Object In prop("values")
                If Not TypeOf value Is String Then
                    Me.StartupLog.Errors.Add(caption & ".valuesの要素には文字列を指定してください")
                    Return False
                End If
            Next
        End If
        If prop.ContainsKey("ime") AndAlso Not TypeOf prop("ime") Is Boolean Then
            Me.StartupLog.Errors.Add(caption & ".imeにはブール値を指定してください")
            Return False
        End If
        Return True
    End Function

#Region "レポート-----------------------------------------------"
    ''' <summary>
    ''' Consults only the merged type list, so an unknown type gives False. Passing Nothing makes
    ''' Hashtable.ContainsKey throw; GetElementType guards against that case.
    ''' </summary>
    Public Function IsKnownType(ByVal type As String) As Boolean
        Return Me._ElementTypeMap.ContainsKey(type)
    End Function

    ''' <summary>
    ''' A known type returns the stored description itself rather than a copy, so changes to it
    ''' affect the registry. Unknown or Nothing types get whatever DesignerUtil.GetDummyType builds
    ''' for that name.
    ''' </summary>
    Public Function GetElementType(ByVal type As String) As Hashtable
        If type IsNot Nothing AndAlso Me._ElementTypeMap.ContainsKey(type) Then
            Return DirectCast(Me._ElementTypeMap(type), Hashtable)
        End If
        Return DesignerUtil.GetDummyType(type)
    End Function

    ''' <summary>
    ''' Asks each assembly, in Assemblies order and without throwing on a miss, for the full type
    ''' name, and the first match wins. When none has it, every caller catches the thrown exception
    ''' and logs it with the class name.
    ''' </summary>
    Private Function _FindType(ByVal typeName As String) As Type
        For Each asm As Assembly In Me.Assemblies
            Dim t As Type = asm.GetType(typeName, False)
            If t IsNot Nothing Then
                Return t
            End If
        Next
        Throw New Exception(typeName & "が見つかりませんでした")
    End Function

    ''' <summary>
    ''' 設定記述をセット
    ''' </summary>
    ''' <param name="desc">Hashオブジェクト</param>
    Private Sub _SetSettingDesc(ByVal desc As Hashtable)
        ' A missing settings table leaves every default in place and starts an empty table for
        ' UpdateSettingDesc to fill.
        If desc IsNot Nothing Then
            ' The caller's Hashtable is kept as it is. UpdateSettingDesc later writes into that
            ' same object, and keys this class does not read survive for saving.
            Me.SettingDesc = desc
            With Me.SettingDesc
                ' Saved histories are adopted by reference, while connection-string lists are
                ' decrypted into new lists.
                If .ContainsKey("recentfiles") Then Me.RecentFiles = DirectCast(.Item("recentfiles"), ArrayList)
                If .ContainsKey("recentreportfiles") Then Me.RecentReportFiles = DirectCast(.Item("recentreportfiles"), ArrayList)
                If .ContainsKey("recentconstrings_oracle") Then Me.RecentConStringsOracle = Me._DecryptConStrings(DirectCast(desc.Item("recentconstrings_oracle"), ArrayList))
                If .ContainsKey("recentconstrings_mysql") Then Me.RecentConStringsMySql = Me._DecryptConStrings(DirectCast(desc.Item("recentconstrings_mysql"), ArrayList))
                If .ContainsKey("recentconstrings_postgres") Then Me.RecentConStringsPostgres = Me._DecryptConStrings(DirectCast(desc.Item("recentconstrings_postgres"), ArrayList))
                If .ContainsKey("recentconstrings_sqlserver") Then Me.RecentConStringsSqlServer = Me._DecryptConStrings(DirectCast(desc.Item("recentconstrings_sqlserver"), ArrayList))
                If .ContainsKey("recentconstrings_odbc") Then Me.RecentConStringsOdbc = Me._DecryptConStrings(DirectCast(desc.Item("recentconstrings_odbc"), ArrayList))
                If .ContainsKey("recentconstrings_ole") Then Me.RecentConStringsOle = Me._DecryptConStrings(DirectCast(desc.Item("recentconstrings_ole"), ArrayList))
                If .ContainsKey("recentqueries") Then Me.RecentQueries = DirectCast(.Item("recentqueries"), ArrayList)
                If .ContainsKey("reportrunner_directory") Then Me.ReportRunnerDirectory = .Item("reportrunner_directory")
                If .ContainsKey("report_directory") Then Me.ReportDirectory = .Item("report_directory")
                If .ContainsKey("tour_directory") Then Me.TourDirectory = .Item("tour_directory")
                If .ContainsKey("import_directory") Then Me.ImportDirectory = .Item("import_directory")
                If .ContainsKey("datafile_directory") Then Me.DataFileDirectory = .Item("datafile_directory")
                If .ContainsKey("export_directory") Then Me.ExportDirectory = .Item("export_directory")
                If .ContainsKey("previewdata_directory") Then Me.PreviewDataDirectory = .Item("previewdata_directory")
                If .ContainsKey("sql_directory") Then Me.SqlDirectory = .Item("sql_directory")
                If .ContainsKey("background_directory") Then Me.BackgroundDirectory = .Item("background_directory")
                If .ContainsKey("image_directory") Then Me.ImageDirectory = .Item("image_directory")
                If .ContainsKey("enquete") Then Me.Enquete = .Item("enquete")

                ' Saved values are converted by late binding to each field's type; for example, a
                ' stored number becomes a Single for the margins.
                If .ContainsKey("scale_unit") Then Me.DesignerSetting.ScaleUnit = .Item("scale_unit")
                If .ContainsKey("margin_top") Then Me.DesignerSetting.MarginTop = .Item("margin_top")
                If .ContainsKey("margin_bottom") Then Me.DesignerSetting.MarginBottom = .Item("margin_bottom")
                If .ContainsKey("margin_left") Then Me.DesignerSetting.MarginLeft = .Item("margin_left")
                If .ContainsKey("margin_right") Then Me.DesignerSetting.MarginRight = .Item("margin_right")
                If .ContainsKey("translate") Then Me.DesignerSetting.Translate = .Item("translate")
                If .ContainsKey("ime") Then Me.DesignerSetting.ImeControl = .Item("ime")
                If .ContainsKey("ignore_unknownfield") Then Me.DesignerSetting.IgnoreUnknownField = .Item("ignore_unknownfield")
                If .ContainsKey("previewdata_autosave") Then Me.DesignerSetting.PreviewDataAutoSave = .Item("previewdata_autosave")
                If .ContainsKey("previewdata_confirm") Then Me.DesignerSetting.PreviewDataConfirm = .Item("previewdata_confirm")
                If .ContainsKey("skip_versioncheck") Then Me.DesignerSetting.SkipVersionCheck = .Item("skip_versioncheck")
                If .ContainsKey("skip_startuplog") Then Me.DesignerSetting.SkipStartupLog = .Item("skip_startuplog")
                If .ContainsKey("skip_wizard") Then Me.DesignerSetting.SkipWizard = .Item("skip_wizard")
                If .ContainsKey("pdf_heiseifont") Then Me.DesignerSetting.PdfHeiseiFont = .Item("pdf_heiseifont")
                If .ContainsKey("previewnoopen_on_dataload") Then Me.DesignerSetting.PreviewNoOpenOnDataLoad = .Item("previewnoopen_on_dataload")
                ' These flags are set on Report.Compatibility rather than on this instance, so
                ' loading settings changes rendering wherever those flags are read.
                If .ContainsKey("cp_4_6_fontbold") Then jp.co.teltarix.report.Report.Compatibility._4_6_PdfFontBold = .Item("cp_4_6_fontbold")
                If .ContainsKey("cp_4_13_2_averagezero") Then jp.co.teltarix.report.Report.Compatibility._4_13_2_AverageZero = .Item("cp_4_13_2_averagezero")
                If .ContainsKey("cp_4_32_blanksubgroup") Then jp.co.teltarix.report.Report.Compatibility._4_32_BlankSubGroup = .Item("cp_4_32_blanksubgroup")
                If .ContainsKey("cp_4_34_gditextnotmeasuretrailingspaces") Then jp.co.teltarix.report.Report.Compatibility._4_34_GdiTextNotMeasureTrailingSpaces = .Item("cp_4_34_gditextnotmeasuretrailingspaces")
                If .ContainsKey("cp_4_34_pdfwrapnorule") Then jp.co.teltarix.report.Report.Compatibility._4_34_PdfWrapNoRule = .Item("cp_4_34_pdfwrapnorule")
                If .ContainsKey("cp_4_37_everypagealldata") Then jp.co.teltarix.report.Report.Compatibility._4_37_EveryPageAllData = .Item("cp_4_37_everypagealldata")
                If .ContainsKey("cp_4_37_wrappedtextnotrim") Then jp.co.teltarix.report.Report.Compatibility._4_37_WrappedTextNoTrim = .Item("cp_4_37_wrappedtextnotrim")
                If .ContainsKey("cp_4_37_imagepixelscale") Then jp.co.teltarix.report.Report.Compatibility._4_37_ImagePixelScale = .Item("cp_4_37_imagepixelscale")
                If .ContainsKey("cp_4_37_typeset") Then jp.co.teltarix.report.Report.Compatibility._4_37_Typeset = .Item("cp_4_37_typeset")
            End With
        Else
            Me.SettingDesc = New Hashtable
        End If
    End Sub

    ''' <summary>
    ''' 設定記述情報を更新
    ''' </summary>
    Public Sub UpdateSettingDesc()
        ' Writes the current state back under the same keys _SetSettingDesc reads, so a save and
        ' reload restores the same values. Call it before saving, because the AddTo methods
        ' replace the history lists and SettingDesc otherwise keeps the old ones.
        Me.SettingDesc("recentfiles") = Me.RecentFiles
        Me.SettingDesc("recentreportfiles") = Me.RecentReportFiles
        Me.SettingDesc("recentconstrings_oracle") = Me._EncryptConStrings(Me.RecentConStringsOracle)
        Me.SettingDesc("recentconstrings_mysql") = Me._EncryptConStrings(Me.RecentConStringsMySql)
        Me.SettingDesc("recentconstrings_postgres") = Me._EncryptConStrings(Me.RecentConStringsPostgres)
        Me.SettingDesc("recentconstrings_sqlserver") = Me._EncryptConStrings(Me.RecentConStringsSqlServer)
        Me.SettingDesc("recentconstrings_odbc") = Me._EncryptConStrings(Me.RecentConStringsOdbc)
        Me.SettingDesc("recentconstrings_ole") = Me._EncryptConStrings(Me.RecentConStringsOle)
        Me.SettingDesc("recentqueries") = Me.RecentQueries
        Me.SettingDesc("reportrunner_directory") = Me.ReportRunnerDirectory
        Me.SettingDesc("report_directory") = Me.ReportDirectory
        Me.SettingDesc("tour_directory") = Me.TourDirectory
        Me.SettingDesc("import_directory") = Me.ImportDirectory
        Me.SettingDesc("datafile_directory") = Me.DataFileDirectory
        Me.SettingDesc("export_directory") = Me.ExportDirectory
        Me.SettingDesc("previewdata_directory") = Me.PreviewDataDirectory
        Me.SettingDesc("sql_directory") = Me.SqlDirectory
        Me.SettingDesc("background_directory") = Me.BackgroundDirectory
        Me.SettingDesc("image_directory") = Me.ImageDirectory
        Me.SettingDesc("enquete") = Me.Enquete
        Me.SettingDesc("scale_unit") = Me.DesignerSetting.ScaleUnit
        Me.SettingDesc("margin_top") = Me.DesignerSetting.MarginTop
        Me.SettingDesc("margin_bottom") = Me.DesignerSetting.MarginBottom
        Me.SettingDesc("margin_left") = Me.DesignerSetting.MarginLeft
        Me.SettingDesc("margin_right") = Me.DesignerSetting.MarginRight
        Me.SettingDesc("translate") = Me.DesignerSetting.Translate
        Me.SettingDesc("ime") = Me.DesignerSetting.ImeControl
        Me.SettingDesc("previewdata_autosave") = Me.DesignerSetting.PreviewDataAutoSave
        Me.SettingDesc("ignore_unknownfield") = Me.DesignerSetting.IgnoreUnknownField
        Me.SettingDesc("previewdata_confirm") = Me.DesignerSetting.PreviewDataConfirm
        Me.SettingDesc("skip_versioncheck") = Me.DesignerSetting.SkipVersionCheck
        Me.SettingDesc("skip_startuplog") = Me.DesignerSetting.SkipStartupLog
        Me.SettingDesc("skip_wizard") = Me.DesignerSetting.SkipWizard
        Me.SettingDesc("pdf_heiseifont") = Me.DesignerSetting.PdfHeiseiFont
        Me.SettingDesc("previewnoopen_on_dataload") = Me.DesignerSetting.PreviewNoOpenOnDataLoad
        Me.SettingDesc("cp_4_6_fontbold") = jp.co.teltarix.report.Report.Compatibility._4_6_PdfFontBold
        Me.SettingDesc("cp_4_13_2_averagezero") = jp.co.teltarix.report.Report.Compatibility._4_13_2_AverageZero
        Me.SettingDesc("cp_4_32_blanksubgroup") = jp.co.teltarix.report.Report.Compatibility._4_32_BlankSubGroup
        Me.SettingDesc("cp_4_34_gditextnotmeasuretrailingspaces") = jp.co.teltarix.report.Report.Compatibility._4_34_GdiTextNotMeasureTrailingSpaces
        Me.SettingDesc("cp_4_34_pdfwrapnorule") = jp.co.teltarix.report.Report.Compatibility._4_34_PdfWrapNoRule
        Me.SettingDesc("cp_4_37_everypagealldata") = jp.co.teltarix.report.Report.Compatibility._4_37_EveryPageAllData
        Me.SettingDesc("cp_4_37_wrappedtextnotrim") = jp.co.teltarix.report.Report.Compatibility._4_37_WrappedTextNoTrim
        Me.SettingDesc("cp_4_37_imagepixelscale") = jp.co.teltarix.report.Report.Compatibility._4_37_ImagePixelScale
        Me.SettingDesc("cp_4_37_typeset") = jp.co.teltarix.report.Report.Compatibility._4_37_Typeset
    End Sub

    ''' <summary>
    ''' Encrypts each string with CryptUtil into a new list and leaves the in-memory list unchanged.
    ''' Every element must be a String for the For Each conversion.
    ''' </summary>
    Private Function _EncryptConStrings(ByVal conStrings As ArrayList) As ArrayList
        Dim tokens As New ArrayList
        For Each conString As String In conStrings
            tokens.Add(CryptUtil.EncryptConString(conString))
        Next
        Return tokens
    End Function

    ''' <summary>
    ''' The reverse of _EncryptConStrings, applied when settings are read so the histories hold
    ''' plain text in memory.
    ''' </summary>
    Private Function _DecryptConStrings(ByVal tokens As ArrayList) As ArrayList
        Dim conStrings As New ArrayList
        For Each token As String In tokens
            conStrings.Add(CryptUtil.DecryptConString(token))
        Next
        Return conStrings
    End Function

#End Region

#Region "半角英語固定幅フォント---------------------------------"
    ''' <summary>
    ''' Measures the default font and every FontMap entry, keeping only those judged fixed-pitch,
    ''' for reports to receive as monospaced_fonts.
    ''' </summary>
    Private Sub _CreateMonospacedFontDesc()
        Me.MonospacedFontDesc = New ArrayList()
        ' The 1x1 bitmap exists only to provide a Graphics for measuring. Point page units make
        ' every width and height come out in points.
        Using g As Graphics = Graphics.FromImage(New Bitmap(1, 1))
            g.PageUnit = GraphicsUnit.Point

            Using Nothing
                ' The default font's record gets no name entry, unlike FontMap records, which are
                ' named by their font key.
                Dim fontDesc As Hashtable = Me._CreateMonospacedFontRecordDesc(Me.RendererSetting.DefaultFont, g)
                If fontDesc IsNot Nothing Then
                    MonospacedFontDesc.Add(fontDesc)
                End If
            End Using
            ' FontMap keys include those added by extension fonts, because this runs after
            ' _LoadExtension.
            For Each k As String In Me.RendererSetting.FontMap.Keys
                Dim fontDesc As Hashtable = Me._CreateMonospacedFontRecordDesc(Me.RendererSetting.FontMap(k), g)
                If fontDesc IsNot Nothing Then
                    fontDesc("name") = k
                    MonospacedFontDesc.Add(fontDesc)
                End If
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Fonts are created at size 1, so the recorded metrics are those of a one-point font. A font
    ''' in which "i" and "W" measure differently is treated as proportional and yields Nothing, so
    ''' it is left out.
    ''' </summary>
    Private Function _CreateMonospacedFontRecordDesc(ByVal fontName As String, ByVal g As Graphics) As Hashtable
        Dim regular As New Font(fontName, 1)
        Dim bold As New Font(fontName, 1, FontStyle.Bold)
        If g.MeasureString("i", regular).Width <> g.MeasureString("W", regular).Width Then
            Return Nothing
        End If
        Return New Hashtable() From {
            {"regular", Me._CreateMonospacedFontDetailDesc(regular, g)},
            {"bold", Me._CreateMonospacedFontDetailDesc(bold, g)}
        }
    End Function

    Private Function _CreateMonospacedFontDetailDesc(ByVal font As Font, ByVal g As Graphics) As Hashtable
        ' Each metric is the difference of two measurements, which cancels the padding
        ' MeasureString adds to every string. half_width is width("AA") minus width("A"),
        ' full_width does the same with the full-width A, and row_height is the height of two
        ' lines minus one. The widths go through RoundUp2 and the height through RoundDown, each
        ' with -3.
        Return New Hashtable() From {
            {"half_width", ReportUtil.RoundUp2(g.MeasureString("AA", font).Width - g.MeasureString("A", font).Width, -3)},
            {"full_width", ReportUtil.RoundUp2(g.MeasureString("ＡＡ", font).Width - g.MeasureString("Ａ", font).Width, -3)},
            {"row_height", ReportUtil.RoundDown(g.MeasureString("A" & vbCrLf & "A", font).Height - g.MeasureString("A", font).Height, -3)}
        }
    End Function

#End Region

#Region "その他-------------------------------------------------"
    ''' <summary>
    ''' キャプションを返す
    ''' </summary>
    ''' <param name="caption">キャプション</param>
    ''' <param name="jaCaption">日本語キャプション</param>
    ''' <returns>キャプション</returns>
    Public Function GetCaption(ByVal caption As String, ByVal jaCaption As String) As String
        ' With Translate on and a non-null Japanese caption, the Japanese text is returned.
        ' Otherwise the given caption is returned, including whenever Translate is off.
        If Me.DesignerSetting.Translate AndAlso jaCaption IsNot Nothing Then
            Return jaCaption
        End If
        Return caption
    End Function
#End Region

#Region "レポート-----------------------------------------------"
    ''' <summary>
    ''' デフォルトレポートをロード
    ''' </summary>
    Public Sub NewReport()
        ' Builds a blank report description from DesignerSetting and loads it through Load.
        Me.Load(DesignerUtil.GetInitialReportDesc(Me.DesignerSetting))
    End Sub

    ''' <summary>
    ''' レポートをロード
    ''' </summary>
    ''' <param name="desc">Hashオブジェクト</param>
    Public Sub Load(ByVal desc As Hashtable)
        ' desc is modified in place: trial elements are removed first and monospaced_fonts is
        ' added, both before the design is built.
        DesignerUtil.RemoveTrialElement(desc)
        desc("monospaced_fonts") = Me.MonospacedFontDesc
        ' The design is built with this ReportSetting, so the extension formatters, methods,
        ' operators and preprocessors apply to it.
        Me.ReportDesign = New ReportDesign(desc, Me.ReportSetting)

        ' The map is emptied first, so CreateAlternativeContentMap finds no earlier choices and
        ' every group marked alternative_content starts at its first content.
        Me.AlternativeContentMap = New Dictionary(Of GroupDesign, ContentDesign)()
        Me.CreateAlternativeContentMap()
    End Sub

    ''' <summary>
    ''' Passing Nothing clears the path but leaves ReportRunnerDirectory and the file history
    ''' untouched.
    ''' </summary>
    Public Sub SetReportRunnerFilePath(ByVal path As String)
        Me.ReportRunnerFilePath = path
        If path IsNot Nothing Then
            Me.ReportRunnerDirectory = IO.Path.GetDirectoryName(Me.ReportRunnerFilePath)
            Me.AddToRecentFiles(path)
        End If
    End Sub


    ''' <summary>
    ''' Moves path to the front: a new list starts with path, then takes the old entries in order,
    ''' skipping any equal to path, until RECENT_ENTRY_MAX is reached. Example: old [b, a, c] with
    ''' path a gives [a, b, c]; with 20 distinct old entries and a new path, the last old entry is
    ''' dropped.
    ''' </summary>
    Public Sub AddToRecentFiles(ByVal path As String)
        Dim old As ArrayList = Me.RecentFiles
        Me.RecentFiles = New ArrayList
        Me.RecentFiles.Add(path)
        Dim i As Integer = 0
        While i < old.Count AndAlso Me.RecentFiles.Count < RECENT_ENTRY_MAX
            If Not old(i).Equals(path) Then
                Me.RecentFiles.Add(old(i))
            End If
            i += 1
        End While
    End Sub

    ''' <summary>
    ''' Applies the AddToRecentFiles move-to-front rule to the Oracle history, capped at
    ''' RECENT_ENTRY_MAX. Strings are compared exactly, so two strings differing only in spacing are
    ''' both kept.
    ''' </summary>
    Sub AddToRecentConStringOracle(ByVal conString As String)
        Dim old As ArrayList = Me.RecentConStringsOracle
        Me.RecentConStringsOracle = New ArrayList
        Me.RecentConStringsOracle.Add(conString)
        Dim i As Integer = 0
        While i < old.Count AndAlso Me.RecentConStringsOracle.Count < RECENT_ENTRY_MAX
            If Not old(i).Equals(conString) Then
                Me.RecentConStringsOracle.Add(old(i))
            End If
            i += 1
        End While
    End Sub

    ''' <summary>
    ''' Applies the same move-to-front rule and cap to the MySQL history.
    ''' </summary>
    Sub AddToRecentConStringMySql(ByVal conString As String)
        Dim old As ArrayList = Me.RecentConStringsMySql
        Me.RecentConStringsMySql = New ArrayList
        Me.RecentConStringsMySql.Add(conString)
        Dim i As Integer = 0
        While i < old.Count AndAlso Me.RecentConStringsMySql.Count < RECENT_ENTRY_MAX
            If Not old(i).Equals(conString) Then
                Me.RecentConStringsMySql.Add(old(i))
            End If
            i += 1
        End While
    End Sub

    ''' <summary>
    ''' Applies the same move-to-front rule and cap to the PostgreSQL history.
    ''' </summary>
    Sub AddToRecentConStringPostgres(ByVal conString As String)
        Dim old As ArrayList = Me.RecentConStringsPostgres
        Me.RecentConStringsPostgres = New ArrayList
        Me.RecentConStringsPostgres.Add(conString)
        Dim i As Integer = 0
        While i < old.Count AndAlso Me.RecentConStringsPostgres.Count < RECENT_ENTRY_MAX
            If Not old(i).Equals(conString) Then
                Me.RecentConStringsPostgres.Add(old(i))
            End If
            i += 1
        End While
    End Sub

    ''' <summary>
    ''' Applies the same move-to-front rule and cap to the SQL Server history.
    ''' </summary>
    Sub AddToRecentConStringSqlServer(ByVal conString As String)
        Dim old As ArrayList = Me.RecentConStringsSqlServer
        Me.RecentConStringsSqlServer = New ArrayList
        Me.RecentConStringsSqlServer.Add(conString)
        Dim i As Integer = 0
        While i < old.Count AndAlso Me.RecentConStringsSqlServer.Count < RECENT_ENTRY_MAX
            If Not old(i).Equals(conString) Then
                Me.RecentConStringsSqlServer.Add(old(i))
            End If
            i += 1
        End While
    End Sub

    ''' <summary>
    ''' Applies the same rule to the ODBC history; the parameter named path carries a connection
    ''' string.
    ''' </summary>
    Sub AddToRecentConStringOdbc(ByVal path As String)
        Dim old As ArrayList = Me.RecentConStringsOdbc
        Me.RecentConStringsOdbc = New ArrayList
        Me.RecentConStringsOdbc.Add(path)
        Dim i As Integer = 0
        While i < old.Count AndAlso Me.RecentConStringsOdbc.Count < RECENT_ENTRY_MAX
            If Not old(i).Equals(path) Then
                Me.RecentConStringsOdbc.Add(old(i))
            End If
            i += 1
        End While
    End Sub

    ''' <summary>
    ''' Applies the same rule to the OLE history; the parameter named path carries a connection
    ''' string.
    ''' </summary>
    Sub AddToRecentConStringOle(ByVal path As String)
        Dim old As ArrayList = Me.RecentConStringsOle
        Me.RecentConStringsOle = New ArrayList
        Me.RecentConStringsOle.Add(path)
        Dim i As Integer = 0
        While i < old.Count AndAlso Me.RecentConStringsOle.Count < RECENT_ENTRY_MAX
            If Not old(i).Equals(path) Then
                Me.RecentConStringsOle.Add(old(i))
            End If
            i += 1
        End While
    End Sub

    ''' <summary>
    ''' Uses the larger RECENT_QUERY_MAX, so up to 100 queries are kept. A repeated query moves to
    ''' the front instead of appearing twice.
    ''' </summary>
    Public Sub AddToRecentQuery(ByVal query As String)
        Dim old As ArrayList = Me.RecentQueries
        Me.RecentQueries = New ArrayList
        Me.RecentQueries.Add(query)
        Dim i As Integer = 0
        While i < old.Count AndAlso Me.RecentQueries.Count < RECENT_QUERY_MAX
            If Not old(i).Equals(query) Then
                Me.RecentQueries.Add(old(i))
            End If
            i += 1
        End While
    End Sub

    ''' <summary>
    ''' Rebuilds the map from the current ReportDesign while keeping earlier choices. A group
    ''' already mapped keeps its chosen content, a newly marked group starts at its first content,
    ''' and groups no longer marked drop out.
    ''' </summary>
    Public Sub CreateAlternativeContentMap()
        Dim old = Me.AlternativeContentMap
        Me.AlternativeContentMap = New Dictionary(Of GroupDesign, ContentDesign)()
        Me._CreateAlternativeContentMap_aux(Me.ReportDesign.GroupDesign, old)
    End Sub

    ''' <summary>
    ''' Walks the group tree depth-first through each content's nested group. A marked group with no
    ''' earlier choice reads ContentDesigns(0), so it needs at least one content.
    ''' </summary>
    Private Sub _CreateAlternativeContentMap_aux(ByVal groupDesign As GroupDesign, ByVal originalMap As Dictionary(Of GroupDesign, ContentDesign))
        If groupDesign.Desc("alternative_content") Then
            If originalMap.ContainsKey(groupDesign) Then
                Me.AlternativeContentMap.Add(groupDesign, originalMap(groupDesign))
            Else
                Me.AlternativeContentMap.Add(groupDesign, groupDesign.ContentDesigns(0))
            End If
        End If
        For Each con As ContentDesign In groupDesign.ContentDesigns
            If con.GroupDesign IsNot Nothing Then
                Me._CreateAlternativeContentMap_aux(con.GroupDesign, originalMap)
            End If
        Next
    End Sub
#End Region

#Region "ライセンス---------------------------------------------"
    ''' <summary>
    ''' Registers using the serial number already stored.
    ''' </summary>
    Public Function Regist(ByVal token As String) As ERegistResult
        Return Me.Regist(Me.SerialNo, token)
    End Function

    ''' <summary>
    ''' The token is decrypted with the serial into a year-and-month text. A length other than six,
    ''' a failed decryption, or a failed conversion all give INVALID.
    ''' </summary>
    Public Function Regist(ByVal serialNo As String, ByVal token As String) As ERegistResult
        Dim limit As DateTime
        Try
            Dim strLimit As String = CryptUtil.DecryptExpiryDate(serialNo, token)
            If strLimit.Length <> 6 Then
                Return ERegistResult.INVALID
            End If
            ' The first four characters give the year and the remaining two the month, with day 1.
            ' The strings convert to integers through late binding, and an out-of-range month
            ' throws into the Catch.
            limit = New DateTime(strLimit.Substring(0, 4), strLimit.Substring(4), 1)
        Catch ex As Exception
            Return ERegistResult.INVALID
        End Try


        ' A first registration stores both the serial and the limit. Later calls accept only a
        ' later limit month and keep the stored serial even if another one was passed; an equal or
        ' earlier month gives NOEFFECT.
        If Me.SerialNo Is Nothing Then
            Me.SerialNo = serialNo
            Me.LimitMonth = limit
        Else
            If Me.LimitMonth >= limit Then
                Return ERegistResult.NOEFFECT
            End If
            Me.LimitMonth = limit
        End If
        Return ERegistResult.VALID
    End Function

    ''' <summary>
    ''' The outcome of Regist: NOEFFECT for a readable token that does not extend the limit, VALID
    ''' when the limit was stored, INVALID when the token cannot be read.
    ''' </summary>
    Public Enum ERegistResult
        NOEFFECT
        VALID
        INVALID
    End Enum

    ''' <summary>
    ''' Writes the serial and the token as two UTF-8 lines to a license file in the application
    ''' path, overwriting any earlier file. It returns False on any failure instead of throwing.
    ''' </summary>
    Public Function SaveLicense(ByVal token As String)
        Try
            Using sw As New StreamWriter(CommonModule.AppPath() & "\license", False, Encoding.UTF8)
                sw.WriteLine(Me.SerialNo)
                sw.WriteLine(token)
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' No serial means trial. With a serial, an expired limit month means obsolete, and anything
    ''' else is valid.
    ''' </summary>
    Public Function Licensing() As ELicensing
        If Me.SerialNo Is Nothing Then
            Return ELicensing.TRIAL
        End If
        If Me._IsObsolete Then
            Return ELicensing.OBSOLETE
        End If
        Return ELicensing.VALID
    End Function

    Public Enum ELicensing
        TRIAL
        OBSOLETE
        VALID
    End Enum

    ''' <summary>
    ''' Compares the first day of the current month with LimitMonth, which is also a first day. The
    ''' license therefore stays valid through its whole limit month and becomes obsolete from the
    ''' following month.
    ''' </summary>
    Private Function _IsObsolete()
        Return DateTime.Compare(New DateTime(Now.Year, Now.Month, 1), Me.LimitMonth) > 0
    End Function
#End Region


    ''' <summary>
    ''' Placeholders shared by every type or key that lacks a working implementation. Although
    ''' declared here, they are initialized before the constructor body runs.
    ''' </summary>
    Private _DummyElementRenderer As New DummyElementRenderer()
    Private _DummyTextFormatter As New jp.co.teltarix.report.textformatter.DefaultTextFormatter
    Private _DummyMethod As New DummyMethod
    Private _DummyOperator As New DummyOperator

    ''' <summary>
    ''' Stands in for element types with no GDI renderer. It draws nothing in output; in the
    ''' designer it writes the type name in blue at the region's upper-left corner.
    ''' </summary>
    Private Class DummyElementRenderer
        Implements jp.co.teltarix.report.renderer.gdi.elementrenderer.IElementRenderer
        Public Sub New()
        End Sub
        Public Sub Render(env As jp.co.teltarix.report.renderer.gdi.RenderingEnv, reportDesign As ReportDesign, region As jp.co.teltarix.report.component.Region, design As ElementDesign, data As Object) Implements jp.co.teltarix.report.renderer.gdi.elementrenderer.IElementRenderer.Render
            If env.InDesigner Then
                ' Region corners may come in either order. After conversion to points, Min of
                ' left/right and of top/bottom picks the upper-left point.
                Dim draw As jp.co.teltarix.report.component.Region = region.ToPointScale(reportDesign)
                env.Graphics.DrawString(design.[Get]("type"), SystemFonts.DefaultFont, Brushes.RoyalBlue, Math.Min(draw.Left, draw.Right), Math.Min(draw.Top, draw.Bottom))
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Placeholder method: it always evaluates to Nothing and reports context 0, the value used for
    ''' "any".
    ''' </summary>
    Private Class DummyMethod
        Implements jp.co.teltarix.report.method.IMethod
        Public Sub New()
        End Sub
        Public Function Exec(evaluator As Evaluator, param As String, scope As String, unit As String) As Object Implements jp.co.teltarix.report.method.IMethod.Exec
            Return Nothing
        End Function
        Public Function GetAvaliableContext() As jp.co.teltarix.report.Report.EEvalContext Implements jp.co.teltarix.report.method.IMethod.GetAvaliableContext
            Return 0
        End Function
    End Class

    ''' <summary>
    ''' Placeholder operator: it ignores its operands and yields Nothing.
    ''' </summary>
    Private Class DummyOperator
        Implements jp.co.teltarix.report.[operator].IOperator

        Public Sub New()
        End Sub
        Public Function Exec(evaluator As Evaluator, params As List(Of IExpression)) As Object Implements jp.co.teltarix.report.[operator].IOperator.Exec
            Return Nothing
        End Function
    End Class
End Class
