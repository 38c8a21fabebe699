<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FmSetupEditCols
    Inherits teltarix.common.UForm

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FmSetupEditCols))
        Me.TblCols = New rapidreport.designer.UDataTableBase()
        Me.BtnBack = New System.Windows.Forms.Button()
        Me.BtnNext = New System.Windows.Forms.Button()
        Me.BtnRemoveCol = New System.Windows.Forms.Button()
        Me.BtnAddCol = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'TblCols
        '
        Me.TblCols.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TblCols.BackColor = System.Drawing.Color.Black
        Me.TblCols.FixedCols = 0
        Me.TblCols.FocusField = Nothing
        Me.TblCols.Location = New System.Drawing.Point(12, 57)
        Me.TblCols.Name = "TblCols"
        Me.TblCols.NotSelectableCols = 0
        Me.TblCols.SelectRange = Nothing
        Me.TblCols.Size = New System.Drawing.Size(360, 463)
        Me.TblCols.StyleClass = Nothing
        Me.TblCols.TabIndex = 2
        Me.TblCols.Text = "UDataTableBase1"
        Me.TblCols.UndoBufferEnabled = False
        '
        'BtnBack
        '
        Me.BtnBack.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnBack.Location = New System.Drawing.Point(126, 526)
        Me.BtnBack.Name = "BtnBack"
        Me.BtnBack.Size = New System.Drawing.Size(120, 23)
        Me.BtnBack.TabIndex = 4
        Me.BtnBack.Text = "戻る"
        Me.BtnBack.UseVisualStyleBackColor = True
        '
        'BtnNext
        '
        Me.BtnNext.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnNext.Location = New System.Drawing.Point(252, 526)
        Me.BtnNext.Name = "BtnNext"
        Me.BtnNext.Size = New System.Drawing.Size(120, 23)
        Me.BtnNext.TabIndex = 3
        Me.BtnNext.Text = "次へ"
        Me.BtnNext.UseVisualStyleBackColor = True
        '
        'BtnRemoveCol
        '
        Me.BtnRemoveCol.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.BtnRemoveCol.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnRemoveCol.Location = New System.Drawing.Point(138, 28)
        Me.BtnRemoveCol.Name = "BtnRemoveCol"
        Me.BtnRemoveCol.Size = New System.Drawing.Size(120, 23)
        Me.BtnRemoveCol.TabIndex = 1
        Me.BtnRemoveCol.Text = "削除"
        Me.BtnRemoveCol.UseVisualStyleBackColor = True
        '
        'BtnAddCol
        '
        Me.BtnAddCol.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.BtnAddCol.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnAddCol.Location = New System.Drawing.Point(12, 28)
        Me.BtnAddCol.Name = "BtnAddCol"
        Me.BtnAddCol.Size = New System.Drawing.Size(120, 23)
        Me.BtnAddCol.TabIndex = 0
        Me.BtnAddCol.Text = "追加"
        Me.BtnAddCol.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(213, 12)
        Me.Label1.TabIndex = 5
        Me.Label1.Text = "帳票に出力するデータ列を設定してください。"
        '
        'FmSetupEditCols
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(384, 561)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.BtnRemoveCol)
        Me.Controls.Add(Me.BtnAddCol)
        Me.Controls.Add(Me.BtnBack)
        Me.Controls.Add(Me.BtnNext)
        Me.Controls.Add(Me.TblCols)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "FmSetupEditCols"
        Me.Text = "RapidReport Runner"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TblCols As UDataTableBase
    Friend WithEvents BtnBack As System.Windows.Forms.Button
    Friend WithEvents BtnNext As System.Windows.Forms.Button
    Friend WithEvents BtnRemoveCol As System.Windows.Forms.Button
    Friend WithEvents BtnAddCol As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
End Class
