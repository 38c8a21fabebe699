<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FmDesigner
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FmDesigner))
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.SplitContainer3 = New System.Windows.Forms.SplitContainer()
        Me.BtnExecute = New System.Windows.Forms.Button()
        Me.LblEditInfo = New System.Windows.Forms.Label()
        Me.LblHelpInfo = New System.Windows.Forms.Label()
        Me.PrintPreviewZoom = New rapidreport.designer.UPrintPreviewZoom()
        Me.ChkElementLock = New System.Windows.Forms.CheckBox()
        Me.ChkBgNotSelectable = New System.Windows.Forms.CheckBox()
        Me.LblScaleUnit = New System.Windows.Forms.Label()
        Me.UVMeasure = New rapidreport.designer.UVMeasure()
        Me.UHMeasure = New rapidreport.designer.UHMeasure()
        Me.ChkVisibleOnlySelected = New System.Windows.Forms.CheckBox()
        Me.ChkSelectContentFix = New System.Windows.Forms.CheckBox()
        Me.ChkBackground = New System.Windows.Forms.CheckBox()
        Me.BtnBackground = New System.Windows.Forms.Button()
        Me.BtnRedo = New System.Windows.Forms.Button()
        Me.BtnUndo = New System.Windows.Forms.Button()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.TxtAuxY = New System.Windows.Forms.TextBox()
        Me.TxtAuxX = New System.Windows.Forms.TextBox()
        Me.TxtGridY = New System.Windows.Forms.TextBox()
        Me.TxtGridX = New System.Windows.Forms.TextBox()
        Me.UDesigner = New rapidreport.designer.UDesigner()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.TxtMemo = New System.Windows.Forms.TextBox()
        Me.SplitContainer2 = New System.Windows.Forms.SplitContainer()
        Me.UComponentTree = New rapidreport.designer.UComponentTree()
        Me.SplitContainer4 = New System.Windows.Forms.SplitContainer()
        Me.UPropertyTable = New rapidreport.designer.UPropertyTable()
        Me.TxtPropertyHelp = New System.Windows.Forms.TextBox()
        Me.LblPropertyHelpKey = New System.Windows.Forms.Label()
        Me.MnFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnNew = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnImportXlsx = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.MnSave = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnSaveAs = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.MnImportDesign = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnExportDesign = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator()
        Me.MnClose = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnEdit = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnDataSrc = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.MnUndo = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnRedo = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.MnReturnToSavePoint = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnUndoAll = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnRedoAll = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator6 = New System.Windows.Forms.ToolStripSeparator()
        Me.MnCopy = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnCut = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnPaste = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator8 = New System.Windows.Forms.ToolStripSeparator()
        Me.MnTranslateScaleUnit = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnTranslateScaleUnitToPoint = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnTranslateScaleUnitToMm = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnTranslateScaleUnitToInch = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        CType(Me.SplitContainer3, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer3.Panel1.SuspendLayout()
        Me.SplitContainer3.Panel2.SuspendLayout()
        Me.SplitContainer3.SuspendLayout()
        CType(Me.SplitContainer2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer2.Panel1.SuspendLayout()
        Me.SplitContainer2.Panel2.SuspendLayout()
        Me.SplitContainer2.SuspendLayout()
        CType(Me.SplitContainer4, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer4.Panel1.SuspendLayout()
        Me.SplitContainer4.Panel2.SuspendLayout()
        Me.SplitContainer4.SuspendLayout()
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.SplitContainer1.Location = New System.Drawing.Point(1, 24)
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.SplitContainer3)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.SplitContainer2)
        Me.SplitContainer1.Size = New System.Drawing.Size(983, 540)
        Me.SplitContainer1.SplitterDistance = 773
        Me.SplitContainer1.TabIndex = 0
        Me.SplitContainer1.TabStop = False
        '
        'SplitContainer3
        '
        Me.SplitContainer3.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.SplitContainer3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer3.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer3.Name = "SplitContainer3"
        Me.SplitContainer3.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer3.Panel1
        '
        Me.SplitContainer3.Panel1.Controls.Add(Me.BtnExecute)
        Me.SplitContainer3.Panel1.Controls.Add(Me.LblEditInfo)
        Me.SplitContainer3.Panel1.Controls.Add(Me.LblHelpInfo)
        Me.SplitContainer3.Panel1.Controls.Add(Me.PrintPreviewZoom)
        Me.SplitContainer3.Panel1.Controls.Add(Me.ChkElementLock)
        Me.SplitContainer3.Panel1.Controls.Add(Me.ChkBgNotSelectable)
        Me.SplitContainer3.Panel1.Controls.Add(Me.LblScaleUnit)
        Me.SplitContainer3.Panel1.Controls.Add(Me.UVMeasure)
        Me.SplitContainer3.Panel1.Controls.Add(Me.UHMeasure)
        Me.SplitContainer3.Panel1.Controls.Add(Me.ChkVisibleOnlySelected)
        Me.SplitContainer3.Panel1.Controls.Add(Me.ChkSelectContentFix)
        Me.SplitContainer3.Panel1.Controls.Add(Me.ChkBackground)
        Me.SplitContainer3.Panel1.Controls.Add(Me.BtnBackground)
        Me.SplitContainer3.Panel1.Controls.Add(Me.BtnRedo)
        Me.SplitContainer3.Panel1.Controls.Add(Me.BtnUndo)
        Me.SplitContainer3.Panel1.Controls.Add(Me.Label4)
        Me.SplitContainer3.Panel1.Controls.Add(Me.Label2)
        Me.SplitContainer3.Panel1.Controls.Add(Me.Label3)
        Me.SplitContainer3.Panel1.Controls.Add(Me.Label1)
        Me.SplitContainer3.Panel1.Controls.Add(Me.TxtAuxY)
        Me.SplitContainer3.Panel1.Controls.Add(Me.TxtAuxX)
        Me.SplitContainer3.Panel1.Controls.Add(Me.TxtGridY)
        Me.SplitContainer3.Panel1.Controls.Add(Me.TxtGridX)
        Me.SplitContainer3.Panel1.Controls.Add(Me.UDesigner)
        '
        'SplitContainer3.Panel2
        '
        Me.SplitContainer3.Panel2.Controls.Add(Me.Label5)
        Me.SplitContainer3.Panel2.Controls.Add(Me.TxtMemo)
        Me.SplitContainer3.Panel2MinSize = 0
        Me.SplitContainer3.Size = New System.Drawing.Size(773, 540)
        Me.SplitContainer3.SplitterDistance = 425
        Me.SplitContainer3.TabIndex = 0
        '
        'BtnExecute
        '
        Me.BtnExecute.FlatAppearance.BorderSize = 0
        Me.BtnExecute.Image = CType(resources.GetObject("BtnExecute.Image"), System.Drawing.Image)
        Me.BtnExecute.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.BtnExecute.Location = New System.Drawing.Point(720, 4)
        Me.BtnExecute.Name = "BtnExecute"
        Me.BtnExecute.Size = New System.Drawing.Size(64, 32)
        Me.BtnExecute.TabIndex = 15
        Me.BtnExecute.Text = " 実行"
        Me.ToolTip.SetToolTip(Me.BtnExecute, "上書き保存して帳票出力を実行します")
        Me.BtnExecute.UseVisualStyleBackColor = True
        '
        'LblEditInfo
        '
        Me.LblEditInfo.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.LblEditInfo.AutoSize = True
        Me.LblEditInfo.Location = New System.Drawing.Point(4, 409)
        Me.LblEditInfo.Name = "LblEditInfo"
        Me.LblEditInfo.Size = New System.Drawing.Size(0, 12)
        Me.LblEditInfo.TabIndex = 39
        '
        'LblHelpInfo
        '
        Me.LblHelpInfo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LblHelpInfo.Location = New System.Drawing.Point(4, 409)
        Me.LblHelpInfo.Name = "LblHelpInfo"
        Me.LblHelpInfo.Size = New System.Drawing.Size(764, 12)
        Me.LblHelpInfo.TabIndex = 43
        Me.LblHelpInfo.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'PrintPreviewZoom
        '
        Me.PrintPreviewZoom.Location = New System.Drawing.Point(8, 4)
        Me.PrintPreviewZoom.Name = "PrintPreviewZoom"
        Me.PrintPreviewZoom.PrintPreview = Nothing
        Me.PrintPreviewZoom.Size = New System.Drawing.Size(225, 32)
        Me.PrintPreviewZoom.TabIndex = 2
        '
        'ChkElementLock
        '
        Me.ChkElementLock.AutoSize = True
        Me.ChkElementLock.Location = New System.Drawing.Point(634, 20)
        Me.ChkElementLock.Name = "ChkElementLock"
        Me.ChkElementLock.Size = New System.Drawing.Size(72, 16)
        Me.ChkElementLock.TabIndex = 14
        Me.ChkElementLock.Text = "要素ロック"
        Me.ChkElementLock.UseVisualStyleBackColor = True
        '
        'ChkBgNotSelectable
        '
        Me.ChkBgNotSelectable.AutoSize = True
        Me.ChkBgNotSelectable.Location = New System.Drawing.Point(540, 20)
        Me.ChkBgNotSelectable.Name = "ChkBgNotSelectable"
        Me.ChkBgNotSelectable.Size = New System.Drawing.Size(96, 16)
        Me.ChkBgNotSelectable.TabIndex = 13
        Me.ChkBgNotSelectable.Text = "背景選択不可"
        Me.ChkBgNotSelectable.UseVisualStyleBackColor = True
        '
        'LblScaleUnit
        '
        Me.LblScaleUnit.Location = New System.Drawing.Point(7, 50)
        Me.LblScaleUnit.Name = "LblScaleUnit"
        Me.LblScaleUnit.Size = New System.Drawing.Size(30, 12)
        Me.LblScaleUnit.TabIndex = 42
        Me.LblScaleUnit.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'UVMeasure
        '
        Me.UVMeasure.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.UVMeasure.Designer = Nothing
        Me.UVMeasure.Location = New System.Drawing.Point(6, 65)
        Me.UVMeasure.Name = "UVMeasure"
        Me.UVMeasure.Size = New System.Drawing.Size(36, 341)
        Me.UVMeasure.TabIndex = 41
        Me.UVMeasure.Text = "UvMeasure1"
        '
        'UHMeasure
        '
        Me.UHMeasure.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.UHMeasure.Designer = Nothing
        Me.UHMeasure.Location = New System.Drawing.Point(44, 44)
        Me.UHMeasure.Name = "UHMeasure"
        Me.UHMeasure.Size = New System.Drawing.Size(724, 20)
        Me.UHMeasure.TabIndex = 40
        Me.UHMeasure.Text = "UhMeasure1"
        '
        'ChkVisibleOnlySelected
        '
        Me.ChkVisibleOnlySelected.AutoSize = True
        Me.ChkVisibleOnlySelected.Location = New System.Drawing.Point(612, 3)
        Me.ChkVisibleOnlySelected.Name = "ChkVisibleOnlySelected"
        Me.ChkVisibleOnlySelected.Size = New System.Drawing.Size(105, 16)
        Me.ChkVisibleOnlySelected.TabIndex = 12
        Me.ChkVisibleOnlySelected.Text = "選択中のみ表示"
        Me.ChkVisibleOnlySelected.UseVisualStyleBackColor = True
        '
        'ChkSelectContentFix
        '
        Me.ChkSelectContentFix.AutoSize = True
        Me.ChkSelectContentFix.Location = New System.Drawing.Point(540, 3)
        Me.ChkSelectContentFix.Name = "ChkSelectContentFix"
        Me.ChkSelectContentFix.Size = New System.Drawing.Size(72, 16)
        Me.ChkSelectContentFix.TabIndex = 11
        Me.ChkSelectContentFix.Text = "選択固定"
        Me.ChkSelectContentFix.UseVisualStyleBackColor = True
        '
        'ChkBackground
        '
        Me.ChkBackground.AutoSize = True
        Me.ChkBackground.Enabled = False
        Me.ChkBackground.Location = New System.Drawing.Point(456, 14)
        Me.ChkBackground.Name = "ChkBackground"
        Me.ChkBackground.Size = New System.Drawing.Size(15, 14)
        Me.ChkBackground.TabIndex = 9
        Me.ChkBackground.UseVisualStyleBackColor = True
        '
        'BtnBackground
        '
        Me.BtnBackground.Location = New System.Drawing.Point(477, 3)
        Me.BtnBackground.Name = "BtnBackground"
        Me.BtnBackground.Size = New System.Drawing.Size(57, 33)
        Me.BtnBackground.TabIndex = 10
        Me.BtnBackground.Text = "背景" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "画像"
        Me.BtnBackground.UseVisualStyleBackColor = True
        '
        'BtnRedo
        '
        Me.BtnRedo.Enabled = False
        Me.BtnRedo.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.BtnRedo.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnRedo.Image = CType(resources.GetObject("BtnRedo.Image"), System.Drawing.Image)
        Me.BtnRedo.Location = New System.Drawing.Point(418, 4)
        Me.BtnRedo.Name = "BtnRedo"
        Me.BtnRedo.Size = New System.Drawing.Size(32, 32)
        Me.BtnRedo.TabIndex = 8
        Me.ToolTip.SetToolTip(Me.BtnRedo, "やり直し")
        Me.BtnRedo.UseVisualStyleBackColor = True
        '
        'BtnUndo
        '
        Me.BtnUndo.Enabled = False
        Me.BtnUndo.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.BtnUndo.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnUndo.Image = CType(resources.GetObject("BtnUndo.Image"), System.Drawing.Image)
        Me.BtnUndo.Location = New System.Drawing.Point(380, 4)
        Me.BtnUndo.Name = "BtnUndo"
        Me.BtnUndo.Size = New System.Drawing.Size(32, 32)
        Me.BtnUndo.TabIndex = 7
        Me.ToolTip.SetToolTip(Me.BtnUndo, "元に戻す")
        Me.BtnUndo.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(330, 26)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(12, 12)
        Me.Label4.TabIndex = 26
        Me.Label4.Text = "Y"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(330, 7)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(12, 12)
        Me.Label2.TabIndex = 28
        Me.Label2.Text = "Y"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(239, 26)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(48, 12)
        Me.Label3.TabIndex = 24
        Me.Label3.Text = "補助線X"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(239, 7)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(48, 12)
        Me.Label1.TabIndex = 23
        Me.Label1.Text = "グリッド X"
        '
        'TxtAuxY
        '
        Me.TxtAuxY.ImeMode = System.Windows.Forms.ImeMode.Disable
        Me.TxtAuxY.Location = New System.Drawing.Point(345, 23)
        Me.TxtAuxY.MaxLength = 2
        Me.TxtAuxY.Name = "TxtAuxY"
        Me.TxtAuxY.Size = New System.Drawing.Size(33, 19)
        Me.TxtAuxY.TabIndex = 6
        Me.TxtAuxY.Text = "0"
        Me.TxtAuxY.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'TxtAuxX
        '
        Me.TxtAuxX.ImeMode = System.Windows.Forms.ImeMode.Disable
        Me.TxtAuxX.Location = New System.Drawing.Point(289, 23)
        Me.TxtAuxX.MaxLength = 2
        Me.TxtAuxX.Name = "TxtAuxX"
        Me.TxtAuxX.Size = New System.Drawing.Size(33, 19)
        Me.TxtAuxX.TabIndex = 5
        Me.TxtAuxX.Text = "0"
        Me.TxtAuxX.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'TxtGridY
        '
        Me.TxtGridY.ImeMode = System.Windows.Forms.ImeMode.Disable
        Me.TxtGridY.Location = New System.Drawing.Point(345, 4)
        Me.TxtGridY.MaxLength = 8
        Me.TxtGridY.Name = "TxtGridY"
        Me.TxtGridY.Size = New System.Drawing.Size(33, 19)
        Me.TxtGridY.TabIndex = 4
        Me.TxtGridY.Text = "1"
        Me.TxtGridY.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'TxtGridX
        '
        Me.TxtGridX.ImeMode = System.Windows.Forms.ImeMode.Disable
        Me.TxtGridX.Location = New System.Drawing.Point(289, 4)
        Me.TxtGridX.MaxLength = 8
        Me.TxtGridX.Name = "TxtGridX"
        Me.TxtGridX.Size = New System.Drawing.Size(33, 19)
        Me.TxtGridX.TabIndex = 3
        Me.TxtGridX.Text = "1"
        Me.TxtGridX.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'UDesigner
        '
        Me.UDesigner.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.UDesigner.AutoZoomFit = False
        Me.UDesigner.AutoZoomFitWidth = False
        Me.UDesigner.BackColor = System.Drawing.SystemColors.ControlDarkDark
        Me.UDesigner.ImeMode = System.Windows.Forms.ImeMode.Disable
        Me.UDesigner.Location = New System.Drawing.Point(44, 65)
        Me.UDesigner.Name = "UDesigner"
        Me.UDesigner.Size = New System.Drawing.Size(724, 341)
        Me.UDesigner.TabIndex = 0
        Me.UDesigner.Text = "UDesigner1"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(7, 5)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(22, 12)
        Me.Label5.TabIndex = 2
        Me.Label5.Text = "メモ"
        '
        'TxtMemo
        '
        Me.TxtMemo.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TxtMemo.Location = New System.Drawing.Point(5, 20)
        Me.TxtMemo.Multiline = True
        Me.TxtMemo.Name = "TxtMemo"
        Me.TxtMemo.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.TxtMemo.Size = New System.Drawing.Size(762, 85)
        Me.TxtMemo.TabIndex = 1
        '
        'SplitContainer2
        '
        Me.SplitContainer2.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SplitContainer2.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer2.Name = "SplitContainer2"
        Me.SplitContainer2.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer2.Panel1
        '
        Me.SplitContainer2.Panel1.Controls.Add(Me.UComponentTree)
        '
        'SplitContainer2.Panel2
        '
        Me.SplitContainer2.Panel2.Controls.Add(Me.SplitContainer4)
        Me.SplitContainer2.Size = New System.Drawing.Size(208, 538)
        Me.SplitContainer2.SplitterDistance = 231
        Me.SplitContainer2.TabIndex = 0
        Me.SplitContainer2.TabStop = False
        '
        'UComponentTree
        '
        Me.UComponentTree.AllowDrop = True
        Me.UComponentTree.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.UComponentTree.ImageIndex = 0
        Me.UComponentTree.Location = New System.Drawing.Point(0, 0)
        Me.UComponentTree.Name = "UComponentTree"
        Me.UComponentTree.SelectedImageIndex = 0
        Me.UComponentTree.Size = New System.Drawing.Size(201, 231)
        Me.UComponentTree.TabIndex = 0
        '
        'SplitContainer4
        '
        Me.SplitContainer4.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.SplitContainer4.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer4.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer4.Name = "SplitContainer4"
        Me.SplitContainer4.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer4.Panel1
        '
        Me.SplitContainer4.Panel1.Controls.Add(Me.UPropertyTable)
        Me.SplitContainer4.Panel1MinSize = 0
        '
        'SplitContainer4.Panel2
        '
        Me.SplitContainer4.Panel2.Controls.Add(Me.TxtPropertyHelp)
        Me.SplitContainer4.Panel2.Controls.Add(Me.LblPropertyHelpKey)
        Me.SplitContainer4.Panel2MinSize = 0
        Me.SplitContainer4.Size = New System.Drawing.Size(208, 303)
        Me.SplitContainer4.SplitterDistance = 238
        Me.SplitContainer4.TabIndex = 0
        '
        'UPropertyTable
        '
        Me.UPropertyTable.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.UPropertyTable.BackColor = System.Drawing.Color.Black
        Me.UPropertyTable.FixedCols = 0
        Me.UPropertyTable.FocusField = Nothing
        Me.UPropertyTable.Location = New System.Drawing.Point(0, 0)
        Me.UPropertyTable.Name = "UPropertyTable"
        Me.UPropertyTable.NotSelectableCols = 0
        Me.UPropertyTable.SelectRange = Nothing
        Me.UPropertyTable.Size = New System.Drawing.Size(201, 236)
        Me.UPropertyTable.StyleClass = "_prop_table"
        Me.UPropertyTable.TabIndex = 0
        Me.UPropertyTable.Text = "UPropertyTable1"
        Me.UPropertyTable.UndoBufferEnabled = False
        '
        'TxtPropertyHelp
        '
        Me.TxtPropertyHelp.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TxtPropertyHelp.Font = New System.Drawing.Font("ＭＳ ゴシック", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.TxtPropertyHelp.Location = New System.Drawing.Point(0, 16)
        Me.TxtPropertyHelp.Multiline = True
        Me.TxtPropertyHelp.Name = "TxtPropertyHelp"
        Me.TxtPropertyHelp.ReadOnly = True
        Me.TxtPropertyHelp.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TxtPropertyHelp.Size = New System.Drawing.Size(201, 44)
        Me.TxtPropertyHelp.TabIndex = 1
        Me.TxtPropertyHelp.TabStop = False
        '
        'LblPropertyHelpKey
        '
        Me.LblPropertyHelpKey.AutoSize = True
        Me.LblPropertyHelpKey.Font = New System.Drawing.Font("ＭＳ ゴシック", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.LblPropertyHelpKey.Location = New System.Drawing.Point(0, 1)
        Me.LblPropertyHelpKey.Name = "LblPropertyHelpKey"
        Me.LblPropertyHelpKey.Size = New System.Drawing.Size(0, 12)
        Me.LblPropertyHelpKey.TabIndex = 0
        '
        'MnFile
        '
        Me.MnFile.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MnNew, Me.MnImportXlsx, Me.ToolStripSeparator1, Me.MnSave, Me.MnSaveAs, Me.ToolStripSeparator3, Me.MnImportDesign, Me.MnExportDesign, Me.ToolStripSeparator5, Me.MnClose})
        Me.MnFile.Name = "MnFile"
        Me.MnFile.Size = New System.Drawing.Size(67, 20)
        Me.MnFile.Text = "ファイル(&F)"
        '
        'MnNew
        '
        Me.MnNew.Name = "MnNew"
        Me.MnNew.ShortcutKeyDisplayString = ""
        Me.MnNew.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.N), System.Windows.Forms.Keys)
        Me.MnNew.Size = New System.Drawing.Size(219, 22)
        Me.MnNew.Text = "再作成(&N)"
        '
        'MnImportXlsx
        '
        Me.MnImportXlsx.Name = "MnImportXlsx"
        Me.MnImportXlsx.Size = New System.Drawing.Size(219, 22)
        Me.MnImportXlsx.Text = "Excelファイル(xlsx)から取込"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(216, 6)
        '
        'MnSave
        '
        Me.MnSave.Name = "MnSave"
        Me.MnSave.ShortcutKeyDisplayString = ""
        Me.MnSave.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.S), System.Windows.Forms.Keys)
        Me.MnSave.Size = New System.Drawing.Size(219, 22)
        Me.MnSave.Text = "上書き保存(&S)"
        '
        'MnSaveAs
        '
        Me.MnSaveAs.Name = "MnSaveAs"
        Me.MnSaveAs.Size = New System.Drawing.Size(219, 22)
        Me.MnSaveAs.Text = "名前を付けて保存"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(216, 6)
        '
        'MnImportDesign
        '
        Me.MnImportDesign.Name = "MnImportDesign"
        Me.MnImportDesign.Size = New System.Drawing.Size(219, 22)
        Me.MnImportDesign.Text = "帳票定義ファイルのインポート"
        '
        'MnExportDesign
        '
        Me.MnExportDesign.Name = "MnExportDesign"
        Me.MnExportDesign.Size = New System.Drawing.Size(219, 22)
        Me.MnExportDesign.Text = "帳票定義ファイルのエクスポート"
        '
        'ToolStripSeparator5
        '
        Me.ToolStripSeparator5.Name = "ToolStripSeparator5"
        Me.ToolStripSeparator5.Size = New System.Drawing.Size(216, 6)
        '
        'MnClose
        '
        Me.MnClose.Name = "MnClose"
        Me.MnClose.Size = New System.Drawing.Size(219, 22)
        Me.MnClose.Text = "終了(&X)"
        '
        'MnEdit
        '
        Me.MnEdit.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MnDataSrc, Me.ToolStripSeparator4, Me.MnUndo, Me.MnRedo, Me.ToolStripSeparator2, Me.MnReturnToSavePoint, Me.MnUndoAll, Me.MnRedoAll, Me.ToolStripSeparator6, Me.MnCopy, Me.MnCut, Me.MnPaste, Me.ToolStripSeparator8, Me.MnTranslateScaleUnit})
        Me.MnEdit.Name = "MnEdit"
        Me.MnEdit.Size = New System.Drawing.Size(57, 20)
        Me.MnEdit.Text = "編集(&E)"
        '
        'MnDataSrc
        '
        Me.MnDataSrc.Name = "MnDataSrc"
        Me.MnDataSrc.Size = New System.Drawing.Size(173, 22)
        Me.MnDataSrc.Text = "データ取得設定(&D)"
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(170, 6)
        '
        'MnUndo
        '
        Me.MnUndo.Name = "MnUndo"
        Me.MnUndo.ShortcutKeyDisplayString = ""
        Me.MnUndo.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Z), System.Windows.Forms.Keys)
        Me.MnUndo.Size = New System.Drawing.Size(173, 22)
        Me.MnUndo.Text = "元に戻す(&U)"
        '
        'MnRedo
        '
        Me.MnRedo.Name = "MnRedo"
        Me.MnRedo.ShortcutKeyDisplayString = ""
        Me.MnRedo.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Y), System.Windows.Forms.Keys)
        Me.MnRedo.Size = New System.Drawing.Size(173, 22)
        Me.MnRedo.Text = "やり直し(&R)"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(170, 6)
        '
        'MnReturnToSavePoint
        '
        Me.MnReturnToSavePoint.Name = "MnReturnToSavePoint"
        Me.MnReturnToSavePoint.Size = New System.Drawing.Size(173, 22)
        Me.MnReturnToSavePoint.Text = "保存した時点に戻す"
        '
        'MnUndoAll
        '
        Me.MnUndoAll.Name = "MnUndoAll"
        Me.MnUndoAll.Size = New System.Drawing.Size(173, 22)
        Me.MnUndoAll.Text = "最初まで戻す"
        '
        'MnRedoAll
        '
        Me.MnRedoAll.Name = "MnRedoAll"
        Me.MnRedoAll.Size = New System.Drawing.Size(173, 22)
        Me.MnRedoAll.Text = "最後までやり直し"
        '
        'ToolStripSeparator6
        '
        Me.ToolStripSeparator6.Name = "ToolStripSeparator6"
        Me.ToolStripSeparator6.Size = New System.Drawing.Size(170, 6)
        '
        'MnCopy
        '
        Me.MnCopy.Enabled = False
        Me.MnCopy.Name = "MnCopy"
        Me.MnCopy.ShortcutKeyDisplayString = ""
        Me.MnCopy.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.C), System.Windows.Forms.Keys)
        Me.MnCopy.Size = New System.Drawing.Size(173, 22)
        Me.MnCopy.Text = "コピー"
        '
        'MnCut
        '
        Me.MnCut.Enabled = False
        Me.MnCut.Name = "MnCut"
        Me.MnCut.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.X), System.Windows.Forms.Keys)
        Me.MnCut.Size = New System.Drawing.Size(173, 22)
        Me.MnCut.Text = "切り取り"
        '
        'MnPaste
        '
        Me.MnPaste.Enabled = False
        Me.MnPaste.Name = "MnPaste"
        Me.MnPaste.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.V), System.Windows.Forms.Keys)
        Me.MnPaste.Size = New System.Drawing.Size(173, 22)
        Me.MnPaste.Text = "貼り付け"
        '
        'ToolStripSeparator8
        '
        Me.ToolStripSeparator8.Name = "ToolStripSeparator8"
        Me.ToolStripSeparator8.Size = New System.Drawing.Size(170, 6)
        '
        'MnTranslateScaleUnit
        '
        Me.MnTranslateScaleUnit.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MnTranslateScaleUnitToPoint, Me.MnTranslateScaleUnitToMm, Me.MnTranslateScaleUnitToInch})
        Me.MnTranslateScaleUnit.Name = "MnTranslateScaleUnit"
        Me.MnTranslateScaleUnit.Size = New System.Drawing.Size(173, 22)
        Me.MnTranslateScaleUnit.Text = "単位の変換"
        '
        'MnTranslateScaleUnitToPoint
        '
        Me.MnTranslateScaleUnitToPoint.Name = "MnTranslateScaleUnitToPoint"
        Me.MnTranslateScaleUnitToPoint.Size = New System.Drawing.Size(135, 22)
        Me.MnTranslateScaleUnitToPoint.Text = "pointに変換"
        '
        'MnTranslateScaleUnitToMm
        '
        Me.MnTranslateScaleUnitToMm.Name = "MnTranslateScaleUnitToMm"
        Me.MnTranslateScaleUnitToMm.Size = New System.Drawing.Size(135, 22)
        Me.MnTranslateScaleUnitToMm.Text = "mmに変換"
        '
        'MnTranslateScaleUnitToInch
        '
        Me.MnTranslateScaleUnitToInch.Name = "MnTranslateScaleUnitToInch"
        Me.MnTranslateScaleUnitToInch.Size = New System.Drawing.Size(135, 22)
        Me.MnTranslateScaleUnitToInch.Text = "inchに変換"
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MnFile, Me.MnEdit})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(984, 24)
        Me.MenuStrip1.TabIndex = 0
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'ToolTip
        '
        Me.ToolTip.IsBalloon = True
        '
        'FmDesigner
        '
        Me.AllowDrop = True
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(984, 566)
        Me.Controls.Add(Me.SplitContainer1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.MinimumSize = New System.Drawing.Size(240, 39)
        Me.Name = "FmDesigner"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Show
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "RapidReport Runner"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        Me.SplitContainer3.Panel1.ResumeLayout(False)
        Me.SplitContainer3.Panel1.PerformLayout()
        Me.SplitContainer3.Panel2.ResumeLayout(False)
        Me.SplitContainer3.Panel2.PerformLayout()
        CType(Me.SplitContainer3, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer3.ResumeLayout(False)
        Me.SplitContainer2.Panel1.ResumeLayout(False)
        Me.SplitContainer2.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer2.ResumeLayout(False)
        Me.SplitContainer4.Panel1.ResumeLayout(False)
        Me.SplitContainer4.Panel2.ResumeLayout(False)
        Me.SplitContainer4.Panel2.PerformLayout()
        CType(Me.SplitContainer4, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer4.ResumeLayout(False)
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents SplitContainer2 As System.Windows.Forms.SplitContainer
    Friend WithEvents UComponentTree As UComponentTree
    Friend WithEvents SplitContainer3 As System.Windows.Forms.SplitContainer
    Friend WithEvents PrintPreviewZoom As UPrintPreviewZoom
    Friend WithEvents ChkBgNotSelectable As System.Windows.Forms.CheckBox
    Friend WithEvents LblScaleUnit As System.Windows.Forms.Label
    Friend WithEvents UVMeasure As UVMeasure
    Friend WithEvents UHMeasure As UHMeasure
    Friend WithEvents ChkVisibleOnlySelected As System.Windows.Forms.CheckBox
    Friend WithEvents ChkSelectContentFix As System.Windows.Forms.CheckBox
    Friend WithEvents ChkBackground As System.Windows.Forms.CheckBox
    Friend WithEvents BtnBackground As System.Windows.Forms.Button
    Friend WithEvents LblEditInfo As System.Windows.Forms.Label
    Friend WithEvents BtnRedo As System.Windows.Forms.Button
    Friend WithEvents BtnUndo As System.Windows.Forms.Button
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents TxtAuxY As System.Windows.Forms.TextBox
    Friend WithEvents TxtAuxX As System.Windows.Forms.TextBox
    Friend WithEvents TxtGridY As System.Windows.Forms.TextBox
    Friend WithEvents TxtGridX As System.Windows.Forms.TextBox
    Friend WithEvents UDesigner As UDesigner
    Friend WithEvents MnFile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MnNew As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents MnSave As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MnSaveAs As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator5 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents MnClose As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MnEdit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MnUndo As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MnRedo As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MnCopy As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MnCut As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MnPaste As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents MnUndoAll As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MnReturnToSavePoint As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MnRedoAll As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator6 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents LblHelpInfo As System.Windows.Forms.Label
    Friend WithEvents BtnExecute As System.Windows.Forms.Button
    Friend WithEvents ToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents SplitContainer4 As System.Windows.Forms.SplitContainer
    Friend WithEvents UPropertyTable As UPropertyTable
    Friend WithEvents LblPropertyHelpKey As System.Windows.Forms.Label
    Friend WithEvents TxtPropertyHelp As System.Windows.Forms.TextBox
    Friend WithEvents ChkElementLock As System.Windows.Forms.CheckBox
    Friend WithEvents MnImportXlsx As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator8 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents MnTranslateScaleUnit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MnTranslateScaleUnitToMm As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MnTranslateScaleUnitToPoint As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MnTranslateScaleUnitToInch As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TxtMemo As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents MnDataSrc As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator3 As ToolStripSeparator
    Friend WithEvents MnImportDesign As ToolStripMenuItem
    Friend WithEvents MnExportDesign As ToolStripMenuItem
End Class
