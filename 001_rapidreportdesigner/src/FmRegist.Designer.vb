<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FmRegist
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
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.TxtToken = New System.Windows.Forms.TextBox()
        Me.BtnRegist = New System.Windows.Forms.Button()
        Me.BtnClose = New System.Windows.Forms.Button()
        Me.LblMessage = New System.Windows.Forms.Label()
        Me.TxtSerialNo = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.LblVersion = New System.Windows.Forms.Label()
        Me.BtnUpdateCheck = New System.Windows.Forms.Button()
        Me.SuspendLayout
        '
        'TxtToken
        '
        Me.TxtToken.Location = New System.Drawing.Point(103, 163)
        Me.TxtToken.Margin = New System.Windows.Forms.Padding(4)
        Me.TxtToken.Name = "TxtToken"
        Me.TxtToken.Size = New System.Drawing.Size(270, 19)
        Me.TxtToken.TabIndex = 1
        '
        'BtnRegist
        '
        Me.BtnRegist.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.BtnRegist.Enabled = false
        Me.BtnRegist.Location = New System.Drawing.Point(377, 161)
        Me.BtnRegist.Margin = New System.Windows.Forms.Padding(4)
        Me.BtnRegist.Name = "BtnRegist"
        Me.BtnRegist.Size = New System.Drawing.Size(94, 24)
        Me.BtnRegist.TabIndex = 2
        Me.BtnRegist.Text = "登録"
        Me.BtnRegist.UseVisualStyleBackColor = true
        '
        'BtnClose
        '
        Me.BtnClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.BtnClose.Location = New System.Drawing.Point(276, 219)
        Me.BtnClose.Margin = New System.Windows.Forms.Padding(4)
        Me.BtnClose.Name = "BtnClose"
        Me.BtnClose.Size = New System.Drawing.Size(195, 29)
        Me.BtnClose.TabIndex = 3
        Me.BtnClose.Text = "閉じる"
        Me.BtnClose.UseVisualStyleBackColor = true
        '
        'LblMessage
        '
        Me.LblMessage.AutoSize = true
        Me.LblMessage.Location = New System.Drawing.Point(15, 68)
        Me.LblMessage.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.LblMessage.Name = "LblMessage"
        Me.LblMessage.Size = New System.Drawing.Size(11, 12)
        Me.LblMessage.TabIndex = 4
        Me.LblMessage.Text = "#"
        '
        'TxtSerialNo
        '
        Me.TxtSerialNo.Location = New System.Drawing.Point(103, 135)
        Me.TxtSerialNo.Margin = New System.Windows.Forms.Padding(4)
        Me.TxtSerialNo.MaxLength = 12
        Me.TxtSerialNo.Name = "TxtSerialNo"
        Me.TxtSerialNo.Size = New System.Drawing.Size(270, 19)
        Me.TxtSerialNo.TabIndex = 0
        '
        'Label3
        '
        Me.Label3.AutoSize = true
        Me.Label3.Location = New System.Drawing.Point(40, 138)
        Me.Label3.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(55, 12)
        Me.Label3.TabIndex = 6
        Me.Label3.Text = "シリアルNo"
        '
        'Label4
        '
        Me.Label4.AutoSize = true
        Me.Label4.Location = New System.Drawing.Point(25, 166)
        Me.Label4.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(70, 12)
        Me.Label4.TabIndex = 6
        Me.Label4.Text = "ライセンスキー"
        '
        'LblVersion
        '
        Me.LblVersion.AutoSize = true
        Me.LblVersion.Location = New System.Drawing.Point(15, 20)
        Me.LblVersion.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.LblVersion.Name = "LblVersion"
        Me.LblVersion.Size = New System.Drawing.Size(11, 12)
        Me.LblVersion.TabIndex = 4
        Me.LblVersion.Text = "#"
        '
        'BtnUpdateCheck
        '
        Me.BtnUpdateCheck.Location = New System.Drawing.Point(276, 12)
        Me.BtnUpdateCheck.Margin = New System.Windows.Forms.Padding(4)
        Me.BtnUpdateCheck.Name = "BtnUpdateCheck"
        Me.BtnUpdateCheck.Size = New System.Drawing.Size(195, 29)
        Me.BtnUpdateCheck.TabIndex = 4
        Me.BtnUpdateCheck.Text = "更新確認"
        Me.BtnUpdateCheck.UseVisualStyleBackColor = true
        '
        'FmRegist
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.ClientSize = New System.Drawing.Size(484, 261)
        Me.ControlBox = false
        Me.Controls.Add(Me.BtnUpdateCheck)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.TxtSerialNo)
        Me.Controls.Add(Me.LblVersion)
        Me.Controls.Add(Me.LblMessage)
        Me.Controls.Add(Me.BtnClose)
        Me.Controls.Add(Me.BtnRegist)
        Me.Controls.Add(Me.TxtToken)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.KeyPreview = true
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.Name = "FmRegist"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "登録"
        Me.ResumeLayout(false)
        Me.PerformLayout

End Sub
    Friend WithEvents TxtToken As System.Windows.Forms.TextBox
    Friend WithEvents BtnRegist As System.Windows.Forms.Button
    Friend WithEvents BtnClose As System.Windows.Forms.Button
    Friend WithEvents LblMessage As System.Windows.Forms.Label
    Friend WithEvents TxtSerialNo As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents LblVersion As System.Windows.Forms.Label
    Friend WithEvents BtnUpdateCheck As System.Windows.Forms.Button
End Class
