' Hosts the report designer window: a design surface (UDesigner) with two rulers, a property
' table, a memo box and menus for files, clipboard, undo/redo and unit conversion. The constructor
' binds the form to a Runner and its Controller and restores layout and grid options from the
' controller's setting hashtable. On load, either the Wizard runs or the runner's stored report
' description is loaded. Menu actions mostly delegate to the Controller, and UpdateStatus,
' UpdateUndoMenu and UpdateEditMenu refresh enablement after edits and focus changes. On close the
' user may be asked to save, the layout is written back to the setting hashtable, and Runner.Step
' tells the caller what comes next: CANCEL by default, FETCH after Execute, SETUP after the data
' source menu.
Imports System.IO
Imports jp.co.teltarix.report
Imports jp.co.teltarix.report.component
Imports jp.co.teltarix.report.renderer

Public Class FmDesigner
    Inherits teltarix.common.UForm
    ''' <summary>
    ''' Supplies the report instance whose description is loaded and saved, the window title, and
    ''' the Step value that is set before the form closes.
    ''' </summary>
    Public Runner As Runner
    ''' <summary>
    ''' Taken from the runner in the constructor; it provides the environment (settings,
    ''' directories, report design), the undo buffer and the dialog and update blocks used by most
    ''' handlers.
    ''' </summary>
    Public Controller As Controller
    Private _activated_flag As Boolean = False

    ''' <summary>
    ''' Builds only the controls; Runner and Controller, which nearly every handler below reads, are
    ''' set only by the other constructor.
    ''' </summary>
    Public Sub New()
        ' この呼び出しは、Windows フォームデザイナで必要です。
        InitializeComponent()
    End Sub

    Public Sub New(runner As Runner)

        ' この呼び出しは、Windows フォームデザイナで必要です。
        InitializeComponent()
        Me.Runner = runner
        ' Step starts at CANCEL, so any close other than Execute or the data source menu reports
        ' cancellation, and _ModifiedConfirm asks about saving only while Step is still CANCEL.
        Me.Runner.Step = Runner.EStep.CANCEL
        Me.Controller = Me.Runner.Controller
        ' The controller receives a reference to this form before the rulers are attached and any
        ' settings or report are loaded.
        Me.Controller.SetDesigner(Me)
        Me.UVMeasure.Designer = Me.UDesigner
        Me.UHMeasure.Designer = Me.UDesigner

        ' Runs after InitializeComponent because it sets splitter distances and checkbox states on
        ' the controls it creates.
        _LoadSetting()
    End Sub

    ' 設定をロード
    Private Sub _LoadSetting()
        ' Every key is optional: a missing key keeps the control's own value, or for the splitters
        ' falls back to a fixed share of the container. Splitter positions are stored as
        ' fractions, so split1 = 0.6 on a 1000-pixel-wide container gives a distance of 600. CSng,
        ' CInt and CBool raise an exception if a stored value cannot be converted.
        Dim setting As Hashtable = Controller.Env.SettingDesc
        If setting.ContainsKey("prop_captionwidth") Then
            UPropertyTable.CaptionWidthRate = CSng(setting("prop_captionwidth"))
        End If
        If setting.ContainsKey("split1") Then
            ' split1 scales by width while split2 to split4 scale by height, matching the
            ' orientation of each container.
            SplitContainer1.SplitterDistance = CInt(setting("split1") * SplitContainer1.Size.Width)
        Else
            SplitContainer1.SplitterDistance = CInt(SplitContainer1.Width * 0.7)
        End If
        If setting.ContainsKey("split2") Then
            SplitContainer2.SplitterDistance = CInt(setting("split2") * SplitContainer2.Size.Height)
        Else
            SplitContainer2.SplitterDistance = CInt(SplitContainer2.Height * 0.3)
        End If
        If setting.ContainsKey("split3") Then
            SplitContainer3.SplitterDistance = CInt(setting("split3") * SplitContainer3.Size.Height)
        Else
            ' With no stored value the splitter is placed at the container's full height, so the
            ' second panel starts as small as the container allows.
            SplitContainer3.SplitterDistance = SplitContainer3.Height
        End If
        If setting.ContainsKey("split4") Then
            SplitContainer4.SplitterDistance = CInt(setting("split4") * SplitContainer4.Size.Height)
        Else
            SplitContainer4.SplitterDistance = CInt(SplitContainer4.Height * 0.75)
        End If
        If setting.ContainsKey("gridx") Then
            UDesigner.GridX = CSng(setting("gridx"))
        End If
        If setting.ContainsKey("gridy") Then
            UDesigner.GridY = CSng(setting("gridy"))
        End If
        If setting.ContainsKey("auxx") Then
            UDesigner.AuxX = CSng(setting("auxx"))
        End If
        If setting.ContainsKey("auxy") Then
            UDesigner.AuxY = CSng(setting("auxy"))
        End If
        ' The value goes to the designer first and is then mirrored to the checkbox; the
        ' CheckedChanged handlers return early while IsLoaded is false, so restoring the boxes
        ' does not by itself re-run the linking between SelectContentFix and VisibleOnlySelected.
        If setting.ContainsKey("select_content_fix") Then
            UDesigner.SelectContentFix = CBool(setting("select_content_fix"))
            ChkSelectContentFix.Checked = UDesigner.SelectContentFix
        End If
        If setting.ContainsKey("bg_not_selectable") Then
            UDesigner.BgNotSelectable = CBool(setting("bg_not_selectable"))
            ChkBgNotSelectable.Checked = UDesigner.BgNotSelectable
        End If
        If setting.ContainsKey("visible_only_selected") Then
            UDesigner.VisibleOnlySelected = CBool(setting("visible_only_selected"))
            ChkVisibleOnlySelected.Checked = UDesigner.VisibleOnlySelected
        End If
        If setting.ContainsKey("element_lock") Then
            UDesigner.ElementLock = CBool(setting("element_lock"))
            ChkElementLock.Checked = UDesigner.ElementLock
        End If
    End Sub

    ' 初期化時の処理
    Private Sub FmDesigner_SafeInit(sender As teltarix.common.UForm, ByRef cancel As Boolean) Handles Me.SafeInit
        ' Binds the print preview zoom control to the design surface.
        PrintPreviewZoom.Init(UDesigner)
    End Sub

    ' ロード後時の処理
    Private Sub FmDesigner_SafeLoad(sender As teltarix.common.UForm) Handles Me.SafeLoad
        ' A Nothing description means there is no report yet, so the Wizard builds one; otherwise
        ' the runner's stored description is handed to the controller.
        If Runner.Instance.ReportDesc Is Nothing Then
            Dim wizard As New Wizard(Runner)
            wizard.Run()
        Else
            Controller.Load(Runner.Instance.ReportDesc)
        End If
    End Sub

    ' 画面クリア
    Private Sub FmDesigner_Clearing(sender As teltarix.common.UForm) Handles Me.Clearing
        ' Copies the designer's grid and auxiliary-line values into the text boxes, so they show
        ' what _LoadSetting restored, before the controller is reset.
        TxtGridX.Text = CStr(UDesigner.GridX)
        TxtGridY.Text = CStr(UDesigner.GridY)
        TxtAuxX.Text = CStr(UDesigner.AuxX)
        TxtAuxY.Text = CStr(UDesigner.AuxY)
        Controller.Initialize()
    End Sub

    ' デザイナを閉じる時、編集内容が変わっているならば確認を行う
    Private Sub FmDesigner_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Closing is cancelled when _ModifiedConfirm returns False: the user chose Cancel, or
        ' chose Yes and the save failed or its file dialog was dismissed.
        e.Cancel = Not _ModifiedConfirm()
    End Sub

    ' デザイナを閉じた後の処理
    Private Sub FmDesigner_FormClosed(sender As Object, e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' Only the controller's setting hashtable is updated here; the same keys are read back by
        ' _LoadSetting.
        _StoreSetting()
    End Sub

    ' 設定を保存
    Private Sub _StoreSetting()
        ' Splitters are saved as fractions of the container size, so 300 of a 750-pixel height
        ' stores 0.4. A zero-sized container stores a fixed fallback (0.7, 0.4, 1, 0.7) instead of
        ' the result of a division by zero.
        Dim setting As Hashtable = Controller.Env.SettingDesc
        setting("prop_captionwidth") = UPropertyTable.CaptionWidthRate
        If SplitContainer1.Size.Width > 0 Then
            setting("split1") = SplitContainer1.SplitterDistance / SplitContainer1.Size.Width
        Else
            setting("split1") = 0.7
        End If
        If SplitContainer2.Size.Height > 0 Then
            setting("split2") = SplitContainer2.SplitterDistance / SplitContainer2.Size.Height
        Else
            setting("split2") = 0.4
        End If
        If SplitContainer3.Size.Height > 0 Then
            setting("split3") = SplitContainer3.SplitterDistance / SplitContainer3.Size.Height
        Else
            setting("split3") = 1
        End If
        If SplitContainer4.Size.Height > 0 Then
            setting("split4") = SplitContainer4.SplitterDistance / SplitContainer4.Size.Height
        Else
            setting("split4") = 0.7
        End If
        setting("gridx") = UDesigner.GridX
        setting("gridy") = UDesigner.GridY
        setting("auxx") = UDesigner.AuxX
        setting("auxy") = UDesigner.AuxY
        setting("select_content_fix") = UDesigner.SelectContentFix
        setting("bg_not_selectable") = UDesigner.BgNotSelectable
        setting("visible_only_selected") = UDesigner.VisibleOnlySelected
        setting("element_lock") = UDesigner.ElementLock
    End Sub

    ' デザイナ画面がフォーカスを取り戻した時
    Private Sub FmDesigner_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' Clears the surface's tracked key state whenever the form regains focus, since key
        ' releases made while another window had focus are not delivered to this one.
        UDesigner.ResetKeyState()
    End Sub

    ' すべてのステータスを更新する
    Public Sub UpdateStatus()
        ' Central refresh called after saves, loads and dialogs: title, toolbar undo/redo buttons,
        ' unit label, undo menu and conversion menu.
        Text = Runner.GetTitle()
        BtnUndo.Enabled = Controller.UndoBuffer.UndoEnabled()
        BtnRedo.Enabled = Controller.UndoBuffer.RedoEnabled()
        ' The redo button is tinted pink when Index is more than one below TourHeadIndex; for
        ' example Index 3 with TourHeadIndex 6 gives pink, while Index 5 gives the normal control
        ' colour.
        If Controller.UndoBuffer.Index < Controller.UndoBuffer.TourHeadIndex - 1 Then
            BtnRedo.BackColor = Color.Pink
        Else
            BtnRedo.BackColor = SystemColors.Control
        End If
        ' 単位の設定
        Select Case Controller.Env.ReportDesign.PaperDesign.ScaleUnit
            ' Any other ScaleUnit value leaves the label as it was.
            Case Report.EScaleUnit.POINT
                LblScaleUnit.Text = "pt"
            Case Report.EScaleUnit.INCH
                LblScaleUnit.Text = "inch"
            Case Report.EScaleUnit.MM
                LblScaleUnit.Text = "mm"
        End Select
        UpdateUndoMenu()
        UpdateTranslateMenu()
    End Sub

    ' アンドゥメニューの状態を更新する
    Public Sub UpdateUndoMenu()
        ' While the property table has an editor open, every undo-related menu item is disabled;
        ' the EditStart and EditFinished handlers call this method so the menu follows whether an
        ' editor is open.
        If UPropertyTable.Editor() IsNot Nothing Then
            MnUndo.Enabled = False
            MnRedo.Enabled = False
            MnReturnToSavePoint.Enabled = False
            MnUndoAll.Enabled = False
            MnRedoAll.Enabled = False
            Exit Sub
        End If
        MnUndo.Enabled = Controller.UndoBuffer.UndoEnabled()
        MnRedo.Enabled = Controller.UndoBuffer.RedoEnabled()
        ' Returning to the save point also needs a runner file path; `And` evaluates both sides
        ' before combining them.
        MnReturnToSavePoint.Enabled = (Controller.UndoBuffer.ReturnToSavePointEnabled() And Controller.Env.ReportRunnerFilePath IsNot Nothing)
        MnUndoAll.Enabled = Controller.UndoBuffer.UndoAllEnabled()
        MnRedoAll.Enabled = Controller.UndoBuffer.RedoAllEnabled()
    End Sub

    ' エディットメニューの状態を更新する
    Public Sub UpdateEditMenu()
        ' All three items are cleared first, so they stay disabled unless the design surface or an
        ' input field of the property table has focus.
        MnPaste.Enabled = False
        MnCopy.Enabled = False
        MnCut.Enabled = False
        If UDesigner.Focused AndAlso TypeOf UDesigner.ComponentDesigner Is ContentDesigner Then
            Dim contentDesigner As ContentDesigner = CType(UDesigner.ComponentDesigner, ContentDesigner)
            ' Paste on the surface is offered only when the clipboard text converts, through
            ' DesignerUtil.JsonToElement against the current region, into a Valid result; this
            ' parse runs on every focus change.
            MnPaste.Enabled = Clipboard.ContainsText() AndAlso DesignerUtil.JsonToElement(Clipboard.GetText(), contentDesigner.GetRegion()).Valid
            ' Copy and cut need an element selection, either a single ElementDesigner or an
            ' ElementsDesigner; `Or` evaluates both TypeOf tests.
            If TypeOf contentDesigner.ElementDesigner Is ElementDesigner Or
                TypeOf contentDesigner.ElementDesigner Is ElementsDesigner Then
                MnCopy.Enabled = True
                MnCut.Enabled = True
            End If
        ElseIf UPropertyTable.Focused AndAlso TypeOf UPropertyTable.FocusField Is teltarix.common.CInputField Then
            ' In a property field any clipboard text can be pasted, and copy and cut are always
            ' offered.
            MnPaste.Enabled = Clipboard.ContainsText()
            MnCopy.Enabled = True
            MnCut.Enabled = True
        End If
    End Sub

    ' 変換メニューの状態を更新
    Public Sub UpdateTranslateMenu()
        ' All three are enabled, then the one matching the current unit is disabled, so converting
        ' to the unit already in use is not offered.
        MnTranslateScaleUnitToPoint.Enabled = True
        MnTranslateScaleUnitToInch.Enabled = True
        MnTranslateScaleUnitToMm.Enabled = True
        ' 単位の設定
        Select Case Controller.Env.ReportDesign.PaperDesign.ScaleUnit
            Case Report.EScaleUnit.POINT
                MnTranslateScaleUnitToPoint.Enabled = False
            Case Report.EScaleUnit.INCH
                MnTranslateScaleUnitToInch.Enabled = False
            Case Report.EScaleUnit.MM
                MnTranslateScaleUnitToMm.Enabled = False
        End Select
    End Sub

    ' 編集情報を更新する
    Public Sub UpdateInfo()
        ' The labels change only while a component designer is active; otherwise they keep their
        ' previous text. Refresh repaints them at once instead of waiting for the next paint
        ' cycle.
        If UDesigner.ComponentDesigner IsNot Nothing Then
            LblEditInfo.Text = UDesigner.ComponentDesigner.GetEditInfo()
            LblEditInfo.Refresh()
            LblHelpInfo.Text = UDesigner.ComponentDesigner.GetHelpInfo()
            LblHelpInfo.Refresh()
        End If
    End Sub

    ' 編集内容を破棄してよいかを確認する
    Private Function _ModifiedConfirm() As Boolean
        ' The prompt appears only while Step is CANCEL; Execute and the data source menu set
        ' another step before calling Close. Yes returns the save result, No falls through to True
        ' and discards the edits, and Cancel returns False.
        If Runner.Step = Runner.EStep.CANCEL Then
            Using Controller.DialogBlock()
                Select Case MessageBox.Show("現在の設定内容を保存しますか？", "確認", MessageBoxButtons.YesNoCancel, MessageBoxIcon.None)
                    Case Windows.Forms.DialogResult.Yes
                        Return SaveReportRunner()
                    Case Windows.Forms.DialogResult.Cancel
                        Return False
                End Select
            End Using
        End If
        Return True
    End Function

    ' レポートを置き換えてよいかを確認する
    Private Function _ReplaceConfirm() As Boolean
        ' The default button is Button2 (Cancel), so pressing Enter keeps the current design.
        Return MessageBox.Show("現在のデザインは失われます。よろしいですか？", "確認", MessageBoxButtons.OKCancel, _
                               MessageBoxIcon.None, MessageBoxDefaultButton.Button2) = System.Windows.Forms.DialogResult.OK
    End Function

    ' デザイナにフォーカスが移った時の処理
    Private Sub UDesigner_GotFocus(sender As Object, e As EventArgs) Handles UDesigner.GotFocus
        ' Focus and field events of both the surface and the property table all feed
        ' UpdateEditMenu, so the clipboard items track whichever control has focus.
        UpdateEditMenu()
    End Sub

    ' デザイナからフォーカスが外れた時の処理
    Private Sub UDesigner_LostFocus(sender As Object, e As EventArgs) Handles UDesigner.LostFocus
        UpdateEditMenu()
    End Sub

    ' プロパティテーブルの入力フィールドにエンタした時の処理
    Private Sub UPropertyTable_FieldEnter(field As teltarix.table.UTable.CField) Handles UPropertyTable.FieldEnter
        UpdateEditMenu()
    End Sub

    ' プロパティテーブルにフォーカスが移った時の処理
    Private Sub UPropertyTable_GotFocus(sender As Object, e As EventArgs) Handles UPropertyTable.GotFocus
        UpdateEditMenu()
    End Sub

    ' プロパティテーブルからフォーカスが外れた時の処理
    Private Sub UPropertyTable_LostFocus(sender As Object, e As EventArgs) Handles UPropertyTable.LostFocus
        UpdateEditMenu()
    End Sub

    ' プロパティテーブルのフィールドの編集が終了した後の処理
    Private Sub UPropertyTable_EditFinished(field As teltarix.table.UTable.CField) Handles UPropertyTable.EditFinished
        ' Called both when a field edit starts and when it finishes, so UpdateUndoMenu sees the
        ' editor state of the moment.
        UpdateUndoMenu()
    End Sub

    ' プロパティテーブルのフィールドの編集を開始する前の処理
    Private Sub UPropertyTable_EditStart(field As teltarix.table.UTable.CField, editor As teltarix.table.IEditor) Handles UPropertyTable.EditStart
        UpdateUndoMenu()
    End Sub

    Private Sub MnNew_Click(sender As Object, e As System.EventArgs) Handles MnNew.Click
        NewReport()
    End Sub

    Private Sub MnImportxlsx_Click(sender As Object, e As EventArgs) Handles MnImportXlsx.Click
        ImportXlsx()
    End Sub

    Private Sub MnOpen_Click(sender As Object, e As System.EventArgs)
        ExportReport()
    End Sub

    Private Sub MnSave_Click(sender As Object, e As System.EventArgs) Handles MnSave.Click
        ' The result is not needed here; with no usable file path this becomes a Save As dialog.
        SaveReportRunner()
    End Sub

    Private Sub BtnExecute_Click(sender As Object, e As EventArgs) Handles BtnExecute.Click
        ' Saving asks for confirmation before overwriting; only after a successful save is the
        ' environment reset and Step set to FETCH. Because Step is then no longer CANCEL, the
        ' Close below does not ask again.
        If SaveReportRunner(True) Then
            Controller.Env.NewReport()
            Runner.Step = Runner.EStep.FETCH
            Close()
        End If
    End Sub

    Private Sub MnSaveAs_Click(sender As Object, e As EventArgs) Handles MnSaveAs.Click
        ' Always shows the file dialog, even when a runner file path is already known.
        _SaveReportRunnerAs()
    End Sub

    Private Sub MnClose_Click(sender As Object, e As EventArgs) Handles MnClose.Click
        ' Goes through FormClosing, so the save prompt still applies.
        Close()
    End Sub


    ' 新規作成
    Public Sub NewReport()
        ' After the replacement is confirmed, the Wizard builds the new report unless the designer
        ' settings ask to skip it, in which case the controller creates an empty one.
        If _ReplaceConfirm() Then
            If Not Controller.Env.DesignerSetting.SkipWizard Then
                Dim wizard As Wizard = New Wizard(Runner)
                wizard.Run()
            Else
                Controller.NewReport()
            End If
        End If
    End Sub

    ' xlsx取り込み
    Public Sub ImportXlsx()
        If _ReplaceConfirm() Then
            Controller.ImportXlsx()
        End If
    End Sub

    ' レポート読込
    Public Sub ImportReport()
        If _ReplaceConfirm() Then
            ' The chosen file is read into a hashtable by MJson.MakeHash and loaded into the
            ' controller. ReportDirectory is updated only after a successful load because it
            ' follows Load inside the Try, while UpdateStatus runs in Finally whether or not
            ' loading failed.
            Dim dialog As OpenFileDialog = New OpenFileDialog()
            Using Controller.DialogBlock()
                dialog.AddExtension = True
                dialog.Filter = "レポート(*.rrpt)|*.rrpt|レポート(*.json)|*.json"
                dialog.InitialDirectory = Controller.Env.ReportDirectory
                If dialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
                    Using Controller.DialogBlock()
                        Try
                            Controller.Load(teltarix.common.Json.MJson.MakeHash(dialog.FileName))
                            Controller.Env.ReportDirectory = System.IO.Path.GetDirectoryName(dialog.FileName)
                        Catch e As Exception
                            MessageBox.Show(dialog.FileName & "の読み込みに失敗しました", "確認")
                        Finally
                            UpdateStatus()
                        End Try
                    End Using
                End If
            End Using
        End If
    End Sub

    ' レポート書込
    Public Function ExportReport() As Boolean
        ' LeaveEdit is called before the description is read, as in every save path in this form.
        Controller.LeaveEdit()
        Using Controller.DialogBlock()
            Dim dialog As SaveFileDialog = New SaveFileDialog()
            dialog.AddExtension = True
            dialog.Filter = "レポート(*.rrpt)|*.rrpt|レポート(*.json)|*.json"
            dialog.InitialDirectory = Controller.Env.ReportDirectory
            If dialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
                Try
                    ' Returns True after a successful write, False on an exception or a cancelled
                    ' dialog; the Finally runs UpdateStatus before either return takes effect.
                    Controller.ExportReport(dialog.FileName, _GetDesignedDesc())
                    Controller.Env.ReportDirectory = Path.GetDirectoryName(dialog.FileName)
                    MessageBox.Show(dialog.FileName & "を保存しました", "確認")
                Catch e As Exception
                    MessageBox.Show(dialog.FileName & "の保存に失敗しました", "確認")
                    Return False
                Finally
                    UpdateStatus()
                End Try
                Return True
            End If
            Return False
        End Using
    End Function

    ' レポートランナー情報の保存
    ' 戻り値がTrueならば、処理を完了したことを表す
    Public Function SaveReportRunner() As Boolean
        Return SaveReportRunner(False)
    End Function

    ' レポートランナー情報の保存
    ' 戻り値がTrueならば、処理を完了したことを表す
    Public Function SaveReportRunner(confirmExecute As Boolean) As Boolean
        ' With no recorded path, or a path whose file no longer exists, the save becomes Save As,
        ' and that route skips the execute confirmation. The confirmation appears only when
        ' overwriting an existing file for Execute.
        Controller.LeaveEdit()
        Using Controller.DialogBlock()
            If Controller.Env.ReportRunnerFilePath Is Nothing Then
                Return _SaveReportRunnerAs()
            End If
            If Not System.IO.File.Exists(Controller.Env.ReportRunnerFilePath) Then
                Return _SaveReportRunnerAs()
            End If
            If confirmExecute AndAlso MessageBox.Show( _
                "設定内容をファイル「" + Path.GetFileName(Controller.Env.ReportRunnerFilePath) + "」へ上書き保存して、" + vbNewLine +
                "帳票印刷処理に移ります。よろしいですか？", "確認", MessageBoxButtons.OKCancel) <> Windows.Forms.DialogResult.OK Then
                Return False
            End If
            Return _SaveReportRunner(Controller.Env.ReportRunnerFilePath)
        End Using
    End Function

    ' レポートランナー情報の保存
    ' 戻り値がTrueならば、処理を完了したことを表す
    Private Function _SaveReportRunnerAs() As Boolean
        Controller.LeaveEdit()
        Using Controller.DialogBlock()
            Dim dialog As SaveFileDialog = New SaveFileDialog()
            dialog.AddExtension = True
            dialog.Filter = "レポートランナー(*.rrrn)|*.rrrn|レポートランナー(*.json)|*.json"
            ' A known runner path pre-fills both folder and file name; otherwise the dialog opens
            ' in the default runner directory.
            If Controller.Env.ReportRunnerFilePath IsNot Nothing Then
                dialog.InitialDirectory = Path.GetDirectoryName(Controller.Env.ReportRunnerFilePath)
                dialog.FileName = Path.GetFileName(Controller.Env.ReportRunnerFilePath)
            Else
                dialog.InitialDirectory = Controller.Env.ReportRunnerDirectory
            End If
            If dialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
                Return _SaveReportRunner(dialog.FileName)
            End If
            Return False
        End Using
    End Function

    ' レポートランナー情報の保存
    ' 戻り値がTrueならば、処理を完了したことを表す
    Private Function _SaveReportRunner(path As String) As Boolean
        Try
            ' The description is put on the runner instance before Runner.Save, so the instance
            ' holds the current design even when Save throws.
            Runner.Instance.ReportDesc = _GetDesignedDesc()
            Runner.Save(path)
            Return True
        Catch e As Exception
            Using Controller.DialogBlock()
                MessageBox.Show(path & "の保存に失敗しました", "確認")
            End Using
        Finally
            UpdateStatus()
        End Try
        ' Reached only after the Catch, that is, when the save failed.
        Return False
    End Function

    ' デザインした状態のレポート記述を得る
    Private Function _GetDesignedDesc() As Hashtable
        ' The version and memo are written into the hashtable returned by Desc, and that same
        ' hashtable is returned. An empty memo box removes the memo key rather than storing an
        ' empty string.
        Dim desc As Hashtable = Controller.Env.ReportDesign.Desc
        desc("version") = Controller.Env.Version
        If Not String.IsNullOrEmpty(TxtMemo.Text) Then
            desc("memo") = TxtMemo.Text
        Else
            If desc.ContainsKey("memo") Then
                desc.Remove("memo")
            End If
        End If
        Return desc
    End Function

    ''' <summary>
    ''' Uses the same focus tests as UpdateEditMenu; on the surface the copy goes to the
    ''' single-element or multi-element designer, whichever is active.
    ''' </summary>
    Private Sub MnCopy_Click(sender As Object, e As System.EventArgs) Handles MnCopy.Click
        If UDesigner.Focused Then
            If TypeOf Controller.Designer.ComponentDesigner Is ContentDesigner Then
                Dim contentDesigner As ContentDesigner = CType(Controller.Designer.ComponentDesigner, ContentDesigner)
                If TypeOf contentDesigner.ElementDesigner Is ElementDesigner Then
                    CType(contentDesigner.ElementDesigner, ElementDesigner).Copy()
                ElseIf TypeOf contentDesigner.ElementDesigner Is ElementsDesigner Then
                    CType(contentDesigner.ElementDesigner, ElementsDesigner).Copy()
                End If
            End If
        ElseIf UPropertyTable.Focused AndAlso TypeOf UPropertyTable.FocusField Is teltarix.common.CInputField Then
            UPropertyTable.ClipboardCopy()
        End If
    End Sub

    Private Sub MnCut_Click(sender As Object, e As System.EventArgs) Handles MnCut.Click
        If UDesigner.Focused Then
            If TypeOf Controller.Designer.ComponentDesigner Is ContentDesigner Then
                Dim contentDesigner As ContentDesigner = CType(Controller.Designer.ComponentDesigner, ContentDesigner)
                If TypeOf contentDesigner.ElementDesigner Is ElementDesigner Then
                    CType(contentDesigner.ElementDesigner, ElementDesigner).Cut()
                ElseIf TypeOf contentDesigner.ElementDesigner Is ElementsDesigner Then
                    CType(contentDesigner.ElementDesigner, ElementsDesigner).Cut()
                End If
            End If
        ElseIf UPropertyTable.Focused AndAlso TypeOf UPropertyTable.FocusField Is teltarix.common.CInputField Then
            ' Cut in a property field is a copy to the clipboard followed by clearing the field.
            UPropertyTable.ClipboardCopy()
            UPropertyTable.FocusField.Clear()
        End If
    End Sub

    Private Sub MnPaste_Click(sender As Object, e As System.EventArgs) Handles MnPaste.Click
        If UDesigner.Focused Then
            If TypeOf Controller.Designer.ComponentDesigner Is ContentDesigner Then
                ' Paste on the surface is delegated entirely to the content designer.
                CType(Controller.Designer.ComponentDesigner, ContentDesigner).Paste()
            End If
        ElseIf UPropertyTable.Focused AndAlso TypeOf UPropertyTable.FocusField Is teltarix.common.CInputField Then
            UPropertyTable.ClipboardPaste()
        End If
    End Sub

    ' 単位の変換
    Private Sub MnTranslateScaleUnitToPoint_Click(sender As Object, e As EventArgs) Handles MnTranslateScaleUnitToPoint.Click
        ' The whole design is converted by DesignerUtil.TranslateScaleUnit and committed to the
        ' controller as one ModifyEntire change; the other two unit handlers differ only in the
        ' target unit.
        Controller.Commit(New ModifyEntire(DesignerUtil.TranslateScaleUnit(Controller.Env.ReportDesign, Report.EScaleUnit.POINT)))
    End Sub

    Private Sub MnTranslateScaleUnitToMm_Click(sender As Object, e As EventArgs) Handles MnTranslateScaleUnitToMm.Click
        Controller.Commit(New ModifyEntire(DesignerUtil.TranslateScaleUnit(Controller.Env.ReportDesign, Report.EScaleUnit.MM)))
    End Sub

    Private Sub MnTranslateScaleUnitToInch_Click(sender As Object, e As EventArgs) Handles MnTranslateScaleUnitToInch.Click
        Controller.Commit(New ModifyEntire(DesignerUtil.TranslateScaleUnit(Controller.Env.ReportDesign, Report.EScaleUnit.INCH)))
    End Sub

    ' アンドゥ
    Private Sub MnUndo_Click(sender As Object, e As System.EventArgs) Handles MnUndo.Click
        Controller.Undo()
    End Sub

    ' リドゥ
    Private Sub MnRedo_Click(sender As Object, e As System.EventArgs) Handles MnRedo.Click
        Controller.Redo()
    End Sub

    ' アンドゥ
    Private Sub BtnUndo_Click(sender As Object, e As System.EventArgs) Handles BtnUndo.Click
        ' Toolbar buttons and menu items call the same controller methods.
        Controller.Undo()
    End Sub

    ' リドゥ
    Private Sub BtnRedo_Click(sender As Object, e As System.EventArgs) Handles BtnRedo.Click
        Controller.Redo()
    End Sub

    ' セーブポイントに戻す
    Private Sub MnReturnToSavePoint_Click(sender As Object, e As System.EventArgs) Handles MnReturnToSavePoint.Click
        ' Available only when ReturnToSavePointEnabled holds and a runner file path exists, as set
        ' in UpdateUndoMenu.
        Controller.ReturnToSavePoint()
    End Sub

    ' すべてアンドゥ
    Private Sub MnUndoAll_Click(sender As Object, e As System.EventArgs) Handles MnUndoAll.Click
        Controller.UndoAll()
    End Sub

    ' すべてリドゥ
    Private Sub MnRedoAll_Click(sender As Object, e As System.EventArgs) Handles MnRedoAll.Click
        Controller.RedoAll()
    End Sub

    ' 設定
    Private Sub MnSetting_Click(sender As Object, e As System.EventArgs)
        Using Controller.DialogBlock()
            ' The settings dialog is modal and receives the controller.
            Dim dialog As FmSetting = New FmSetting(Controller)
            dialog.ShowDialog()
        End Using
    End Sub

    ' キーが押された時の処理
    Private Sub FmDesigner_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' B toggles the background checkbox only while the surface has focus and the box is
        ' enabled. Ctrl+Z and Ctrl+Y undo and redo only when no property editor is open; Modifiers
        ' must equal Control exactly, so Ctrl+Shift+Z does not match.
        Select Case e.KeyCode
            Case Keys.B
                If ChkBackground.Enabled And UDesigner.Focused Then
                    ChkBackground.Checked = Not ChkBackground.Checked
                    Exit Sub
                End If
            Case Keys.Z
                If e.Modifiers = Keys.Control And UPropertyTable.Editor Is Nothing Then
                    Controller.Undo()
                    Exit Sub
                End If
            Case Keys.Y
                If e.Modifiers = Keys.Control And UPropertyTable.Editor Is Nothing Then
                    Controller.Redo()
                    Exit Sub
                End If
        End Select
    End Sub

    ' マウスホイールを回した時の処理
    Private Sub FmDesigner_MouseWheel(sender As Object, e As MouseEventArgs) Handles Me.MouseWheel
        If Me.ActiveControl Is SplitContainer1 Then
            Dim activeControl As Control = SplitContainer1.ActiveControl
        End If
    End Sub

    ' 補助線グリッドX
    Private Sub TxtGridX_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles TxtGridX.Validating
        ' Numeric text is applied; anything else is replaced by the current value, so typing "abc"
        ' over 10 shows 10 again.
        If IsNumeric(TxtGridX.Text) Then
            UDesigner.GridX = CSng(TxtGridX.Text)
        Else
            TxtGridX.Text = CStr(UDesigner.GridX)
        End If
    End Sub

    ' 補助線グリッドY
    Private Sub TxtGridY_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles TxtGridY.Validating
        If IsNumeric(TxtGridY.Text) Then
            UDesigner.GridY = CSng(TxtGridY.Text)
        Else
            TxtGridY.Text = CStr(UDesigner.GridY)
        End If
    End Sub

    ' 補助線座標X
    Private Sub TxtAuxX_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles TxtAuxX.Validating
        ' The auxiliary X value is applied on Enter and again on validation; both routes go
        ' through _DecideAuxX.
        _DecideAuxX()
    End Sub
    Private Sub TxtAuxX_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles TxtAuxX.KeyDown
        If e.KeyCode = Keys.Enter Then
            _DecideAuxX()
        End If
    End Sub
    Private Sub _DecideAuxX()
        If IsNumeric(TxtAuxX.Text) Then
            ' Unlike the grid values, auxiliary-line changes are made inside an UpdateBlock of the
            ' controller.
            Using Controller.UpdateBlock()
                UDesigner.AuxX = CSng(TxtAuxX.Text)
            End Using
        Else
            TxtAuxX.Text = CStr(UDesigner.AuxX)
        End If
    End Sub

    ' 補助線座標Y
    Private Sub TxtAuxY_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles TxtAuxY.Validating
        _DecideAuxY()
    End Sub
    Private Sub TxtAuxY_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles TxtAuxY.KeyDown
        If e.KeyCode = Keys.Enter Then
            _DecideAuxY()
        End If
    End Sub
    Private Sub _DecideAuxY()
        If IsNumeric(TxtAuxY.Text) Then
            Using Controller.UpdateBlock()
                UDesigner.AuxY = CSng(TxtAuxY.Text)
            End Using
        Else
            TxtAuxY.Text = CStr(UDesigner.AuxY)
        End If
    End Sub

    ' 背景設定ボタンをクリックした時、背景設定ダイアログを開く
    Private Sub BtnBackground_Click(sender As Object, e As EventArgs) Handles BtnBackground.Click
        ' Opening the background dialog is left to the controller.
        Controller.OpenFmBackground()
    End Sub

    ' 背景の表示切替チェックボックス変更
    Private Sub ChkBackground_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ChkBackground.CheckedChanged
        ' The visibility change is made inside a BUFFER-mode UpdateBlock.
        Using Controller.UpdateBlock(Controller.EUpdateMode.BUFFER)
            UDesigner.BackgroundVisible = ChkBackground.Checked
        End Using
    End Sub

    ' 選択を固定するチェックボックスが変更された
    Private Sub ChkSelectContentFix_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ChkSelectContentFix.CheckedChanged
        ' Ignored until the form is loaded, so that restoring settings does not run this logic.
        If Not IsLoaded Then
            Exit Sub
        End If
        UDesigner.SelectContentFix = ChkSelectContentFix.Checked
        ' Turning the fix off also turns off VisibleOnlySelected, keeping the rule that
        ' visible-only-selected implies a fixed selection.
        If Not UDesigner.SelectContentFix Then
            ChkVisibleOnlySelected.Checked = False
        End If
    End Sub

    ' 指定された背景の選択を無視する
    Private Sub ChkBgNotSelectable_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ChkBgNotSelectable.CheckedChanged
        If Not IsLoaded Then
            Exit Sub
        End If
        UDesigner.BgNotSelectable = ChkBgNotSelectable.Checked
    End Sub

    ' 要素をすべてロックする
    Private Sub ChkElementLock_CheckedChanged(sender As Object, e As EventArgs) Handles ChkElementLock.CheckedChanged
        If Not IsLoaded Then
            Exit Sub
        End If
        UDesigner.ElementLock = ChkElementLock.Checked
        ' The surface is re-rendered at once so the lock state shows immediately.
        Controller.Designer.Render()
    End Sub

    ' 選択されたコンテントのみを表示する
    Private Sub ChkVisibleOnlySelected_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ChkVisibleOnlySelected.CheckedChanged
        If Not IsLoaded Then
            Exit Sub
        End If
        If ChkVisibleOnlySelected.Checked Then
            ' Setting this checkbox fires the handler above with the fix now on, which leaves
            ' VisibleOnlySelected alone, so the two handlers do not call each other in a loop.
            ChkSelectContentFix.Checked = True
        End If
        Using Controller.UpdateBlock(Controller.EUpdateMode.BUFFER)
            UDesigner.VisibleOnlySelected = ChkVisibleOnlySelected.Checked
        End Using
    End Sub

    ' バッファが更新された時の処理
    Private Sub UDesigner_BufferUpdated() Handles UDesigner.BufferUpdated
        ' 単位の設定
        Select Case Controller.Env.ReportDesign.PaperDesign.ScaleUnit
            ' Keeps the unit label in step with the design whenever the surface buffer is rebuilt,
            ' for example after a unit conversion is undone.
            Case Report.EScaleUnit.POINT
                LblScaleUnit.Text = "pt"
            Case Report.EScaleUnit.MM
                LblScaleUnit.Text = "mm"
            Case Report.EScaleUnit.INCH
                LblScaleUnit.Text = "in"
            Case Else
        End Select
    End Sub

    ' レポートから帳票を作成
    Private Sub MnRegist_Click(sender As System.Object, e As System.EventArgs)
        ' After the modal dialog closes, UpdateStatus refreshes the title and menus.
        Dim dialog As FmRegist = New FmRegist(Controller)
        dialog.ShowDialog()
        UpdateStatus()
    End Sub

    ' プロパティをCSVでエクスポート
    Private Sub MnExportProps_Click(sender As System.Object, e As System.EventArgs)
        ' FileMode.Create overwrites an existing file. ExportDirectory is updated only after
        ' ExportPropsUtil.Save succeeds, and any exception becomes a failure message.
        Controller.LeaveEdit()
        Dim dialog As SaveFileDialog = New SaveFileDialog()
        dialog.AddExtension = True
        dialog.Filter = "CSVファイル(*.csv)|*.csv"
        dialog.InitialDirectory = Controller.Env.ExportDirectory
        If dialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            Try
                Using stream As FileStream = New FileStream(dialog.FileName, FileMode.Create)
                    ExportPropsUtil.Save(stream, Controller.Env.ReportDesign)
                End Using
                Controller.Env.ExportDirectory = Path.GetDirectoryName(dialog.FileName)
                MessageBox.Show(dialog.FileName & "を保存しました", "確認")
            Catch ex As Exception
                MessageBox.Show(dialog.FileName & "の保存に失敗しました", "確認")
            End Try
        End If
    End Sub


    ''' <summary>
    ''' WM_SYSCOMMAND is the window message that carries system menu commands.
    ''' </summary>
    Private Const WM_SYSCOMMAND As Integer = &H112
    ''' <summary>
    ''' メニューのALT起動を抑止するためのハック
    ''' </summary>
    ''' <param name="m"></param>
    Protected Overrides Sub WndProc(ByRef m As Message)
        ' A WM_SYSCOMMAND whose wParam is SC_KEYMENU (0xF100), sent when Alt activates the menu
        ' bar, is dropped when the active component designer reports AltMenuDisabled; every other
        ' message reaches the base WndProc.
        Select Case (m.Msg)
            Case WM_SYSCOMMAND
                If Not (UDesigner.ComponentDesigner Is Nothing) AndAlso
                    UDesigner.ComponentDesigner.AltMenuDisabled() AndAlso
                    m.WParam.ToInt32() = &HF100 Then
                    ' なにもしない:ALTによりメニューがアクディブになるのを抑止
                    Exit Select
                End If
                MyBase.WndProc(m)
            Case Else
                MyBase.WndProc(m)
        End Select
    End Sub

    ' データ取得設定
    Private Sub MnDataSrc_Click(sender As Object, e As EventArgs) Handles MnDataSrc.Click
        ' The current design is stored on the runner instance without writing a file, the
        ' environment is reset and Step becomes SETUP; since Step is no longer CANCEL, closing
        ' does not prompt to save.
        Runner.Instance.ReportDesc = _GetDesignedDesc()
        Controller.Env.NewReport()
        Runner.Step = Runner.EStep.SETUP
        Close()
    End Sub

    Private Sub MnImportDesign_Click(sender As Object, e As EventArgs) Handles MnImportDesign.Click
        ' Asks before replacing the current design, then shows the open dialog.
        ImportReport()
    End Sub

    Private Sub MnExportDesign_Click(sender As Object, e As EventArgs) Handles MnExportDesign.Click
        ' Shows the save dialog; the returned success flag is not needed here.
        ExportReport()
    End Sub
End Class
