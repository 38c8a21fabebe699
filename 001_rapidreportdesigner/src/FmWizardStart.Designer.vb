<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FmWizardStart
    Inherits teltarix.common.UForm

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()>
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
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.LblGuide = New System.Windows.Forms.Label()
        Me.BtnBlank = New System.Windows.Forms.Button()
        Me.BtnSingle = New System.Windows.Forms.Button()
        Me.BtnMulti = New System.Windows.Forms.Button()
        Me.BtnImportXlsx = New System.Windows.Forms.Button()
        Me.BtnCancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'LblGuide
        '
        Me.LblGuide.Location = New System.Drawing.Point(12, 12)
        Me.LblGuide.Name = "LblGuide"
        Me.LblGuide.Size = New System.Drawing.Size(420, 24)
        Me.LblGuide.TabIndex = 0
        Me.LblGuide.Text = "作成する帳票の形式を選んでください。"
        '
        'BtnBlank
        '
        Me.BtnBlank.Location = New System.Drawing.Point(14, 44)
        Me.BtnBlank.Name = "BtnBlank"
        Me.BtnBlank.Size = New System.Drawing.Size(418, 40)
        Me.BtnBlank.TabIndex = 1
        Me.BtnBlank.Text = "空白から作成"
        Me.BtnBlank.UseVisualStyleBackColor = True
        '
        'BtnSingle
        '
        Me.BtnSingle.Location = New System.Drawing.Point(14, 90)
        Me.BtnSingle.Name = "BtnSingle"
        Me.BtnSingle.Size = New System.Drawing.Size(418, 40)
        Me.BtnSingle.TabIndex = 2
        Me.BtnSingle.Text = "単票形式（1件を1ページに）"
        Me.BtnSingle.UseVisualStyleBackColor = True
        '
        'BtnMulti
        '
        Me.BtnMulti.Location = New System.Drawing.Point(14, 136)
        Me.BtnMulti.Name = "BtnMulti"
        Me.BtnMulti.Size = New System.Drawing.Size(418, 40)
        Me.BtnMulti.TabIndex = 3
        Me.BtnMulti.Text = "一覧表形式（複数件を1ページに）"
        Me.BtnMulti.UseVisualStyleBackColor = True
        '
        'BtnImportXlsx
        '
        Me.BtnImportXlsx.Location = New System.Drawing.Point(14, 182)
        Me.BtnImportXlsx.Name = "BtnImportXlsx"
        Me.BtnImportXlsx.Size = New System.Drawing.Size(418, 40)
        Me.BtnImportXlsx.TabIndex = 4
        Me.BtnImportXlsx.Text = "Excelファイル(xlsx)から取込"
        Me.BtnImportXlsx.UseVisualStyleBackColor = True
        '
        'BtnCancel
        '
        Me.BtnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.BtnCancel.Location = New System.Drawing.Point(312, 238)
        Me.BtnCancel.Name = "BtnCancel"
        Me.BtnCancel.Size = New System.Drawing.Size(120, 30)
        Me.BtnCancel.TabIndex = 5
        Me.BtnCancel.Text = "キャンセル"
        Me.BtnCancel.UseVisualStyleBackColor = True
        '
        'FmWizardStart
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.BtnCancel
        Me.ClientSize = New System.Drawing.Size(444, 280)
        Me.Controls.Add(Me.LblGuide)
        Me.Controls.Add(Me.BtnBlank)
        Me.Controls.Add(Me.BtnSingle)
        Me.Controls.Add(Me.BtnMulti)
        Me.Controls.Add(Me.BtnImportXlsx)
        Me.Controls.Add(Me.BtnCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FmWizardStart"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "帳票デザイン 新規作成"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents LblGuide As System.Windows.Forms.Label
    Friend WithEvents BtnBlank As System.Windows.Forms.Button
    Friend WithEvents BtnSingle As System.Windows.Forms.Button
    Friend WithEvents BtnMulti As System.Windows.Forms.Button
    Friend WithEvents BtnImportXlsx As System.Windows.Forms.Button
    Friend WithEvents BtnCancel As System.Windows.Forms.Button
End Class
