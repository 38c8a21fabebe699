<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FmPrintPreview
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
        Me.PnlTool = New System.Windows.Forms.Panel()
        Me.BtnPrint = New System.Windows.Forms.Button()
        Me.PrintPreviewPage = New rapidreport.designer.UPrintPreviewPage()
        Me.PrintPreviewZoom = New rapidreport.designer.UPrintPreviewZoom()
        Me.PrintPreviewSearch = New rapidreport.designer.UPrintPreviewSearch()
        Me.ChkMultiPage = New System.Windows.Forms.CheckBox()
        Me.BtnClose = New System.Windows.Forms.Button()
        Me.Slider = New rapidreport.designer.USlider()
        Me.PrintPreviewSearchPanel = New rapidreport.designer.UPrintPreviewSearchPanel()
        Me.PrintPreview = New rapidreport.designer.UPrintPreview()
        Me.PrintPreviewMultiPage = New rapidreport.designer.UPrintPreviewMultiPage()
        Me.PnlTool.SuspendLayout()
        Me.SuspendLayout()
        '
        'PnlTool
        '
        Me.PnlTool.Controls.Add(Me.BtnPrint)
        Me.PnlTool.Controls.Add(Me.PrintPreviewPage)
        Me.PnlTool.Controls.Add(Me.PrintPreviewZoom)
        Me.PnlTool.Controls.Add(Me.PrintPreviewSearch)
        Me.PnlTool.Controls.Add(Me.ChkMultiPage)
        Me.PnlTool.Controls.Add(Me.BtnClose)
        Me.PnlTool.Dock = System.Windows.Forms.DockStyle.Top
        Me.PnlTool.Location = New System.Drawing.Point(0, 0)
        Me.PnlTool.Size = New System.Drawing.Size(1000, 32)
        Me.PnlTool.TabIndex = 0
        Me.PnlTool.Name = "PnlTool"
        '
        'BtnPrint
        '
        Me.BtnPrint.Location = New System.Drawing.Point(6, 4)
        Me.BtnPrint.Size = New System.Drawing.Size(75, 24)
        Me.BtnPrint.TabIndex = 0
        Me.BtnPrint.Text = "印刷..."
        Me.BtnPrint.UseVisualStyleBackColor = True
        Me.BtnPrint.Name = "BtnPrint"
        '
        'PrintPreviewPage
        '
        Me.PrintPreviewPage.Location = New System.Drawing.Point(90, 3)
        Me.PrintPreviewPage.PrintPreview = Nothing
        Me.PrintPreviewPage.Size = New System.Drawing.Size(230, 26)
        Me.PrintPreviewPage.TabIndex = 1
        Me.PrintPreviewPage.Name = "PrintPreviewPage"
        '
        'PrintPreviewZoom
        '
        Me.PrintPreviewZoom.Location = New System.Drawing.Point(330, 3)
        Me.PrintPreviewZoom.PrintPreview = Nothing
        Me.PrintPreviewZoom.Size = New System.Drawing.Size(225, 26)
        Me.PrintPreviewZoom.TabIndex = 2
        Me.PrintPreviewZoom.Name = "PrintPreviewZoom"
        '
        'PrintPreviewSearch
        '
        Me.PrintPreviewSearch.Location = New System.Drawing.Point(565, 3)
        Me.PrintPreviewSearch.PrintPreview = Nothing
        Me.PrintPreviewSearch.Size = New System.Drawing.Size(200, 26)
        Me.PrintPreviewSearch.TabIndex = 3
        Me.PrintPreviewSearch.Name = "PrintPreviewSearch"
        '
        'ChkMultiPage
        '
        Me.ChkMultiPage.AutoSize = True
        Me.ChkMultiPage.Location = New System.Drawing.Point(775, 8)
        Me.ChkMultiPage.Size = New System.Drawing.Size(84, 16)
        Me.ChkMultiPage.TabIndex = 4
        Me.ChkMultiPage.Text = "複数ページ"
        Me.ChkMultiPage.UseVisualStyleBackColor = True
        Me.ChkMultiPage.Name = "ChkMultiPage"
        '
        'BtnClose
        '
        Me.BtnClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnClose.Location = New System.Drawing.Point(919, 4)
        Me.BtnClose.Size = New System.Drawing.Size(75, 24)
        Me.BtnClose.TabIndex = 5
        Me.BtnClose.Text = "閉じる"
        Me.BtnClose.UseVisualStyleBackColor = True
        Me.BtnClose.Name = "BtnClose"
        '
        'Slider
        '
        Me.Slider.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Slider.Location = New System.Drawing.Point(0, 655)
        Me.Slider.PrintPreview = Nothing
        Me.Slider.Size = New System.Drawing.Size(1000, 45)
        Me.Slider.TabIndex = 3
        Me.Slider.Name = "Slider"
        '
        'PrintPreviewSearchPanel
        '
        Me.PrintPreviewSearchPanel.Dock = System.Windows.Forms.DockStyle.Right
        Me.PrintPreviewSearchPanel.Location = New System.Drawing.Point(800, 32)
        Me.PrintPreviewSearchPanel.PrintPreview = Nothing
        Me.PrintPreviewSearchPanel.Size = New System.Drawing.Size(200, 623)
        Me.PrintPreviewSearchPanel.TabIndex = 2
        Me.PrintPreviewSearchPanel.Name = "PrintPreviewSearchPanel"
        '
        'PrintPreview
        '
        Me.PrintPreview.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PrintPreview.Location = New System.Drawing.Point(0, 32)
        Me.PrintPreview.Size = New System.Drawing.Size(800, 623)
        Me.PrintPreview.TabIndex = 1
        Me.PrintPreview.Name = "PrintPreview"
        '
        'PrintPreviewMultiPage
        '
        Me.PrintPreviewMultiPage.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PrintPreviewMultiPage.Location = New System.Drawing.Point(0, 32)
        Me.PrintPreviewMultiPage.PrintPreview = Nothing
        Me.PrintPreviewMultiPage.Size = New System.Drawing.Size(800, 623)
        Me.PrintPreviewMultiPage.TabIndex = 4
        Me.PrintPreviewMultiPage.Visible = False
        Me.PrintPreviewMultiPage.Name = "PrintPreviewMultiPage"
        '
        'FmPrintPreview
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1000, 700)
        Me.Controls.Add(Me.PrintPreview)
        Me.Controls.Add(Me.PrintPreviewMultiPage)
        Me.Controls.Add(Me.PrintPreviewSearchPanel)
        Me.Controls.Add(Me.Slider)
        Me.Controls.Add(Me.PnlTool)
        Me.KeyPreview = True
        Me.Name = "FmPrintPreview"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "プレビュー"
        Me.PnlTool.ResumeLayout(False)
        Me.PnlTool.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents PnlTool As System.Windows.Forms.Panel
    Friend WithEvents BtnPrint As System.Windows.Forms.Button
    Friend WithEvents PrintPreviewPage As rapidreport.designer.UPrintPreviewPage
    Friend WithEvents PrintPreviewZoom As rapidreport.designer.UPrintPreviewZoom
    Friend WithEvents PrintPreviewSearch As rapidreport.designer.UPrintPreviewSearch
    Friend WithEvents ChkMultiPage As System.Windows.Forms.CheckBox
    Friend WithEvents BtnClose As System.Windows.Forms.Button
    Friend WithEvents Slider As rapidreport.designer.USlider
    Friend WithEvents PrintPreviewSearchPanel As rapidreport.designer.UPrintPreviewSearchPanel
    Friend WithEvents PrintPreview As rapidreport.designer.UPrintPreview
    Friend WithEvents PrintPreviewMultiPage As rapidreport.designer.UPrintPreviewMultiPage
End Class
