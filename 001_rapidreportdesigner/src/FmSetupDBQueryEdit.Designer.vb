<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FmSetupDBQueryEdit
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FmSetupDBQueryEdit))
        Me.BtnRecentQueries = New System.Windows.Forms.Button()
        Me.BtnLoad = New System.Windows.Forms.Button()
        Me.BtnSave = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.BtnBack = New System.Windows.Forms.Button()
        Me.TxtQuery = New System.Windows.Forms.TextBox()
        Me.BtnNext = New System.Windows.Forms.Button()
        Me.TblRecentQueries = New rapidreport.designer.UInputTable()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.LblProviderInfo = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'BtnRecentQueries
        '
        Me.BtnRecentQueries.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnRecentQueries.Location = New System.Drawing.Point(686, 30)
        Me.BtnRecentQueries.Name = "BtnRecentQueries"
        Me.BtnRecentQueries.Size = New System.Drawing.Size(86, 28)
        Me.BtnRecentQueries.TabIndex = 2
        Me.BtnRecentQueries.Text = "履歴を開く"
        Me.BtnRecentQueries.UseVisualStyleBackColor = True
        '
        'BtnLoad
        '
        Me.BtnLoad.FlatAppearance.BorderSize = 0
        Me.BtnLoad.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnLoad.Image = CType(resources.GetObject("BtnLoad.Image"), System.Drawing.Image)
        Me.BtnLoad.Location = New System.Drawing.Point(191, 28)
        Me.BtnLoad.Name = "BtnLoad"
        Me.BtnLoad.Size = New System.Drawing.Size(32, 32)
        Me.BtnLoad.TabIndex = 6
        Me.BtnLoad.TabStop = False
        Me.BtnLoad.UseVisualStyleBackColor = True
        '
        'BtnSave
        '
        Me.BtnSave.FlatAppearance.BorderSize = 0
        Me.BtnSave.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnSave.Image = CType(resources.GetObject("BtnSave.Image"), System.Drawing.Image)
        Me.BtnSave.Location = New System.Drawing.Point(153, 28)
        Me.BtnSave.Name = "BtnSave"
        Me.BtnSave.Size = New System.Drawing.Size(32, 32)
        Me.BtnSave.TabIndex = 5
        Me.BtnSave.TabStop = False
        Me.BtnSave.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(16, 42)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(130, 12)
        Me.Label2.TabIndex = 45
        Me.Label2.Text = "SQL文を入力してください。"
        '
        'BtnBack
        '
        Me.BtnBack.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnBack.Location = New System.Drawing.Point(526, 406)
        Me.BtnBack.Name = "BtnBack"
        Me.BtnBack.Size = New System.Drawing.Size(120, 23)
        Me.BtnBack.TabIndex = 4
        Me.BtnBack.Text = "戻る"
        Me.BtnBack.UseVisualStyleBackColor = True
        '
        'TxtQuery
        '
        Me.TxtQuery.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TxtQuery.Font = New System.Drawing.Font("ＭＳ ゴシック", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.TxtQuery.Location = New System.Drawing.Point(15, 63)
        Me.TxtQuery.Multiline = True
        Me.TxtQuery.Name = "TxtQuery"
        Me.TxtQuery.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TxtQuery.Size = New System.Drawing.Size(494, 337)
        Me.TxtQuery.TabIndex = 0
        '
        'BtnNext
        '
        Me.BtnNext.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnNext.Location = New System.Drawing.Point(652, 406)
        Me.BtnNext.Name = "BtnNext"
        Me.BtnNext.Size = New System.Drawing.Size(120, 23)
        Me.BtnNext.TabIndex = 1
        Me.BtnNext.Text = "次へ"
        Me.BtnNext.UseVisualStyleBackColor = True
        '
        'TblRecentQueries
        '
        Me.TblRecentQueries.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TblRecentQueries.BackColor = System.Drawing.Color.Black
        Me.TblRecentQueries.FixedCols = 0
        Me.TblRecentQueries.FocusField = Nothing
        Me.TblRecentQueries.Location = New System.Drawing.Point(516, 63)
        Me.TblRecentQueries.Name = "TblRecentQueries"
        Me.TblRecentQueries.NotSelectableCols = 0
        Me.TblRecentQueries.SelectRange = Nothing
        Me.TblRecentQueries.Size = New System.Drawing.Size(256, 337)
        Me.TblRecentQueries.StyleClass = Nothing
        Me.TblRecentQueries.TabIndex = 3
        Me.TblRecentQueries.TabStop = False
        Me.TblRecentQueries.Text = "UInputTable1"
        Me.TblRecentQueries.UndoBufferEnabled = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(17, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(47, 12)
        Me.Label1.TabIndex = 46
        Me.Label1.Text = "接続先："
        '
        'LblProviderInfo
        '
        Me.LblProviderInfo.AutoSize = True
        Me.LblProviderInfo.Location = New System.Drawing.Point(70, 9)
        Me.LblProviderInfo.Name = "LblProviderInfo"
        Me.LblProviderInfo.Size = New System.Drawing.Size(0, 12)
        Me.LblProviderInfo.TabIndex = 47
        '
        'FmSetupDBQueryEdit
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(784, 441)
        Me.Controls.Add(Me.LblProviderInfo)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.TblRecentQueries)
        Me.Controls.Add(Me.BtnRecentQueries)
        Me.Controls.Add(Me.BtnLoad)
        Me.Controls.Add(Me.BtnSave)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.BtnBack)
        Me.Controls.Add(Me.TxtQuery)
        Me.Controls.Add(Me.BtnNext)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "FmSetupDBQueryEdit"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "RapidReport Runner"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TblRecentQueries As UInputTable
    Friend WithEvents BtnRecentQueries As System.Windows.Forms.Button
    Friend WithEvents BtnLoad As System.Windows.Forms.Button
    Friend WithEvents BtnSave As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents BtnBack As System.Windows.Forms.Button
    Friend WithEvents TxtQuery As System.Windows.Forms.TextBox
    Friend WithEvents BtnNext As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents LblProviderInfo As System.Windows.Forms.Label
End Class
