<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FmQueryBuilderInvalid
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
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.TxtErrors = New System.Windows.Forms.TextBox()
        Me.BtnBack = New System.Windows.Forms.Button()
        Me.BtnNewQuery = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(298, 12)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "作成済みのクエリは、このデータベースに対して実行できません。"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 25)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(286, 12)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "※接続先か、スキーマ定義が変更された可能性があります。"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 54)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(56, 12)
        Me.Label3.TabIndex = 2
        Me.Label3.Text = "エラー内容"
        '
        'TxtErrors
        '
        Me.TxtErrors.Location = New System.Drawing.Point(14, 69)
        Me.TxtErrors.Multiline = True
        Me.TxtErrors.Name = "TxtErrors"
        Me.TxtErrors.ReadOnly = True
        Me.TxtErrors.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.TxtErrors.Size = New System.Drawing.Size(358, 210)
        Me.TxtErrors.TabIndex = 2
        '
        'BtnBack
        '
        Me.BtnBack.Location = New System.Drawing.Point(14, 297)
        Me.BtnBack.Name = "BtnBack"
        Me.BtnBack.Size = New System.Drawing.Size(358, 23)
        Me.BtnBack.TabIndex = 0
        Me.BtnBack.Text = "クエリを保持して接続設定をやり直す"
        Me.BtnBack.UseVisualStyleBackColor = True
        '
        'BtnNewQuery
        '
        Me.BtnNewQuery.Location = New System.Drawing.Point(14, 326)
        Me.BtnNewQuery.Name = "BtnNewQuery"
        Me.BtnNewQuery.Size = New System.Drawing.Size(358, 23)
        Me.BtnNewQuery.TabIndex = 1
        Me.BtnNewQuery.Text = "クエリを廃棄して再作成する"
        Me.BtnNewQuery.UseVisualStyleBackColor = True
        '
        'FmQueryBuilderInvalid
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(384, 361)
        Me.ControlBox = False
        Me.Controls.Add(Me.BtnNewQuery)
        Me.Controls.Add(Me.BtnBack)
        Me.Controls.Add(Me.TxtErrors)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Name = "FmQueryBuilderInvalid"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "確認"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents TxtErrors As System.Windows.Forms.TextBox
    Friend WithEvents BtnBack As System.Windows.Forms.Button
    Friend WithEvents BtnNewQuery As System.Windows.Forms.Button
End Class
