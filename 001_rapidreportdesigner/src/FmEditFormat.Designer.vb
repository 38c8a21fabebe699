<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FmEditFormat
    Inherits System.Windows.Forms.Form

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
        Me.Label1 = New System.Windows.Forms.Label()
        Me.TxtFormat = New System.Windows.Forms.TextBox()
        Me.LstFormats = New System.Windows.Forms.ListBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.LblSample = New System.Windows.Forms.Label()
        Me.BtnOk = New System.Windows.Forms.Button()
        Me.BtnCancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 15)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(29, 12)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "書式"
        '
        'TxtFormat
        '
        Me.TxtFormat.ImeMode = System.Windows.Forms.ImeMode.Disable
        Me.TxtFormat.Location = New System.Drawing.Point(60, 12)
        Me.TxtFormat.Name = "TxtFormat"
        Me.TxtFormat.Size = New System.Drawing.Size(252, 19)
        Me.TxtFormat.TabIndex = 1
        '
        'LstFormats
        '
        Me.LstFormats.FormattingEnabled = True
        Me.LstFormats.ItemHeight = 12
        Me.LstFormats.Location = New System.Drawing.Point(60, 40)
        Me.LstFormats.Name = "LstFormats"
        Me.LstFormats.Size = New System.Drawing.Size(252, 124)
        Me.LstFormats.TabIndex = 2
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 176)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(29, 12)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "表示例"
        '
        'LblSample
        '
        Me.LblSample.Location = New System.Drawing.Point(60, 176)
        Me.LblSample.Name = "LblSample"
        Me.LblSample.Size = New System.Drawing.Size(252, 30)
        Me.LblSample.TabIndex = 4
        '
        'BtnOk
        '
        Me.BtnOk.Location = New System.Drawing.Point(110, 214)
        Me.BtnOk.Name = "BtnOk"
        Me.BtnOk.Size = New System.Drawing.Size(98, 28)
        Me.BtnOk.TabIndex = 5
        Me.BtnOk.Text = "OK"
        Me.BtnOk.UseVisualStyleBackColor = True
        '
        'BtnCancel
        '
        Me.BtnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.BtnCancel.Location = New System.Drawing.Point(214, 214)
        Me.BtnCancel.Name = "BtnCancel"
        Me.BtnCancel.Size = New System.Drawing.Size(98, 28)
        Me.BtnCancel.TabIndex = 6
        Me.BtnCancel.Text = "キャンセル"
        Me.BtnCancel.UseVisualStyleBackColor = True
        '
        'FmEditFormat
        '
        Me.AcceptButton = Me.BtnOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.BtnCancel
        Me.ClientSize = New System.Drawing.Size(324, 254)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.TxtFormat)
        Me.Controls.Add(Me.LstFormats)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.LblSample)
        Me.Controls.Add(Me.BtnOk)
        Me.Controls.Add(Me.BtnCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FmEditFormat"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "書式の設定"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents TxtFormat As System.Windows.Forms.TextBox
    Friend WithEvents LstFormats As System.Windows.Forms.ListBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents LblSample As System.Windows.Forms.Label
    Friend WithEvents BtnOk As System.Windows.Forms.Button
    Friend WithEvents BtnCancel As System.Windows.Forms.Button
End Class
