<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FmSetupSelect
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

    'Windows フォーム デザイナで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナで必要です。
    'Windows フォーム デザイナを使用して変更できます。  
    'コード エディタを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FmSetupSelect))
        Me.Label3 = New System.Windows.Forms.Label()
        Me.BtnClose = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.LblDataBase = New System.Windows.Forms.Label()
        Me.BtnEdit = New System.Windows.Forms.Button()
        Me.BtnFile = New System.Windows.Forms.Button()
        Me.BtnDataBase = New System.Windows.Forms.Button()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.MnFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnOpen = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnRecentFiles = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.MnClose = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnRegist = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(11, 35)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(360, 12)
        Me.Label3.TabIndex = 16
        Me.Label3.Text = "帳票に出力するデータの取得方法を、以下のいずれかから選択してください。"
        '
        'BtnClose
        '
        Me.BtnClose.Location = New System.Drawing.Point(402, 239)
        Me.BtnClose.Name = "BtnClose"
        Me.BtnClose.Size = New System.Drawing.Size(210, 30)
        Me.BtnClose.TabIndex = 15
        Me.BtnClose.Text = "閉じる"
        Me.BtnClose.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Label2.Location = New System.Drawing.Point(169, 178)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(443, 50)
        Me.Label2.TabIndex = 11
        Me.Label2.Text = "データを直接入力します。" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "クリップボードからデータを貼り付けることもできます。"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label1
        '
        Me.Label1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Label1.Location = New System.Drawing.Point(169, 118)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(443, 50)
        Me.Label1.TabIndex = 12
        Me.Label1.Text = "ExcelまたはCSVファイルからデータを取得します。" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "最初の行の内容が列名として設定されます。"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'LblDataBase
        '
        Me.LblDataBase.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.LblDataBase.Location = New System.Drawing.Point(169, 58)
        Me.LblDataBase.Name = "LblDataBase"
        Me.LblDataBase.Size = New System.Drawing.Size(443, 50)
        Me.LblDataBase.TabIndex = 13
        Me.LblDataBase.Text = "ODBCまたはOLE DB接続でのデータ取得を行います。" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "クエリビルダツールを利用するか、またはS" & _
    "QL文を直接指定する方法のいずれかを選べます。"
        Me.LblDataBase.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'BtnEdit
        '
        Me.BtnEdit.Location = New System.Drawing.Point(13, 178)
        Me.BtnEdit.Name = "BtnEdit"
        Me.BtnEdit.Size = New System.Drawing.Size(150, 50)
        Me.BtnEdit.TabIndex = 14
        Me.BtnEdit.Text = "直接入力"
        Me.BtnEdit.UseVisualStyleBackColor = True
        '
        'BtnFile
        '
        Me.BtnFile.Location = New System.Drawing.Point(13, 118)
        Me.BtnFile.Name = "BtnFile"
        Me.BtnFile.Size = New System.Drawing.Size(150, 50)
        Me.BtnFile.TabIndex = 10
        Me.BtnFile.Text = "ファイルから取得"
        Me.BtnFile.UseVisualStyleBackColor = True
        '
        'BtnDataBase
        '
        Me.BtnDataBase.Location = New System.Drawing.Point(13, 58)
        Me.BtnDataBase.Name = "BtnDataBase"
        Me.BtnDataBase.Size = New System.Drawing.Size(150, 50)
        Me.BtnDataBase.TabIndex = 9
        Me.BtnDataBase.Text = "データベースから取得"
        Me.BtnDataBase.UseVisualStyleBackColor = True
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MnFile, Me.MnRegist})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(624, 24)
        Me.MenuStrip1.TabIndex = 17
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'MnFile
        '
        Me.MnFile.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MnOpen, Me.MnRecentFiles, Me.ToolStripSeparator1, Me.MnClose})
        Me.MnFile.Name = "MnFile"
        Me.MnFile.Size = New System.Drawing.Size(53, 20)
        Me.MnFile.Text = "ファイル"
        '
        'MnOpen
        '
        Me.MnOpen.Name = "MnOpen"
        Me.MnOpen.Size = New System.Drawing.Size(161, 22)
        Me.MnOpen.Text = "ファイルを開く"
        '
        'MnRecentFiles
        '
        Me.MnRecentFiles.Name = "MnRecentFiles"
        Me.MnRecentFiles.Size = New System.Drawing.Size(161, 22)
        Me.MnRecentFiles.Text = "最近使ったファイル"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(158, 6)
        '
        'MnClose
        '
        Me.MnClose.Name = "MnClose"
        Me.MnClose.Size = New System.Drawing.Size(161, 22)
        Me.MnClose.Text = "終了"
        '
        'MnRegist
        '
        Me.MnRegist.Name = "MnRegist"
        Me.MnRegist.Size = New System.Drawing.Size(43, 20)
        Me.MnRegist.Text = "登録"
        '
        'FmSetupSelect
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(624, 281)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.BtnClose)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.LblDataBase)
        Me.Controls.Add(Me.BtnEdit)
        Me.Controls.Add(Me.BtnFile)
        Me.Controls.Add(Me.BtnDataBase)
        Me.Controls.Add(Me.MenuStrip1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.MaximizeBox = False
        Me.MinimumSize = New System.Drawing.Size(640, 320)
        Me.Name = "FmSetupSelect"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "RapidReport Runner"
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents BtnClose As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents LblDataBase As System.Windows.Forms.Label
    Friend WithEvents BtnEdit As System.Windows.Forms.Button
    Friend WithEvents BtnFile As System.Windows.Forms.Button
    Friend WithEvents BtnDataBase As System.Windows.Forms.Button
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents MnFile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MnRegist As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MnOpen As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MnRecentFiles As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MnClose As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
End Class
