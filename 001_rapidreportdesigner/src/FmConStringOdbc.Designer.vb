<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FmConStringOdbc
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
        Me.Label1 = New System.Windows.Forms.Label()
        Me.LblDriver = New System.Windows.Forms.Label()
        Me.TxtDriver = New System.Windows.Forms.TextBox()
        Me.LblDsn = New System.Windows.Forms.Label()
        Me.TxtDsn = New System.Windows.Forms.TextBox()
        Me.LblServer = New System.Windows.Forms.Label()
        Me.TxtServer = New System.Windows.Forms.TextBox()
        Me.LblPort = New System.Windows.Forms.Label()
        Me.TxtPort = New System.Windows.Forms.TextBox()
        Me.LblDatabase = New System.Windows.Forms.Label()
        Me.TxtDatabase = New System.Windows.Forms.TextBox()
        Me.LblUid = New System.Windows.Forms.Label()
        Me.TxtUid = New System.Windows.Forms.TextBox()
        Me.LblPwd = New System.Windows.Forms.Label()
        Me.TxtPwd = New System.Windows.Forms.TextBox()
        Me.LblOther = New System.Windows.Forms.Label()
        Me.TxtOther = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.TxtConString = New System.Windows.Forms.TextBox()
        Me.BtnCancel = New System.Windows.Forms.Button()
        Me.BtnOk = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Text = "ODBC接続文字列の各項目を入力してください。"
        Me.Label1.Location = New System.Drawing.Point(12, 12)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(276, 12)
        Me.Label1.TabIndex = 0
        '
        'LblDriver
        '
        Me.LblDriver.AutoSize = True
        Me.LblDriver.Text = "ドライバ"
        Me.LblDriver.Location = New System.Drawing.Point(12, 39)
        Me.LblDriver.Name = "LblDriver"
        Me.LblDriver.Size = New System.Drawing.Size(48, 12)
        Me.LblDriver.TabIndex = 1
        '
        'TxtDriver
        '
        Me.TxtDriver.Location = New System.Drawing.Point(140, 36)
        Me.TxtDriver.Name = "TxtDriver"
        Me.TxtDriver.Size = New System.Drawing.Size(332, 19)
        Me.TxtDriver.TabIndex = 2
        '
        'LblDsn
        '
        Me.LblDsn.AutoSize = True
        Me.LblDsn.Text = "データソース名(DSN)"
        Me.LblDsn.Location = New System.Drawing.Point(12, 65)
        Me.LblDsn.Name = "LblDsn"
        Me.LblDsn.Size = New System.Drawing.Size(144, 12)
        Me.LblDsn.TabIndex = 3
        '
        'TxtDsn
        '
        Me.TxtDsn.Location = New System.Drawing.Point(140, 62)
        Me.TxtDsn.Name = "TxtDsn"
        Me.TxtDsn.Size = New System.Drawing.Size(332, 19)
        Me.TxtDsn.TabIndex = 4
        '
        'LblServer
        '
        Me.LblServer.AutoSize = True
        Me.LblServer.Text = "サーバー"
        Me.LblServer.Location = New System.Drawing.Point(12, 91)
        Me.LblServer.Name = "LblServer"
        Me.LblServer.Size = New System.Drawing.Size(48, 12)
        Me.LblServer.TabIndex = 5
        '
        'TxtServer
        '
        Me.TxtServer.ImeMode = System.Windows.Forms.ImeMode.Disable
        Me.TxtServer.Location = New System.Drawing.Point(140, 88)
        Me.TxtServer.Name = "TxtServer"
        Me.TxtServer.Size = New System.Drawing.Size(332, 19)
        Me.TxtServer.TabIndex = 6
        '
        'LblPort
        '
        Me.LblPort.AutoSize = True
        Me.LblPort.Text = "ポート"
        Me.LblPort.Location = New System.Drawing.Point(12, 117)
        Me.LblPort.Name = "LblPort"
        Me.LblPort.Size = New System.Drawing.Size(36, 12)
        Me.LblPort.TabIndex = 7
        '
        'TxtPort
        '
        Me.TxtPort.ImeMode = System.Windows.Forms.ImeMode.Disable
        Me.TxtPort.Location = New System.Drawing.Point(140, 114)
        Me.TxtPort.Name = "TxtPort"
        Me.TxtPort.Size = New System.Drawing.Size(332, 19)
        Me.TxtPort.TabIndex = 8
        '
        'LblDatabase
        '
        Me.LblDatabase.AutoSize = True
        Me.LblDatabase.Text = "データベース"
        Me.LblDatabase.Location = New System.Drawing.Point(12, 143)
        Me.LblDatabase.Name = "LblDatabase"
        Me.LblDatabase.Size = New System.Drawing.Size(72, 12)
        Me.LblDatabase.TabIndex = 9
        '
        'TxtDatabase
        '
        Me.TxtDatabase.Location = New System.Drawing.Point(140, 140)
        Me.TxtDatabase.Name = "TxtDatabase"
        Me.TxtDatabase.Size = New System.Drawing.Size(332, 19)
        Me.TxtDatabase.TabIndex = 10
        '
        'LblUid
        '
        Me.LblUid.AutoSize = True
        Me.LblUid.Text = "ユーザーID"
        Me.LblUid.Location = New System.Drawing.Point(12, 169)
        Me.LblUid.Name = "LblUid"
        Me.LblUid.Size = New System.Drawing.Size(72, 12)
        Me.LblUid.TabIndex = 11
        '
        'TxtUid
        '
        Me.TxtUid.ImeMode = System.Windows.Forms.ImeMode.Disable
        Me.TxtUid.Location = New System.Drawing.Point(140, 166)
        Me.TxtUid.Name = "TxtUid"
        Me.TxtUid.Size = New System.Drawing.Size(332, 19)
        Me.TxtUid.TabIndex = 12
        '
        'LblPwd
        '
        Me.LblPwd.AutoSize = True
        Me.LblPwd.Text = "パスワード"
        Me.LblPwd.Location = New System.Drawing.Point(12, 195)
        Me.LblPwd.Name = "LblPwd"
        Me.LblPwd.Size = New System.Drawing.Size(60, 12)
        Me.LblPwd.TabIndex = 13
        '
        'TxtPwd
        '
        Me.TxtPwd.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.TxtPwd.ImeMode = System.Windows.Forms.ImeMode.Disable
        Me.TxtPwd.Location = New System.Drawing.Point(140, 192)
        Me.TxtPwd.Name = "TxtPwd"
        Me.TxtPwd.Size = New System.Drawing.Size(332, 19)
        Me.TxtPwd.TabIndex = 14
        '
        'LblOther
        '
        Me.LblOther.AutoSize = True
        Me.LblOther.Text = "その他の設定"
        Me.LblOther.Location = New System.Drawing.Point(12, 221)
        Me.LblOther.Name = "LblOther"
        Me.LblOther.Size = New System.Drawing.Size(72, 12)
        Me.LblOther.TabIndex = 15
        '
        'TxtOther
        '
        Me.TxtOther.Location = New System.Drawing.Point(140, 218)
        Me.TxtOther.Name = "TxtOther"
        Me.TxtOther.Size = New System.Drawing.Size(332, 19)
        Me.TxtOther.TabIndex = 16
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Text = "接続文字列"
        Me.Label2.Location = New System.Drawing.Point(12, 248)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(60, 12)
        Me.Label2.TabIndex = 17
        '
        'TxtConString
        '
        Me.TxtConString.Multiline = True
        Me.TxtConString.ReadOnly = True
        Me.TxtConString.TabStop = False
        Me.TxtConString.Location = New System.Drawing.Point(12, 266)
        Me.TxtConString.Name = "TxtConString"
        Me.TxtConString.Size = New System.Drawing.Size(460, 40)
        Me.TxtConString.TabIndex = 18
        '
        'BtnCancel
        '
        Me.BtnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnCancel.Text = "キャンセル"
        Me.BtnCancel.UseVisualStyleBackColor = True
        Me.BtnCancel.Location = New System.Drawing.Point(352, 316)
        Me.BtnCancel.Name = "BtnCancel"
        Me.BtnCancel.Size = New System.Drawing.Size(120, 23)
        Me.BtnCancel.TabIndex = 19
        '
        'BtnOk
        '
        Me.BtnOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnOk.Text = "OK"
        Me.BtnOk.UseVisualStyleBackColor = True
        Me.BtnOk.Location = New System.Drawing.Point(226, 316)
        Me.BtnOk.Name = "BtnOk"
        Me.BtnOk.Size = New System.Drawing.Size(120, 23)
        Me.BtnOk.TabIndex = 20
        '
        'FmConStringOdbc
        '
        Me.AcceptButton = Me.BtnOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.BtnCancel
        Me.ClientSize = New System.Drawing.Size(484, 351)
        Me.Controls.Add(Me.BtnOk)
        Me.Controls.Add(Me.BtnCancel)
        Me.Controls.Add(Me.TxtConString)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.TxtOther)
        Me.Controls.Add(Me.LblOther)
        Me.Controls.Add(Me.TxtPwd)
        Me.Controls.Add(Me.LblPwd)
        Me.Controls.Add(Me.TxtUid)
        Me.Controls.Add(Me.LblUid)
        Me.Controls.Add(Me.TxtDatabase)
        Me.Controls.Add(Me.LblDatabase)
        Me.Controls.Add(Me.TxtPort)
        Me.Controls.Add(Me.LblPort)
        Me.Controls.Add(Me.TxtServer)
        Me.Controls.Add(Me.LblServer)
        Me.Controls.Add(Me.TxtDsn)
        Me.Controls.Add(Me.LblDsn)
        Me.Controls.Add(Me.TxtDriver)
        Me.Controls.Add(Me.LblDriver)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FmConStringOdbc"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "ODBC接続文字列の作成"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents LblDriver As System.Windows.Forms.Label
    Friend WithEvents TxtDriver As System.Windows.Forms.TextBox
    Friend WithEvents LblDsn As System.Windows.Forms.Label
    Friend WithEvents TxtDsn As System.Windows.Forms.TextBox
    Friend WithEvents LblServer As System.Windows.Forms.Label
    Friend WithEvents TxtServer As System.Windows.Forms.TextBox
    Friend WithEvents LblPort As System.Windows.Forms.Label
    Friend WithEvents TxtPort As System.Windows.Forms.TextBox
    Friend WithEvents LblDatabase As System.Windows.Forms.Label
    Friend WithEvents TxtDatabase As System.Windows.Forms.TextBox
    Friend WithEvents LblUid As System.Windows.Forms.Label
    Friend WithEvents TxtUid As System.Windows.Forms.TextBox
    Friend WithEvents LblPwd As System.Windows.Forms.Label
    Friend WithEvents TxtPwd As System.Windows.Forms.TextBox
    Friend WithEvents LblOther As System.Windows.Forms.Label
    Friend WithEvents TxtOther As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents TxtConString As System.Windows.Forms.TextBox
    Friend WithEvents BtnCancel As System.Windows.Forms.Button
    Friend WithEvents BtnOk As System.Windows.Forms.Button
End Class
