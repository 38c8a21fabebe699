<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FmSetting
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.LblScaleUnit = New System.Windows.Forms.Label()
        Me.CmbScaleUnit = New System.Windows.Forms.ComboBox()
        Me.LblMarginTop = New System.Windows.Forms.Label()
        Me.NumMarginTop = New System.Windows.Forms.NumericUpDown()
        Me.LblMarginBottom = New System.Windows.Forms.Label()
        Me.NumMarginBottom = New System.Windows.Forms.NumericUpDown()
        Me.LblMarginLeft = New System.Windows.Forms.Label()
        Me.NumMarginLeft = New System.Windows.Forms.NumericUpDown()
        Me.LblMarginRight = New System.Windows.Forms.Label()
        Me.NumMarginRight = New System.Windows.Forms.NumericUpDown()
        Me.ChkTranslate = New System.Windows.Forms.CheckBox()
        Me.ChkImeControl = New System.Windows.Forms.CheckBox()
        Me.ChkIgnoreUnknownField = New System.Windows.Forms.CheckBox()
        Me.ChkPreviewDataConfirm = New System.Windows.Forms.CheckBox()
        Me.ChkPreviewDataAutoSave = New System.Windows.Forms.CheckBox()
        Me.ChkSkipVersionCheck = New System.Windows.Forms.CheckBox()
        Me.ChkSkipStartupLog = New System.Windows.Forms.CheckBox()
        Me.ChkSkipWizard = New System.Windows.Forms.CheckBox()
        Me.ChkPdfHeiseiFont = New System.Windows.Forms.CheckBox()
        Me.ChkPreviewNoOpenOnDataLoad = New System.Windows.Forms.CheckBox()
        Me.BtnOK = New System.Windows.Forms.Button()
        Me.BtnCancel = New System.Windows.Forms.Button()
        CType(Me.NumMarginTop, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumMarginBottom, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumMarginLeft, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumMarginRight, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'LblScaleUnit
        '
        Me.LblScaleUnit.AutoSize = True
        Me.LblScaleUnit.Location = New System.Drawing.Point(12, 15)
        Me.LblScaleUnit.Name = "LblScaleUnit"
        Me.LblScaleUnit.Size = New System.Drawing.Size(60, 12)
        Me.LblScaleUnit.Text = "単位"
        '
        'CmbScaleUnit
        '
        Me.CmbScaleUnit.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CmbScaleUnit.Items.AddRange(New Object() {"point", "mm", "inch"})
        Me.CmbScaleUnit.Location = New System.Drawing.Point(100, 12)
        Me.CmbScaleUnit.Name = "CmbScaleUnit"
        Me.CmbScaleUnit.Size = New System.Drawing.Size(100, 20)
        Me.CmbScaleUnit.TabIndex = 0
        '
        'LblMarginTop
        '
        Me.LblMarginTop.AutoSize = True
        Me.LblMarginTop.Location = New System.Drawing.Point(12, 41)
        Me.LblMarginTop.Name = "LblMarginTop"
        Me.LblMarginTop.Size = New System.Drawing.Size(60, 12)
        Me.LblMarginTop.Text = "上余白"
        '
        'NumMarginTop
        '
        Me.NumMarginTop.DecimalPlaces = 2
        Me.NumMarginTop.Location = New System.Drawing.Point(100, 38)
        Me.NumMarginTop.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.NumMarginTop.Name = "NumMarginTop"
        Me.NumMarginTop.Size = New System.Drawing.Size(100, 19)
        Me.NumMarginTop.TabIndex = 1
        Me.NumMarginTop.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'LblMarginBottom
        '
        Me.LblMarginBottom.AutoSize = True
        Me.LblMarginBottom.Location = New System.Drawing.Point(12, 67)
        Me.LblMarginBottom.Name = "LblMarginBottom"
        Me.LblMarginBottom.Size = New System.Drawing.Size(60, 12)
        Me.LblMarginBottom.Text = "下余白"
        '
        'NumMarginBottom
        '
        Me.NumMarginBottom.DecimalPlaces = 2
        Me.NumMarginBottom.Location = New System.Drawing.Point(100, 64)
        Me.NumMarginBottom.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.NumMarginBottom.Name = "NumMarginBottom"
        Me.NumMarginBottom.Size = New System.Drawing.Size(100, 19)
        Me.NumMarginBottom.TabIndex = 2
        Me.NumMarginBottom.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'LblMarginLeft
        '
        Me.LblMarginLeft.AutoSize = True
        Me.LblMarginLeft.Location = New System.Drawing.Point(12, 93)
        Me.LblMarginLeft.Name = "LblMarginLeft"
        Me.LblMarginLeft.Size = New System.Drawing.Size(60, 12)
        Me.LblMarginLeft.Text = "左余白"
        '
        'NumMarginLeft
        '
        Me.NumMarginLeft.DecimalPlaces = 2
        Me.NumMarginLeft.Location = New System.Drawing.Point(100, 90)
        Me.NumMarginLeft.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.NumMarginLeft.Name = "NumMarginLeft"
        Me.NumMarginLeft.Size = New System.Drawing.Size(100, 19)
        Me.NumMarginLeft.TabIndex = 3
        Me.NumMarginLeft.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'LblMarginRight
        '
        Me.LblMarginRight.AutoSize = True
        Me.LblMarginRight.Location = New System.Drawing.Point(12, 119)
        Me.LblMarginRight.Name = "LblMarginRight"
        Me.LblMarginRight.Size = New System.Drawing.Size(60, 12)
        Me.LblMarginRight.Text = "右余白"
        '
        'NumMarginRight
        '
        Me.NumMarginRight.DecimalPlaces = 2
        Me.NumMarginRight.Location = New System.Drawing.Point(100, 116)
        Me.NumMarginRight.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.NumMarginRight.Name = "NumMarginRight"
        Me.NumMarginRight.Size = New System.Drawing.Size(100, 19)
        Me.NumMarginRight.TabIndex = 4
        Me.NumMarginRight.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'ChkTranslate
        '
        Me.ChkTranslate.AutoSize = True
        Me.ChkTranslate.Location = New System.Drawing.Point(14, 142)
        Me.ChkTranslate.Name = "ChkTranslate"
        Me.ChkTranslate.Size = New System.Drawing.Size(300, 16)
        Me.ChkTranslate.TabIndex = 5
        Me.ChkTranslate.Text = "項目名を日本語で表示する"
        Me.ChkTranslate.UseVisualStyleBackColor = True
        '
        'ChkImeControl
        '
        Me.ChkImeControl.AutoSize = True
        Me.ChkImeControl.Location = New System.Drawing.Point(14, 164)
        Me.ChkImeControl.Name = "ChkImeControl"
        Me.ChkImeControl.Size = New System.Drawing.Size(300, 16)
        Me.ChkImeControl.TabIndex = 6
        Me.ChkImeControl.Text = "IMEを制御する"
        Me.ChkImeControl.UseVisualStyleBackColor = True
        '
        'ChkIgnoreUnknownField
        '
        Me.ChkIgnoreUnknownField.AutoSize = True
        Me.ChkIgnoreUnknownField.Location = New System.Drawing.Point(14, 186)
        Me.ChkIgnoreUnknownField.Name = "ChkIgnoreUnknownField"
        Me.ChkIgnoreUnknownField.Size = New System.Drawing.Size(300, 16)
        Me.ChkIgnoreUnknownField.TabIndex = 7
        Me.ChkIgnoreUnknownField.Text = "未使用フィールドを無視する"
        Me.ChkIgnoreUnknownField.UseVisualStyleBackColor = True
        '
        'ChkPreviewDataConfirm
        '
        Me.ChkPreviewDataConfirm.AutoSize = True
        Me.ChkPreviewDataConfirm.Location = New System.Drawing.Point(14, 208)
        Me.ChkPreviewDataConfirm.Name = "ChkPreviewDataConfirm"
        Me.ChkPreviewDataConfirm.Size = New System.Drawing.Size(300, 16)
        Me.ChkPreviewDataConfirm.TabIndex = 8
        Me.ChkPreviewDataConfirm.Text = "実データプレビューの上書きを確認する"
        Me.ChkPreviewDataConfirm.UseVisualStyleBackColor = True
        '
        'ChkPreviewDataAutoSave
        '
        Me.ChkPreviewDataAutoSave.AutoSize = True
        Me.ChkPreviewDataAutoSave.Location = New System.Drawing.Point(14, 230)
        Me.ChkPreviewDataAutoSave.Name = "ChkPreviewDataAutoSave"
        Me.ChkPreviewDataAutoSave.Size = New System.Drawing.Size(300, 16)
        Me.ChkPreviewDataAutoSave.TabIndex = 9
        Me.ChkPreviewDataAutoSave.Text = "実データプレビューを自動保存する"
        Me.ChkPreviewDataAutoSave.UseVisualStyleBackColor = True
        '
        'ChkSkipVersionCheck
        '
        Me.ChkSkipVersionCheck.AutoSize = True
        Me.ChkSkipVersionCheck.Location = New System.Drawing.Point(14, 252)
        Me.ChkSkipVersionCheck.Name = "ChkSkipVersionCheck"
        Me.ChkSkipVersionCheck.Size = New System.Drawing.Size(300, 16)
        Me.ChkSkipVersionCheck.TabIndex = 10
        Me.ChkSkipVersionCheck.Text = "バージョンチェックを行わない"
        Me.ChkSkipVersionCheck.UseVisualStyleBackColor = True
        '
        'ChkSkipStartupLog
        '
        Me.ChkSkipStartupLog.AutoSize = True
        Me.ChkSkipStartupLog.Location = New System.Drawing.Point(14, 274)
        Me.ChkSkipStartupLog.Name = "ChkSkipStartupLog"
        Me.ChkSkipStartupLog.Size = New System.Drawing.Size(300, 16)
        Me.ChkSkipStartupLog.TabIndex = 11
        Me.ChkSkipStartupLog.Text = "起動ログを表示しない"
        Me.ChkSkipStartupLog.UseVisualStyleBackColor = True
        '
        'ChkSkipWizard
        '
        Me.ChkSkipWizard.AutoSize = True
        Me.ChkSkipWizard.Location = New System.Drawing.Point(14, 296)
        Me.ChkSkipWizard.Name = "ChkSkipWizard"
        Me.ChkSkipWizard.Size = New System.Drawing.Size(300, 16)
        Me.ChkSkipWizard.TabIndex = 12
        Me.ChkSkipWizard.Text = "クイックステップを表示しない"
        Me.ChkSkipWizard.UseVisualStyleBackColor = True
        '
        'ChkPdfHeiseiFont
        '
        Me.ChkPdfHeiseiFont.AutoSize = True
        Me.ChkPdfHeiseiFont.Location = New System.Drawing.Point(14, 318)
        Me.ChkPdfHeiseiFont.Name = "ChkPdfHeiseiFont"
        Me.ChkPdfHeiseiFont.Size = New System.Drawing.Size(300, 16)
        Me.ChkPdfHeiseiFont.TabIndex = 13
        Me.ChkPdfHeiseiFont.Text = "PDFに平成フォントを埋め込む"
        Me.ChkPdfHeiseiFont.UseVisualStyleBackColor = True
        '
        'ChkPreviewNoOpenOnDataLoad
        '
        Me.ChkPreviewNoOpenOnDataLoad.AutoSize = True
        Me.ChkPreviewNoOpenOnDataLoad.Location = New System.Drawing.Point(14, 340)
        Me.ChkPreviewNoOpenOnDataLoad.Name = "ChkPreviewNoOpenOnDataLoad"
        Me.ChkPreviewNoOpenOnDataLoad.Size = New System.Drawing.Size(300, 16)
        Me.ChkPreviewNoOpenOnDataLoad.TabIndex = 14
        Me.ChkPreviewNoOpenOnDataLoad.Text = "実データ読み込み時にプレビューを開かない"
        Me.ChkPreviewNoOpenOnDataLoad.UseVisualStyleBackColor = True
        '
        'BtnOK
        '
        Me.BtnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.BtnOK.Location = New System.Drawing.Point(196, 370)
        Me.BtnOK.Name = "BtnOK"
        Me.BtnOK.Size = New System.Drawing.Size(75, 23)
        Me.BtnOK.TabIndex = 15
        Me.BtnOK.Text = "OK"
        Me.BtnOK.UseVisualStyleBackColor = True
        '
        'BtnCancel
        '
        Me.BtnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.BtnCancel.Location = New System.Drawing.Point(277, 370)
        Me.BtnCancel.Name = "BtnCancel"
        Me.BtnCancel.Size = New System.Drawing.Size(75, 23)
        Me.BtnCancel.TabIndex = 16
        Me.BtnCancel.Text = "キャンセル"
        Me.BtnCancel.UseVisualStyleBackColor = True
        '
        'FmSetting
        '
        Me.AcceptButton = Me.BtnOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.BtnCancel
        Me.ClientSize = New System.Drawing.Size(364, 405)
        Me.Controls.Add(Me.LblScaleUnit)
        Me.Controls.Add(Me.CmbScaleUnit)
        Me.Controls.Add(Me.LblMarginTop)
        Me.Controls.Add(Me.NumMarginTop)
        Me.Controls.Add(Me.LblMarginBottom)
        Me.Controls.Add(Me.NumMarginBottom)
        Me.Controls.Add(Me.LblMarginLeft)
        Me.Controls.Add(Me.NumMarginLeft)
        Me.Controls.Add(Me.LblMarginRight)
        Me.Controls.Add(Me.NumMarginRight)
        Me.Controls.Add(Me.ChkTranslate)
        Me.Controls.Add(Me.ChkImeControl)
        Me.Controls.Add(Me.ChkIgnoreUnknownField)
        Me.Controls.Add(Me.ChkPreviewDataConfirm)
        Me.Controls.Add(Me.ChkPreviewDataAutoSave)
        Me.Controls.Add(Me.ChkSkipVersionCheck)
        Me.Controls.Add(Me.ChkSkipStartupLog)
        Me.Controls.Add(Me.ChkSkipWizard)
        Me.Controls.Add(Me.ChkPdfHeiseiFont)
        Me.Controls.Add(Me.ChkPreviewNoOpenOnDataLoad)
        Me.Controls.Add(Me.BtnOK)
        Me.Controls.Add(Me.BtnCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FmSetting"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "設定"
        CType(Me.NumMarginTop, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumMarginBottom, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumMarginLeft, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumMarginRight, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents LblScaleUnit As System.Windows.Forms.Label
    Friend WithEvents CmbScaleUnit As System.Windows.Forms.ComboBox
    Friend WithEvents LblMarginTop As System.Windows.Forms.Label
    Friend WithEvents NumMarginTop As System.Windows.Forms.NumericUpDown
    Friend WithEvents LblMarginBottom As System.Windows.Forms.Label
    Friend WithEvents NumMarginBottom As System.Windows.Forms.NumericUpDown
    Friend WithEvents LblMarginLeft As System.Windows.Forms.Label
    Friend WithEvents NumMarginLeft As System.Windows.Forms.NumericUpDown
    Friend WithEvents LblMarginRight As System.Windows.Forms.Label
    Friend WithEvents NumMarginRight As System.Windows.Forms.NumericUpDown
    Friend WithEvents ChkTranslate As System.Windows.Forms.CheckBox
    Friend WithEvents ChkImeControl As System.Windows.Forms.CheckBox
    Friend WithEvents ChkIgnoreUnknownField As System.Windows.Forms.CheckBox
    Friend WithEvents ChkPreviewDataConfirm As System.Windows.Forms.CheckBox
    Friend WithEvents ChkPreviewDataAutoSave As System.Windows.Forms.CheckBox
    Friend WithEvents ChkSkipVersionCheck As System.Windows.Forms.CheckBox
    Friend WithEvents ChkSkipStartupLog As System.Windows.Forms.CheckBox
    Friend WithEvents ChkSkipWizard As System.Windows.Forms.CheckBox
    Friend WithEvents ChkPdfHeiseiFont As System.Windows.Forms.CheckBox
    Friend WithEvents ChkPreviewNoOpenOnDataLoad As System.Windows.Forms.CheckBox
    Friend WithEvents BtnOK As System.Windows.Forms.Button
    Friend WithEvents BtnCancel As System.Windows.Forms.Button
End Class
