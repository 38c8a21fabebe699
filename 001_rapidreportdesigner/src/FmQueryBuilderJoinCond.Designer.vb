<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FmQueryBuilderJoinCond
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

    'Windows フォーム デザイナで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナで必要です。
    'Windows フォーム デザイナを使用して変更できます。  
    'コード エディタを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.LblCaption = New System.Windows.Forms.Label()
        Me.RdoOuter = New System.Windows.Forms.RadioButton()
        Me.RdoInner = New System.Windows.Forms.RadioButton()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.CmbCol = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.CmbRef = New System.Windows.Forms.ComboBox()
        Me.BtnAdd = New System.Windows.Forms.Button()
        Me.BtnRemove = New System.Windows.Forms.Button()
        Me.LstConds = New System.Windows.Forms.ListBox()
        Me.BtnBack = New System.Windows.Forms.Button()
        Me.BtnNext = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'LblCaption
        '
        Me.LblCaption.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LblCaption.Text = "結合条件を設定してください。"
        Me.LblCaption.Location = New System.Drawing.Point(12, 9)
        Me.LblCaption.Name = "LblCaption"
        Me.LblCaption.Size = New System.Drawing.Size(460, 36)
        Me.LblCaption.TabIndex = 0
        '
        'RdoOuter
        '
        Me.RdoOuter.AutoSize = True
        Me.RdoOuter.Checked = True
        Me.RdoOuter.Text = "外部結合（結合先に行がなくても取得）"
        Me.RdoOuter.UseVisualStyleBackColor = True
        Me.RdoOuter.Location = New System.Drawing.Point(12, 50)
        Me.RdoOuter.Name = "RdoOuter"
        Me.RdoOuter.Size = New System.Drawing.Size(220, 16)
        Me.RdoOuter.TabIndex = 1
        '
        'RdoInner
        '
        Me.RdoInner.AutoSize = True
        Me.RdoInner.Text = "内部結合（結合先に行がある場合のみ取得）"
        Me.RdoInner.UseVisualStyleBackColor = True
        Me.RdoInner.Location = New System.Drawing.Point(12, 72)
        Me.RdoInner.Name = "RdoInner"
        Me.RdoInner.Size = New System.Drawing.Size(220, 16)
        Me.RdoInner.TabIndex = 2
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Text = "結合テーブルの列"
        Me.Label1.Location = New System.Drawing.Point(12, 100)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(96, 12)
        Me.Label1.TabIndex = 3
        '
        'CmbCol
        '
        Me.CmbCol.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CmbCol.FormattingEnabled = True
        Me.CmbCol.Location = New System.Drawing.Point(12, 118)
        Me.CmbCol.Name = "CmbCol"
        Me.CmbCol.Size = New System.Drawing.Size(200, 20)
        Me.CmbCol.TabIndex = 4
        '
        'Label2
        '
        Me.Label2.Text = "="
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.Label2.Location = New System.Drawing.Point(214, 121)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(20, 12)
        Me.Label2.TabIndex = 5
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Text = "結合先の列"
        Me.Label3.Location = New System.Drawing.Point(236, 100)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(60, 12)
        Me.Label3.TabIndex = 6
        '
        'CmbRef
        '
        Me.CmbRef.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CmbRef.FormattingEnabled = True
        Me.CmbRef.Location = New System.Drawing.Point(236, 118)
        Me.CmbRef.Name = "CmbRef"
        Me.CmbRef.Size = New System.Drawing.Size(236, 20)
        Me.CmbRef.TabIndex = 7
        '
        'BtnAdd
        '
        Me.BtnAdd.Text = "条件を追加"
        Me.BtnAdd.UseVisualStyleBackColor = True
        Me.BtnAdd.Location = New System.Drawing.Point(12, 146)
        Me.BtnAdd.Name = "BtnAdd"
        Me.BtnAdd.Size = New System.Drawing.Size(120, 23)
        Me.BtnAdd.TabIndex = 8
        '
        'BtnRemove
        '
        Me.BtnRemove.Text = "条件を削除"
        Me.BtnRemove.UseVisualStyleBackColor = True
        Me.BtnRemove.Location = New System.Drawing.Point(138, 146)
        Me.BtnRemove.Name = "BtnRemove"
        Me.BtnRemove.Size = New System.Drawing.Size(120, 23)
        Me.BtnRemove.TabIndex = 9
        '
        'LstConds
        '
        Me.LstConds.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LstConds.IntegralHeight = False
        Me.LstConds.ItemHeight = 12
        Me.LstConds.Location = New System.Drawing.Point(12, 176)
        Me.LstConds.Name = "LstConds"
        Me.LstConds.Size = New System.Drawing.Size(460, 344)
        Me.LstConds.TabIndex = 10
        '
        'BtnBack
        '
        Me.BtnBack.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnBack.Text = "戻る"
        Me.BtnBack.UseVisualStyleBackColor = True
        Me.BtnBack.Location = New System.Drawing.Point(226, 526)
        Me.BtnBack.Name = "BtnBack"
        Me.BtnBack.Size = New System.Drawing.Size(120, 23)
        Me.BtnBack.TabIndex = 11
        '
        'BtnNext
        '
        Me.BtnNext.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnNext.Text = "次へ"
        Me.BtnNext.UseVisualStyleBackColor = True
        Me.BtnNext.Location = New System.Drawing.Point(352, 526)
        Me.BtnNext.Name = "BtnNext"
        Me.BtnNext.Size = New System.Drawing.Size(120, 23)
        Me.BtnNext.TabIndex = 12
        '
        'FmQueryBuilderJoinCond
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(484, 561)
        Me.Controls.Add(Me.BtnNext)
        Me.Controls.Add(Me.BtnBack)
        Me.Controls.Add(Me.LstConds)
        Me.Controls.Add(Me.BtnRemove)
        Me.Controls.Add(Me.BtnAdd)
        Me.Controls.Add(Me.CmbRef)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.CmbCol)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.RdoInner)
        Me.Controls.Add(Me.RdoOuter)
        Me.Controls.Add(Me.LblCaption)
        Me.Name = "FmQueryBuilderJoinCond"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "クエリビルダ（結合条件）"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents LblCaption As System.Windows.Forms.Label
    Friend WithEvents RdoOuter As System.Windows.Forms.RadioButton
    Friend WithEvents RdoInner As System.Windows.Forms.RadioButton
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents CmbCol As System.Windows.Forms.ComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents CmbRef As System.Windows.Forms.ComboBox
    Friend WithEvents BtnAdd As System.Windows.Forms.Button
    Friend WithEvents BtnRemove As System.Windows.Forms.Button
    Friend WithEvents LstConds As System.Windows.Forms.ListBox
    Friend WithEvents BtnBack As System.Windows.Forms.Button
    Friend WithEvents BtnNext As System.Windows.Forms.Button
End Class
