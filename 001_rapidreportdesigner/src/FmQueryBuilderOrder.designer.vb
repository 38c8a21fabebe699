<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FmQueryBuilderOrder
    Inherits teltarix.common.UForm

    'フォームがコンポーネントのリストをクリーンアップするために dispose をオーバーライドします。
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FmQueryBuilderOrder))
        Me.BtnClose = New System.Windows.Forms.Button()
        Me.BtnOk = New System.Windows.Forms.Button()
        Me.LblArrow = New System.Windows.Forms.Label()
        Me.LblBaseCols = New System.Windows.Forms.Label()
        Me.LblOrderCols = New System.Windows.Forms.Label()
        Me.TblOrderCols = New UInputTable()
        Me.TblBaseCols = New UInputTable()
        Me.SuspendLayout()
        '
        'BtnClose
        '
        Me.BtnClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnClose.Location = New System.Drawing.Point(526, 526)
        Me.BtnClose.Name = "BtnClose"
        Me.BtnClose.Size = New System.Drawing.Size(120, 23)
        Me.BtnClose.TabIndex = 5
        Me.BtnClose.Text = "閉じる"
        Me.BtnClose.UseVisualStyleBackColor = True
        '
        'BtnOk
        '
        Me.BtnOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnOk.Location = New System.Drawing.Point(652, 526)
        Me.BtnOk.Name = "BtnOk"
        Me.BtnOk.Size = New System.Drawing.Size(120, 23)
        Me.BtnOk.TabIndex = 4
        Me.BtnOk.Text = "OK"
        Me.BtnOk.UseVisualStyleBackColor = True
        '
        'LblArrow
        '
        Me.LblArrow.AutoSize = True
        Me.LblArrow.Font = New System.Drawing.Font("MS UI Gothic", 20.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.LblArrow.Location = New System.Drawing.Point(373, 80)
        Me.LblArrow.Name = "LblArrow"
        Me.LblArrow.Size = New System.Drawing.Size(39, 27)
        Me.LblArrow.TabIndex = 7
        Me.LblArrow.Text = "⇒"
        '
        'LblBaseCols
        '
        Me.LblBaseCols.AutoSize = True
        Me.LblBaseCols.Location = New System.Drawing.Point(12, 30)
        Me.LblBaseCols.Name = "LblBaseCols"
        Me.LblBaseCols.Size = New System.Drawing.Size(187, 12)
        Me.LblBaseCols.TabIndex = 8
        Me.LblBaseCols.Text = "ソート条件となる列を選択してください。"
        '
        'LblOrderCols
        '
        Me.LblOrderCols.AutoSize = True
        Me.LblOrderCols.Location = New System.Drawing.Point(415, 18)
        Me.LblOrderCols.Name = "LblOrderCols"
        Me.LblOrderCols.Size = New System.Drawing.Size(305, 24)
        Me.LblOrderCols.TabIndex = 9
        Me.LblOrderCols.Text = "各ソート条件列の降順/昇順、および順序を設定してください。" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "※ 列名を上下にドラッグすると順序の入替を行うことができます。"
        '
        'TblOrderCols
        '
        Me.TblOrderCols.BackColor = System.Drawing.Color.Black
        Me.TblOrderCols.FixedCols = 0
        Me.TblOrderCols.FocusField = Nothing
        Me.TblOrderCols.Location = New System.Drawing.Point(417, 45)
        Me.TblOrderCols.Name = "TblOrderCols"
        Me.TblOrderCols.NotSelectableCols = 0
        Me.TblOrderCols.SelectRange = Nothing
        Me.TblOrderCols.Size = New System.Drawing.Size(355, 470)
        Me.TblOrderCols.StyleClass = Nothing
        Me.TblOrderCols.TabIndex = 6
        Me.TblOrderCols.Text = "UInputTable1"
        Me.TblOrderCols.UndoBufferEnabled = False
        '
        'TblBaseCols
        '
        Me.TblBaseCols.BackColor = System.Drawing.Color.Black
        Me.TblBaseCols.FixedCols = 0
        Me.TblBaseCols.FocusField = Nothing
        Me.TblBaseCols.Location = New System.Drawing.Point(12, 45)
        Me.TblBaseCols.Name = "TblBaseCols"
        Me.TblBaseCols.NotSelectableCols = 0
        Me.TblBaseCols.SelectRange = Nothing
        Me.TblBaseCols.Size = New System.Drawing.Size(355, 470)
        Me.TblBaseCols.StyleClass = Nothing
        Me.TblBaseCols.TabIndex = 6
        Me.TblBaseCols.Text = "UInputTable1"
        Me.TblBaseCols.UndoBufferEnabled = False
        '
        'FmQueryBuilderOrder
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(784, 561)
        Me.Controls.Add(Me.LblOrderCols)
        Me.Controls.Add(Me.LblBaseCols)
        Me.Controls.Add(Me.LblArrow)
        Me.Controls.Add(Me.TblOrderCols)
        Me.Controls.Add(Me.TblBaseCols)
        Me.Controls.Add(Me.BtnClose)
        Me.Controls.Add(Me.BtnOk)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "FmQueryBuilderOrder"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "クエリビルダ（ソート条件）"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents BtnClose As System.Windows.Forms.Button
    Friend WithEvents BtnOk As System.Windows.Forms.Button
    Friend WithEvents TblBaseCols As UInputTable
    Friend WithEvents TblOrderCols As UInputTable
    Friend WithEvents LblArrow As Label
    Friend WithEvents LblBaseCols As Label
    Friend WithEvents LblOrderCols As Label
End Class
