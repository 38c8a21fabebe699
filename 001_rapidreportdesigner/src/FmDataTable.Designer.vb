<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FmDataTable
    Inherits teltarix.common.UForm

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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FmDataTable))
        Me.ChkAll = New System.Windows.Forms.CheckBox()
        Me.BtnOK = New System.Windows.Forms.Button()
        Me.BtnCancel = New System.Windows.Forms.Button()
        Me.TblData = New rapidreport.designer.UInputTable()
        Me.BtnExportData = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'ChkAll
        '
        Me.ChkAll.AutoSize = True
        Me.ChkAll.Location = New System.Drawing.Point(12, 8)
        Me.ChkAll.Name = "ChkAll"
        Me.ChkAll.Size = New System.Drawing.Size(69, 16)
        Me.ChkAll.TabIndex = 1
        Me.ChkAll.TabStop = False
        Me.ChkAll.Text = "全て選択"
        Me.ChkAll.UseVisualStyleBackColor = True
        '
        'BtnOK
        '
        Me.BtnOK.Location = New System.Drawing.Point(766, 566)
        Me.BtnOK.Name = "BtnOK"
        Me.BtnOK.Size = New System.Drawing.Size(100, 23)
        Me.BtnOK.TabIndex = 2
        Me.BtnOK.Text = "OK"
        Me.BtnOK.UseVisualStyleBackColor = True
        '
        'BtnCancel
        '
        Me.BtnCancel.Location = New System.Drawing.Point(872, 566)
        Me.BtnCancel.Name = "BtnCancel"
        Me.BtnCancel.Size = New System.Drawing.Size(100, 23)
        Me.BtnCancel.TabIndex = 3
        Me.BtnCancel.Text = "キャンセル"
        Me.BtnCancel.UseVisualStyleBackColor = True
        '
        'TblData
        '
        Me.TblData.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.TblData.BackColor = System.Drawing.Color.Black
        Me.TblData.FixedCols = 0
        Me.TblData.FocusField = Nothing
        Me.TblData.Location = New System.Drawing.Point(12, 30)
        Me.TblData.Name = "TblData"
        Me.TblData.NotSelectableCols = 0
        Me.TblData.SelectRange = Nothing
        Me.TblData.Size = New System.Drawing.Size(960, 530)
        Me.TblData.StyleClass = Nothing
        Me.TblData.TabIndex = 0
        Me.TblData.Text = "UInputTable1"
        Me.TblData.UndoBufferEnabled = False
        '
        'BtnExportData
        '
        Me.BtnExportData.Location = New System.Drawing.Point(12, 566)
        Me.BtnExportData.Name = "BtnExportData"
        Me.BtnExportData.Size = New System.Drawing.Size(184, 23)
        Me.BtnExportData.TabIndex = 4
        Me.BtnExportData.TabStop = False
        Me.BtnExportData.Text = "データをファイルに保存"
        Me.BtnExportData.UseVisualStyleBackColor = True
        '
        'FmDataTable
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(984, 601)
        Me.Controls.Add(Me.BtnExportData)
        Me.Controls.Add(Me.BtnCancel)
        Me.Controls.Add(Me.BtnOK)
        Me.Controls.Add(Me.ChkAll)
        Me.Controls.Add(Me.TblData)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "FmDataTable"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "データ確認"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents TblData As rapidreport.designer.UInputTable
    Friend WithEvents ChkAll As System.Windows.Forms.CheckBox
    Friend WithEvents BtnOK As System.Windows.Forms.Button
    Friend WithEvents BtnCancel As System.Windows.Forms.Button
    Friend WithEvents BtnExportData As Button
End Class
