<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FmWizardSetUp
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FmWizardSetUp))
        Me.BtnBack = New System.Windows.Forms.Button()
        Me.BtnNext = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.TxtTitle = New System.Windows.Forms.TextBox()
        Me.ChkLandscape = New System.Windows.Forms.CheckBox()
        Me.CmbPaperType = New System.Windows.Forms.ComboBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.GrpSimpleMode = New System.Windows.Forms.GroupBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.ChkSimpleMode = New System.Windows.Forms.CheckBox()
        Me.GrpSimpleMode.SuspendLayout()
        Me.SuspendLayout()
        '
        'BtnBack
        '
        Me.BtnBack.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnBack.Location = New System.Drawing.Point(226, 430)
        Me.BtnBack.Name = "BtnBack"
        Me.BtnBack.Size = New System.Drawing.Size(210, 30)
        Me.BtnBack.TabIndex = 5
        Me.BtnBack.Text = "戻る"
        Me.BtnBack.UseVisualStyleBackColor = True
        '
        'BtnNext
        '
        Me.BtnNext.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnNext.Location = New System.Drawing.Point(442, 430)
        Me.BtnNext.Name = "BtnNext"
        Me.BtnNext.Size = New System.Drawing.Size(210, 30)
        Me.BtnNext.TabIndex = 4
        Me.BtnNext.Text = "次へ"
        Me.BtnNext.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(41, 60)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(72, 12)
        Me.Label1.TabIndex = 7
        Me.Label1.Text = "帳票の見出し"
        '
        'TxtTitle
        '
        Me.TxtTitle.Location = New System.Drawing.Point(121, 57)
        Me.TxtTitle.Name = "TxtTitle"
        Me.TxtTitle.Size = New System.Drawing.Size(420, 19)
        Me.TxtTitle.TabIndex = 0
        '
        'ChkLandscape
        '
        Me.ChkLandscape.AutoSize = True
        Me.ChkLandscape.Location = New System.Drawing.Point(121, 108)
        Me.ChkLandscape.Name = "ChkLandscape"
        Me.ChkLandscape.Size = New System.Drawing.Size(57, 16)
        Me.ChkLandscape.TabIndex = 2
        Me.ChkLandscape.Text = "横向き"
        Me.ChkLandscape.UseVisualStyleBackColor = True
        '
        'CmbPaperType
        '
        Me.CmbPaperType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CmbPaperType.FormattingEnabled = True
        Me.CmbPaperType.Location = New System.Drawing.Point(121, 82)
        Me.CmbPaperType.Name = "CmbPaperType"
        Me.CmbPaperType.Size = New System.Drawing.Size(121, 20)
        Me.CmbPaperType.TabIndex = 1
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(41, 109)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(50, 12)
        Me.Label3.TabIndex = 13
        Me.Label3.Text = "用紙向き"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(41, 85)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(58, 12)
        Me.Label2.TabIndex = 12
        Me.Label2.Text = "用紙サイズ"
        '
        'GrpSimpleMode
        '
        Me.GrpSimpleMode.Controls.Add(Me.Label4)
        Me.GrpSimpleMode.Controls.Add(Me.ChkSimpleMode)
        Me.GrpSimpleMode.Location = New System.Drawing.Point(43, 150)
        Me.GrpSimpleMode.Name = "GrpSimpleMode"
        Me.GrpSimpleMode.Size = New System.Drawing.Size(570, 80)
        Me.GrpSimpleMode.TabIndex = 3
        Me.GrpSimpleMode.TabStop = False
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(6, 53)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(469, 12)
        Me.Label4.TabIndex = 1
        Me.Label4.Text = "紙に印刷することを目的とするのではなく、Excelシートを出力するのに適したレイアウトを生成します。" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        '
        'ChkSimpleMode
        '
        Me.ChkSimpleMode.AutoSize = True
        Me.ChkSimpleMode.Location = New System.Drawing.Point(6, 22)
        Me.ChkSimpleMode.Name = "ChkSimpleMode"
        Me.ChkSimpleMode.Size = New System.Drawing.Size(102, 16)
        Me.ChkSimpleMode.TabIndex = 0
        Me.ChkSimpleMode.Text = "Excelシート向け"
        Me.ChkSimpleMode.UseVisualStyleBackColor = True
        '
        'FmWizardSetUp
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(664, 472)
        Me.Controls.Add(Me.GrpSimpleMode)
        Me.Controls.Add(Me.ChkLandscape)
        Me.Controls.Add(Me.CmbPaperType)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.TxtTitle)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.BtnBack)
        Me.Controls.Add(Me.BtnNext)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "FmWizardSetUp"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "新しい帳票"
        Me.GrpSimpleMode.ResumeLayout(False)
        Me.GrpSimpleMode.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents BtnBack As Button
    Friend WithEvents BtnNext As Button
    Friend WithEvents Label1 As Label
    Friend WithEvents TxtTitle As TextBox
    Friend WithEvents ChkLandscape As CheckBox
    Friend WithEvents CmbPaperType As ComboBox
    Friend WithEvents Label3 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents GrpSimpleMode As GroupBox
    Friend WithEvents Label4 As Label
    Friend WithEvents ChkSimpleMode As CheckBox
End Class
