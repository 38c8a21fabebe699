<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FmSetupFile
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FmSetupFile))
        Me.BtnBack = New System.Windows.Forms.Button()
        Me.BtnNext = New System.Windows.Forms.Button()
        Me.LblPath = New System.Windows.Forms.Label()
        Me.BtnPath = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.LblSheetName = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.LblPos = New System.Windows.Forms.Label()
        Me.SuspendLayout
        '
        'BtnBack
        '
        Me.BtnBack.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom OR System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.BtnBack.Location = New System.Drawing.Point(366, 246)
        Me.BtnBack.Name = "BtnBack"
        Me.BtnBack.Size = New System.Drawing.Size(120, 23)
        Me.BtnBack.TabIndex = 1
        Me.BtnBack.Text = "戻る"
        Me.BtnBack.UseVisualStyleBackColor = true
        '
        'BtnNext
        '
        Me.BtnNext.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom OR System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.BtnNext.Location = New System.Drawing.Point(492, 246)
        Me.BtnNext.Name = "BtnNext"
        Me.BtnNext.Size = New System.Drawing.Size(120, 23)
        Me.BtnNext.TabIndex = 2
        Me.BtnNext.Text = "次へ"
        Me.BtnNext.UseVisualStyleBackColor = true
        '
        'LblPath
        '
        Me.LblPath.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.LblPath.Location = New System.Drawing.Point(12, 93)
        Me.LblPath.Name = "LblPath"
        Me.LblPath.Size = New System.Drawing.Size(474, 23)
        Me.LblPath.TabIndex = 10
        Me.LblPath.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'BtnPath
        '
        Me.BtnPath.Location = New System.Drawing.Point(492, 93)
        Me.BtnPath.Name = "BtnPath"
        Me.BtnPath.Size = New System.Drawing.Size(120, 23)
        Me.BtnPath.TabIndex = 0
        Me.BtnPath.Text = "ファイル選択..."
        Me.BtnPath.UseVisualStyleBackColor = true
        '
        'Label1
        '
        Me.Label1.AutoSize = true
        Me.Label1.Location = New System.Drawing.Point(12, 72)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(254, 12)
        Me.Label1.TabIndex = 12
        Me.Label1.Text = "帳票に渡すデータを含んだファイルを選択してください。"
        '
        'Label2
        '
        Me.Label2.AutoSize = true
        Me.Label2.Location = New System.Drawing.Point(12, 133)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(79, 12)
        Me.Label2.TabIndex = 13
        Me.Label2.Text = "Excelシート名："
        '
        'LblSheetName
        '
        Me.LblSheetName.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.LblSheetName.Location = New System.Drawing.Point(97, 126)
        Me.LblSheetName.Name = "LblSheetName"
        Me.LblSheetName.Size = New System.Drawing.Size(389, 23)
        Me.LblSheetName.TabIndex = 14
        Me.LblSheetName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label3
        '
        Me.Label3.AutoSize = true
        Me.Label3.Location = New System.Drawing.Point(12, 166)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(175, 12)
        Me.Label3.TabIndex = 15
        Me.Label3.Text = "Excelシート内でのデータ取得位置："
        '
        'LblPos
        '
        Me.LblPos.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.LblPos.Location = New System.Drawing.Point(193, 159)
        Me.LblPos.Name = "LblPos"
        Me.LblPos.Size = New System.Drawing.Size(293, 23)
        Me.LblPos.TabIndex = 14
        Me.LblPos.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'FmSetupFile
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6!, 12!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(624, 281)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.LblPos)
        Me.Controls.Add(Me.LblSheetName)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.BtnPath)
        Me.Controls.Add(Me.LblPath)
        Me.Controls.Add(Me.BtnBack)
        Me.Controls.Add(Me.BtnNext)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"),System.Drawing.Icon)
        Me.MaximizeBox = false
        Me.Name = "FmSetupFile"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "RapidReport Runner"
        Me.ResumeLayout(false)
        Me.PerformLayout

End Sub
    Friend WithEvents BtnBack As Button
    Friend WithEvents BtnNext As Button
    Friend WithEvents LblPath As Label
    Friend WithEvents BtnPath As Button
    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents LblSheetName As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents LblPos As Label
End Class
