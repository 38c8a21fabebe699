''' <summary>
''' デザイナ設定: Env.DesignerSettingを編集します。OKで反映し、キャンセルでは何も変えません。
''' </summary>
Public Class FmSetting
    ''' <summary>
    ''' The settings object this form reads and writes; edits go straight into
    ''' Controller.Env.DesignerSetting, not into a copy.
    ''' </summary>
    Public Controller As Controller

    Public Sub New(ByVal controller As Controller)
        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        Me.Controller = controller
    End Sub

    ''' <summary>
    ''' Copies every setting into its control each time the form loads. A margin outside the
    ''' NumericUpDown's Minimum..Maximum range makes the Value setter throw.
    ''' </summary>
    Private Sub FmSetting_Load(sender As Object, e As EventArgs) Handles Me.Load
        With Me.Controller.Env.DesignerSetting
            ' If ScaleUnit is not one of the combo's items, the combo shows no selection.
            Me.CmbScaleUnit.SelectedItem = .ScaleUnit
            Me.NumMarginTop.Value = CDec(.MarginTop)
            Me.NumMarginBottom.Value = CDec(.MarginBottom)
            Me.NumMarginLeft.Value = CDec(.MarginLeft)
            Me.NumMarginRight.Value = CDec(.MarginRight)
            Me.ChkTranslate.Checked = .Translate
            Me.ChkImeControl.Checked = .ImeControl
            Me.ChkIgnoreUnknownField.Checked = .IgnoreUnknownField
            Me.ChkPreviewDataConfirm.Checked = .PreviewDataConfirm
            Me.ChkPreviewDataAutoSave.Checked = .PreviewDataAutoSave
            Me.ChkSkipVersionCheck.Checked = .SkipVersionCheck
            Me.ChkSkipStartupLog.Checked = .SkipStartupLog
            Me.ChkSkipWizard.Checked = .SkipWizard
            Me.ChkPdfHeiseiFont.Checked = .PdfHeiseiFont
            Me.ChkPreviewNoOpenOnDataLoad.Checked = .PreviewNoOpenOnDataLoad
        End With
    End Sub

    ''' <summary>
    ''' Writes every control back into the same object that Load read from, so a later open shows
    ''' these values.
    ''' </summary>
    Private Sub BtnOK_Click(sender As Object, e As EventArgs) Handles BtnOK.Click
        With Me.Controller.Env.DesignerSetting
            ' An empty combo selection keeps the previous ScaleUnit instead of writing Nothing.
            If Me.CmbScaleUnit.SelectedItem IsNot Nothing Then
                .ScaleUnit = Me.CmbScaleUnit.SelectedItem
            End If
            ' The Decimal from each NumericUpDown is converted implicitly to the property's type.
            .MarginTop = Me.NumMarginTop.Value
            .MarginBottom = Me.NumMarginBottom.Value
            .MarginLeft = Me.NumMarginLeft.Value
            .MarginRight = Me.NumMarginRight.Value
            .Translate = Me.ChkTranslate.Checked
            .ImeControl = Me.ChkImeControl.Checked
            .IgnoreUnknownField = Me.ChkIgnoreUnknownField.Checked
            .PreviewDataConfirm = Me.ChkPreviewDataConfirm.Checked
            .PreviewDataAutoSave = Me.ChkPreviewDataAutoSave.Checked
            .SkipVersionCheck = Me.ChkSkipVersionCheck.Checked
            .SkipStartupLog = Me.ChkSkipStartupLog.Checked
            .SkipWizard = Me.ChkSkipWizard.Checked
            .PdfHeiseiFont = Me.ChkPdfHeiseiFont.Checked
            .PreviewNoOpenOnDataLoad = Me.ChkPreviewNoOpenOnDataLoad.Checked
        End With
        Me.Close()
    End Sub

    ''' <summary>
    ''' Closes without writing anything, so the settings keep the values that Load showed.
    ''' </summary>
    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click
        Me.Close()
    End Sub
End Class
