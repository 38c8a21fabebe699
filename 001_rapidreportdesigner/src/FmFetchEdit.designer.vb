<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FmFetchEdit
    Inherits FmFetch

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
    'コード エディタを使って change する事はできません。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.BtnRemoveRecord = New System.Windows.Forms.Button()
        Me.BtnCopyRecord = New System.Windows.Forms.Button()
        Me.BtnAddRecord = New System.Windows.Forms.Button()
        Me.TblData = New rapidreport.designer.UDataTable()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.LblCaption = New System.Windows.Forms.Label()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'BtnRemoveRecord
        '
        Me.BtnRemoveRecord.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnRemoveRecord.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.BtnRemoveRecord.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.BtnRemoveRecord.Location = New System.Drawing.Point(1121, 71)
        Me.BtnRemoveRecord.Name = "BtnRemoveRecord"
        Me.BtnRemoveRecord.Size = New System.Drawing.Size(51, 23)
        Me.BtnRemoveRecord.TabIndex = 21
        Me.BtnRemoveRecord.Text = "行削除"
        Me.BtnRemoveRecord.UseVisualStyleBackColor = True
        '
        'BtnCopyRecord
        '
        Me.BtnCopyRecord.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnCopyRecord.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.BtnCopyRecord.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.BtnCopyRecord.Location = New System.Drawing.Point(1065, 71)
        Me.BtnCopyRecord.Name = "BtnCopyRecord"
        Me.BtnCopyRecord.Size = New System.Drawing.Size(51, 23)
        Me.BtnCopyRecord.TabIndex = 20
        Me.BtnCopyRecord.Text = "行複製"
        Me.BtnCopyRecord.UseVisualStyleBackColor = True
        '
        'BtnAddRecord
        '
        Me.BtnAddRecord.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnAddRecord.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.BtnAddRecord.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.BtnAddRecord.Location = New System.Drawing.Point(987, 71)
        Me.BtnAddRecord.Name = "BtnAddRecord"
        Me.BtnAddRecord.Size = New System.Drawing.Size(73, 23)
        Me.BtnAddRecord.TabIndex = 19
        Me.BtnAddRecord.Text = "行追加 | +"
        Me.BtnAddRecord.UseVisualStyleBackColor = True
        '
        'TblData
        '
        Me.TblData.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.TblData.BackColor = System.Drawing.Color.Black
        Me.TblData.FixedCols = 0
        Me.TblData.FocusField = Nothing
        Me.TblData.Location = New System.Drawing.Point(12, 100)
        Me.TblData.Name = "TblData"
        Me.TblData.NotSelectableCols = 0
        Me.TblData.SelectRange = Nothing
        Me.TblData.Size = New System.Drawing.Size(1160, 313)
        Me.TblData.StyleClass = Nothing
        Me.TblData.TabIndex = 22
        Me.TblData.Text = "UDataTable1"
        Me.TblData.UndoBufferEnabled = False
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(12, 82)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(191, 14)
        Me.Label1.TabIndex = 118
        Me.Label1.Text = "帳票に渡すデータを編集してください。"
        '
        'GroupBox1
        '
        Me.GroupBox1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.LblCaption)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 27)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(1160, 30)
        Me.GroupBox1.TabIndex = 119
        Me.GroupBox1.TabStop = False
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(6, 12)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(85, 12)
        Me.Label3.TabIndex = 110
        Me.Label3.Text = "帳票の見出し："
        '
        'LblCaption
        '
        Me.LblCaption.Location = New System.Drawing.Point(97, 12)
        Me.LblCaption.Name = "LblCaption"
        Me.LblCaption.Size = New System.Drawing.Size(1057, 14)
        Me.LblCaption.TabIndex = 111
        '
        'FmFetchEdit
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1184, 461)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.BtnRemoveRecord)
        Me.Controls.Add(Me.BtnCopyRecord)
        Me.Controls.Add(Me.BtnAddRecord)
        Me.Controls.Add(Me.TblData)
        Me.Name = "FmFetchEdit"
        Me.Controls.SetChildIndex(Me.TblData, 0)
        Me.Controls.SetChildIndex(Me.BtnAddRecord, 0)
        Me.Controls.SetChildIndex(Me.BtnCopyRecord, 0)
        Me.Controls.SetChildIndex(Me.BtnRemoveRecord, 0)
        Me.Controls.SetChildIndex(Me.Label1, 0)
        Me.Controls.SetChildIndex(Me.GroupBox1, 0)
        Me.GroupBox1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents BtnRemoveRecord As Button
    Friend WithEvents BtnCopyRecord As Button
    Friend WithEvents BtnAddRecord As Button
    Friend WithEvents TblData As UDataTable
    Friend WithEvents Label1 As Label
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents Label3 As Label
    Friend WithEvents LblCaption As Label
End Class
