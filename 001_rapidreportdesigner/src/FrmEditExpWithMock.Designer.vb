<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmEditExpWithMock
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

    'Windows フォーム デザイナで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナで必要です。
    'Windows フォーム デザイナを使用して変更できます。  
    'コード エディタを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.LblExp = New System.Windows.Forms.Label()
        Me.TxtExp = New System.Windows.Forms.TextBox()
        Me.LblMock = New System.Windows.Forms.Label()
        Me.TxtMock = New System.Windows.Forms.TextBox()
        Me.LblField = New System.Windows.Forms.Label()
        Me.LstField = New System.Windows.Forms.ListBox()
        Me.LblMethod = New System.Windows.Forms.Label()
        Me.LstMethod = New System.Windows.Forms.ListBox()
        Me.LblOperator = New System.Windows.Forms.Label()
        Me.LstOperator = New System.Windows.Forms.ListBox()
        Me.TxtHelp = New System.Windows.Forms.TextBox()
        Me.BtnCancel = New UButton()
        Me.BtnOK = New UButton()
        Me.SuspendLayout()
        '
        'LblExp
        '
        Me.LblExp.AutoSize = True
        Me.LblExp.Location = New System.Drawing.Point(9, 9)
        Me.LblExp.Name = "LblExp"
        Me.LblExp.Size = New System.Drawing.Size(17, 12)
        Me.LblExp.TabIndex = 10
        Me.LblExp.Text = "式"
        '
        'TxtExp
        '
        Me.TxtExp.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TxtExp.Font = New System.Drawing.Font("ＭＳ ゴシック", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.TxtExp.ImeMode = System.Windows.Forms.ImeMode.Off
        Me.TxtExp.Location = New System.Drawing.Point(80, 6)
        Me.TxtExp.Name = "TxtExp"
        Me.TxtExp.Size = New System.Drawing.Size(488, 20)
        Me.TxtExp.TabIndex = 0
        '
        'LblMock
        '
        Me.LblMock.AutoSize = True
        Me.LblMock.Location = New System.Drawing.Point(9, 35)
        Me.LblMock.Name = "LblMock"
        Me.LblMock.Size = New System.Drawing.Size(53, 12)
        Me.LblMock.TabIndex = 11
        Me.LblMock.Text = "表示見本"
        '
        'TxtMock
        '
        Me.TxtMock.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TxtMock.Location = New System.Drawing.Point(80, 32)
        Me.TxtMock.Name = "TxtMock"
        Me.TxtMock.Size = New System.Drawing.Size(488, 19)
        Me.TxtMock.TabIndex = 1
        '
        'LblField
        '
        Me.LblField.AutoSize = True
        Me.LblField.Location = New System.Drawing.Point(9, 62)
        Me.LblField.Name = "LblField"
        Me.LblField.Size = New System.Drawing.Size(41, 12)
        Me.LblField.TabIndex = 12
        Me.LblField.Text = "フィールド"
        '
        'LstField
        '
        Me.LstField.IntegralHeight = False
        Me.LstField.ItemHeight = 12
        Me.LstField.Location = New System.Drawing.Point(11, 77)
        Me.LstField.Name = "LstField"
        Me.LstField.Size = New System.Drawing.Size(180, 160)
        Me.LstField.TabIndex = 2
        '
        'LblMethod
        '
        Me.LblMethod.AutoSize = True
        Me.LblMethod.Location = New System.Drawing.Point(197, 62)
        Me.LblMethod.Name = "LblMethod"
        Me.LblMethod.Size = New System.Drawing.Size(41, 12)
        Me.LblMethod.TabIndex = 13
        Me.LblMethod.Text = "メソッド"
        '
        'LstMethod
        '
        Me.LstMethod.IntegralHeight = False
        Me.LstMethod.ItemHeight = 12
        Me.LstMethod.Location = New System.Drawing.Point(199, 77)
        Me.LstMethod.Name = "LstMethod"
        Me.LstMethod.Size = New System.Drawing.Size(180, 160)
        Me.LstMethod.TabIndex = 3
        '
        'LblOperator
        '
        Me.LblOperator.AutoSize = True
        Me.LblOperator.Location = New System.Drawing.Point(385, 62)
        Me.LblOperator.Name = "LblOperator"
        Me.LblOperator.Size = New System.Drawing.Size(53, 12)
        Me.LblOperator.TabIndex = 14
        Me.LblOperator.Text = "オペレータ"
        '
        'LstOperator
        '
        Me.LstOperator.IntegralHeight = False
        Me.LstOperator.ItemHeight = 12
        Me.LstOperator.Location = New System.Drawing.Point(387, 77)
        Me.LstOperator.Name = "LstOperator"
        Me.LstOperator.Size = New System.Drawing.Size(180, 160)
        Me.LstOperator.TabIndex = 4
        '
        'TxtHelp
        '
        Me.TxtHelp.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TxtHelp.Location = New System.Drawing.Point(11, 243)
        Me.TxtHelp.Multiline = True
        Me.TxtHelp.Name = "TxtHelp"
        Me.TxtHelp.ReadOnly = True
        Me.TxtHelp.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TxtHelp.Size = New System.Drawing.Size(556, 70)
        Me.TxtHelp.TabIndex = 5
        Me.TxtHelp.TabStop = False
        '
        'BtnCancel
        '
        Me.BtnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnCancel.Location = New System.Drawing.Point(468, 319)
        Me.BtnCancel.Name = "BtnCancel"
        Me.BtnCancel.Size = New System.Drawing.Size(99, 23)
        Me.BtnCancel.StyleClass = Nothing
        Me.BtnCancel.TabIndex = 7
        Me.BtnCancel.Text = "キャンセル"
        Me.BtnCancel.UseVisualStyleBackColor = True
        '
        'BtnOK
        '
        Me.BtnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnOK.Location = New System.Drawing.Point(363, 319)
        Me.BtnOK.Name = "BtnOK"
        Me.BtnOK.Size = New System.Drawing.Size(99, 23)
        Me.BtnOK.StyleClass = Nothing
        Me.BtnOK.TabIndex = 6
        Me.BtnOK.Text = "OK"
        Me.BtnOK.UseVisualStyleBackColor = True
        '
        'FrmEditExpWithMock
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(579, 350)
        Me.ControlBox = False
        Me.Controls.Add(Me.LblExp)
        Me.Controls.Add(Me.TxtExp)
        Me.Controls.Add(Me.LblMock)
        Me.Controls.Add(Me.TxtMock)
        Me.Controls.Add(Me.LblField)
        Me.Controls.Add(Me.LstField)
        Me.Controls.Add(Me.LblMethod)
        Me.Controls.Add(Me.LstMethod)
        Me.Controls.Add(Me.LblOperator)
        Me.Controls.Add(Me.LstOperator)
        Me.Controls.Add(Me.TxtHelp)
        Me.Controls.Add(Me.BtnCancel)
        Me.Controls.Add(Me.BtnOK)
        Me.KeyPreview = True
        Me.Name = "FrmEditExpWithMock"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "式編集"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents LblExp As System.Windows.Forms.Label
    Friend WithEvents TxtExp As System.Windows.Forms.TextBox
    Friend WithEvents LblMock As System.Windows.Forms.Label
    Friend WithEvents TxtMock As System.Windows.Forms.TextBox
    Friend WithEvents LblField As System.Windows.Forms.Label
    Friend WithEvents LstField As System.Windows.Forms.ListBox
    Friend WithEvents LblMethod As System.Windows.Forms.Label
    Friend WithEvents LstMethod As System.Windows.Forms.ListBox
    Friend WithEvents LblOperator As System.Windows.Forms.Label
    Friend WithEvents LstOperator As System.Windows.Forms.ListBox
    Friend WithEvents TxtHelp As System.Windows.Forms.TextBox
    Friend WithEvents BtnOK As UButton
    Friend WithEvents BtnCancel As UButton
End Class
