<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FmQueryBuilder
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FmQueryBuilder))
        Me.BtnOK = New System.Windows.Forms.Button()
        Me.BtnBack = New System.Windows.Forms.Button()
        Me.TblSqlBuilder = New rapidreport.designer.UInputTable()
        Me.BtnOrder = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.LblProviderInfo = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'BtnOK
        '
        Me.BtnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnOK.Location = New System.Drawing.Point(332, 566)
        Me.BtnOK.Name = "BtnOK"
        Me.BtnOK.Size = New System.Drawing.Size(120, 23)
        Me.BtnOK.TabIndex = 2
        Me.BtnOK.Text = "次へ"
        Me.BtnOK.UseVisualStyleBackColor = True
        '
        'BtnBack
        '
        Me.BtnBack.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnBack.Location = New System.Drawing.Point(206, 566)
        Me.BtnBack.Name = "BtnBack"
        Me.BtnBack.Size = New System.Drawing.Size(120, 23)
        Me.BtnBack.TabIndex = 3
        Me.BtnBack.Text = "戻る"
        Me.BtnBack.UseVisualStyleBackColor = True
        '
        'TblSqlBuilder
        '
        Me.TblSqlBuilder.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TblSqlBuilder.BackColor = System.Drawing.Color.Black
        Me.TblSqlBuilder.FixedCols = 0
        Me.TblSqlBuilder.FocusField = Nothing
        Me.TblSqlBuilder.Location = New System.Drawing.Point(12, 33)
        Me.TblSqlBuilder.Name = "TblSqlBuilder"
        Me.TblSqlBuilder.NotSelectableCols = 0
        Me.TblSqlBuilder.SelectRange = Nothing
        Me.TblSqlBuilder.Size = New System.Drawing.Size(440, 527)
        Me.TblSqlBuilder.StyleClass = Nothing
        Me.TblSqlBuilder.TabIndex = 0
        Me.TblSqlBuilder.Text = "UInputTable1"
        Me.TblSqlBuilder.UndoBufferEnabled = False
        '
        'BtnOrder
        '
        Me.BtnOrder.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.BtnOrder.Location = New System.Drawing.Point(12, 566)
        Me.BtnOrder.Name = "BtnOrder"
        Me.BtnOrder.Size = New System.Drawing.Size(75, 23)
        Me.BtnOrder.TabIndex = 1
        Me.BtnOrder.Text = "ソート条件"
        Me.BtnOrder.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(14, 10)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(47, 12)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "接続先："
        '
        'LblProviderInfo
        '
        Me.LblProviderInfo.AutoSize = True
        Me.LblProviderInfo.Location = New System.Drawing.Point(67, 10)
        Me.LblProviderInfo.Name = "LblProviderInfo"
        Me.LblProviderInfo.Size = New System.Drawing.Size(0, 12)
        Me.LblProviderInfo.TabIndex = 5
        '
        'FmQueryBuilder
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(464, 601)
        Me.Controls.Add(Me.LblProviderInfo)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.TblSqlBuilder)
        Me.Controls.Add(Me.BtnBack)
        Me.Controls.Add(Me.BtnOrder)
        Me.Controls.Add(Me.BtnOK)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "FmQueryBuilder"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "RapidReport Runner"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents BtnOK As Button
    Friend WithEvents BtnBack As Button
    Friend WithEvents TblSqlBuilder As UInputTable
    Friend WithEvents BtnOrder As Button
    Friend WithEvents Label1 As Label
    Friend WithEvents LblProviderInfo As Label
End Class
