<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FmSetupDBSelect
    Inherits System.Windows.Forms.Form

    'フォームがクローズするオーバーライドは、コンポーネントの一覧をクリーンアップするために使用されます。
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FmSetupDBSelect))
        Me.TabProvider = New System.Windows.Forms.TabControl()
        Me.TabOdbc = New System.Windows.Forms.TabPage()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.CmbConStringOdbc = New System.Windows.Forms.ComboBox()
        Me.BtnConStringOdbc = New System.Windows.Forms.Button()
        Me.TabOle = New System.Windows.Forms.TabPage()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.CmbConStringOle = New System.Windows.Forms.ComboBox()
        Me.BtnConStringOle = New System.Windows.Forms.Button()
        Me.BtnBack = New System.Windows.Forms.Button()
        Me.BtnQueryBuilder = New System.Windows.Forms.Button()
        Me.BtnQueryEdit = New System.Windows.Forms.Button()
        Me.LblDataBase = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.ChkProtect = New System.Windows.Forms.CheckBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.TxtConName = New System.Windows.Forms.TextBox()
        Me.TabProvider.SuspendLayout()
        Me.TabOdbc.SuspendLayout()
        Me.TabOle.SuspendLayout()
        Me.SuspendLayout()
        '
        'TabProvider
        '
        Me.TabProvider.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TabProvider.Controls.Add(Me.TabOdbc)
        Me.TabProvider.Controls.Add(Me.TabOle)
        Me.TabProvider.Location = New System.Drawing.Point(12, 12)
        Me.TabProvider.Name = "TabProvider"
        Me.TabProvider.SelectedIndex = 0
        Me.TabProvider.Size = New System.Drawing.Size(580, 75)
        Me.TabProvider.TabIndex = 0
        '
        'TabOdbc
        '
        Me.TabOdbc.Controls.Add(Me.Label4)
        Me.TabOdbc.Controls.Add(Me.CmbConStringOdbc)
        Me.TabOdbc.Controls.Add(Me.BtnConStringOdbc)
        Me.TabOdbc.Location = New System.Drawing.Point(4, 22)
        Me.TabOdbc.Name = "TabOdbc"
        Me.TabOdbc.Padding = New System.Windows.Forms.Padding(3)
        Me.TabOdbc.Size = New System.Drawing.Size(572, 49)
        Me.TabOdbc.TabIndex = 1
        Me.TabOdbc.Text = "ODBC"
        Me.TabOdbc.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(3, 18)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(65, 12)
        Me.Label4.TabIndex = 34
        Me.Label4.Text = "接続文字列"
        '
        'CmbConStringOdbc
        '
        Me.CmbConStringOdbc.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CmbConStringOdbc.FormattingEnabled = True
        Me.CmbConStringOdbc.Location = New System.Drawing.Point(74, 15)
        Me.CmbConStringOdbc.Name = "CmbConStringOdbc"
        Me.CmbConStringOdbc.Size = New System.Drawing.Size(420, 20)
        Me.CmbConStringOdbc.TabIndex = 0
        '
        'BtnConStringOdbc
        '
        Me.BtnConStringOdbc.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnConStringOdbc.Location = New System.Drawing.Point(500, 13)
        Me.BtnConStringOdbc.Name = "BtnConStringOdbc"
        Me.BtnConStringOdbc.Size = New System.Drawing.Size(50, 23)
        Me.BtnConStringOdbc.TabIndex = 1
        Me.BtnConStringOdbc.Text = "・・・"
        Me.BtnConStringOdbc.UseVisualStyleBackColor = True
        '
        'TabOle
        '
        Me.TabOle.Controls.Add(Me.Label1)
        Me.TabOle.Controls.Add(Me.CmbConStringOle)
        Me.TabOle.Controls.Add(Me.BtnConStringOle)
        Me.TabOle.Location = New System.Drawing.Point(4, 22)
        Me.TabOle.Name = "TabOle"
        Me.TabOle.Padding = New System.Windows.Forms.Padding(3)
        Me.TabOle.Size = New System.Drawing.Size(572, 49)
        Me.TabOle.TabIndex = 0
        Me.TabOle.Text = "OLE DB"
        Me.TabOle.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(3, 18)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(65, 12)
        Me.Label1.TabIndex = 31
        Me.Label1.Text = "接続文字列"
        '
        'CmbConStringOle
        '
        Me.CmbConStringOle.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CmbConStringOle.FormattingEnabled = True
        Me.CmbConStringOle.Location = New System.Drawing.Point(74, 15)
        Me.CmbConStringOle.Name = "CmbConStringOle"
        Me.CmbConStringOle.Size = New System.Drawing.Size(420, 20)
        Me.CmbConStringOle.TabIndex = 0
        '
        'BtnConStringOle
        '
        Me.BtnConStringOle.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnConStringOle.Location = New System.Drawing.Point(500, 13)
        Me.BtnConStringOle.Name = "BtnConStringOle"
        Me.BtnConStringOle.Size = New System.Drawing.Size(50, 23)
        Me.BtnConStringOle.TabIndex = 1
        Me.BtnConStringOle.Text = "・・・"
        Me.BtnConStringOle.UseVisualStyleBackColor = True
        '
        'BtnBack
        '
        Me.BtnBack.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnBack.Location = New System.Drawing.Point(468, 266)
        Me.BtnBack.Name = "BtnBack"
        Me.BtnBack.Size = New System.Drawing.Size(120, 23)
        Me.BtnBack.TabIndex = 5
        Me.BtnBack.Text = "戻る"
        Me.BtnBack.UseVisualStyleBackColor = True
        '
        'BtnQueryBuilder
        '
        Me.BtnQueryBuilder.Location = New System.Drawing.Point(12, 134)
        Me.BtnQueryBuilder.Name = "BtnQueryBuilder"
        Me.BtnQueryBuilder.Size = New System.Drawing.Size(180, 59)
        Me.BtnQueryBuilder.TabIndex = 3
        Me.BtnQueryBuilder.Text = "クエリビルダを利用する"
        Me.BtnQueryBuilder.UseVisualStyleBackColor = True
        '
        'BtnQueryEdit
        '
        Me.BtnQueryEdit.Location = New System.Drawing.Point(12, 199)
        Me.BtnQueryEdit.Name = "BtnQueryEdit"
        Me.BtnQueryEdit.Size = New System.Drawing.Size(180, 64)
        Me.BtnQueryEdit.TabIndex = 4
        Me.BtnQueryEdit.Text = "SQLを直接入力する"
        Me.BtnQueryEdit.UseVisualStyleBackColor = True
        '
        'LblDataBase
        '
        Me.LblDataBase.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LblDataBase.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.LblDataBase.Location = New System.Drawing.Point(198, 134)
        Me.LblDataBase.Name = "LblDataBase"
        Me.LblDataBase.Size = New System.Drawing.Size(390, 59)
        Me.LblDataBase.TabIndex = 4
        Me.LblDataBase.Text = "クエリビルダツールを利用してデータを取得します。" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "接続先のデータベースが、MySQL / PostgreSQL / Orac" &
    "le / SQL Server" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "のいずれかである必要があります。"
        Me.LblDataBase.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label7
        '
        Me.Label7.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label7.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Label7.Location = New System.Drawing.Point(198, 199)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(390, 64)
        Me.Label7.TabIndex = 5
        Me.Label7.Text = "SQL文を直接入力してデータを取得します。"
        Me.Label7.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ChkProtect
        '
        Me.ChkProtect.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ChkProtect.AutoSize = True
        Me.ChkProtect.Location = New System.Drawing.Point(436, 101)
        Me.ChkProtect.Name = "ChkProtect"
        Me.ChkProtect.Size = New System.Drawing.Size(152, 16)
        Me.ChkProtect.TabIndex = 2
        Me.ChkProtect.Text = "接続設定をパスワード保護"
        Me.ChkProtect.UseVisualStyleBackColor = True
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(19, 101)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(65, 12)
        Me.Label8.TabIndex = 6
        Me.Label8.Text = "接続設定名"
        '
        'TxtConName
        '
        Me.TxtConName.Location = New System.Drawing.Point(90, 98)
        Me.TxtConName.Name = "TxtConName"
        Me.TxtConName.Size = New System.Drawing.Size(300, 19)
        Me.TxtConName.TabIndex = 1
        '
        'FmSetupDBSelect
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(604, 301)
        Me.Controls.Add(Me.TxtConName)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.ChkProtect)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.LblDataBase)
        Me.Controls.Add(Me.BtnQueryEdit)
        Me.Controls.Add(Me.BtnQueryBuilder)
        Me.Controls.Add(Me.BtnBack)
        Me.Controls.Add(Me.TabProvider)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "FmSetupDBSelect"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "RapidReport Runner"
        Me.TabProvider.ResumeLayout(False)
        Me.TabOdbc.ResumeLayout(False)
        Me.TabOdbc.PerformLayout()
        Me.TabOle.ResumeLayout(False)
        Me.TabOle.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TabProvider As TabControl
    Friend WithEvents Label1 As Label
    Friend WithEvents CmbConStringOle As ComboBox
    Friend WithEvents BtnConStringOle As Button
    Friend WithEvents Label4 As Label
    Friend WithEvents CmbConStringOdbc As ComboBox
    Friend WithEvents BtnConStringOdbc As Button
    Friend WithEvents TabOdbc As TabPage
    Friend WithEvents TabOle As TabPage
    Friend WithEvents BtnBack As Button
    Friend WithEvents BtnQueryBuilder As Button
    Friend WithEvents BtnQueryEdit As Button
    Friend WithEvents LblDataBase As Label
    Friend WithEvents Label7 As Label
    Friend WithEvents ChkProtect As CheckBox
    Friend WithEvents Label8 As Label
    Friend WithEvents TxtConName As TextBox
End Class
