<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FmQueryBuilderDBType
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
        Me.RadMySql = New System.Windows.Forms.RadioButton()
        Me.RadPostgres = New System.Windows.Forms.RadioButton()
        Me.RadOracle = New System.Windows.Forms.RadioButton()
        Me.RadSqlServer = New System.Windows.Forms.RadioButton()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.BtnSelect = New System.Windows.Forms.Button()
        Me.BtnCancel = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.LblProviderInfo = New System.Windows.Forms.Label()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'RadMySql
        '
        Me.RadMySql.AutoSize = True
        Me.RadMySql.Checked = True
        Me.RadMySql.Location = New System.Drawing.Point(10, 20)
        Me.RadMySql.Name = "RadMySql"
        Me.RadMySql.Size = New System.Drawing.Size(59, 16)
        Me.RadMySql.TabIndex = 0
        Me.RadMySql.TabStop = True
        Me.RadMySql.Text = "MySQL"
        Me.RadMySql.UseVisualStyleBackColor = True
        '
        'RadPostgres
        '
        Me.RadPostgres.AutoSize = True
        Me.RadPostgres.Location = New System.Drawing.Point(10, 45)
        Me.RadPostgres.Name = "RadPostgres"
        Me.RadPostgres.Size = New System.Drawing.Size(83, 16)
        Me.RadPostgres.TabIndex = 1
        Me.RadPostgres.Text = "PostgreSQL"
        Me.RadPostgres.UseVisualStyleBackColor = True
        '
        'RadOracle
        '
        Me.RadOracle.AutoSize = True
        Me.RadOracle.Location = New System.Drawing.Point(120, 20)
        Me.RadOracle.Name = "RadOracle"
        Me.RadOracle.Size = New System.Drawing.Size(56, 16)
        Me.RadOracle.TabIndex = 2
        Me.RadOracle.Text = "Oracle"
        Me.RadOracle.UseVisualStyleBackColor = True
        '
        'RadSqlServer
        '
        Me.RadSqlServer.AutoSize = True
        Me.RadSqlServer.Location = New System.Drawing.Point(120, 45)
        Me.RadSqlServer.Name = "RadSqlServer"
        Me.RadSqlServer.Size = New System.Drawing.Size(81, 16)
        Me.RadSqlServer.TabIndex = 3
        Me.RadSqlServer.Text = "SQL Server"
        Me.RadSqlServer.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 46)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(224, 12)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "接続先データベースの種類を選択してください。"
        '
        'BtnSelect
        '
        Me.BtnSelect.Location = New System.Drawing.Point(197, 146)
        Me.BtnSelect.Name = "BtnSelect"
        Me.BtnSelect.Size = New System.Drawing.Size(75, 23)
        Me.BtnSelect.TabIndex = 1
        Me.BtnSelect.Text = "選択"
        Me.BtnSelect.UseVisualStyleBackColor = True
        '
        'BtnCancel
        '
        Me.BtnCancel.Location = New System.Drawing.Point(115, 146)
        Me.BtnCancel.Name = "BtnCancel"
        Me.BtnCancel.Size = New System.Drawing.Size(75, 23)
        Me.BtnCancel.TabIndex = 2
        Me.BtnCancel.Text = "キャンセル"
        Me.BtnCancel.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.RadMySql)
        Me.GroupBox1.Controls.Add(Me.RadPostgres)
        Me.GroupBox1.Controls.Add(Me.RadOracle)
        Me.GroupBox1.Controls.Add(Me.RadSqlServer)
        Me.GroupBox1.Location = New System.Drawing.Point(14, 61)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(258, 79)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 20)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(47, 12)
        Me.Label2.TabIndex = 7
        Me.Label2.Text = "接続先："
        '
        'LblProviderInfo
        '
        Me.LblProviderInfo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LblProviderInfo.Location = New System.Drawing.Point(65, 20)
        Me.LblProviderInfo.Name = "LblProviderInfo"
        Me.LblProviderInfo.Size = New System.Drawing.Size(207, 12)
        Me.LblProviderInfo.TabIndex = 110
        '
        'FmQueryBuilderDBType
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(284, 181)
        Me.ControlBox = False
        Me.Controls.Add(Me.LblProviderInfo)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.BtnCancel)
        Me.Controls.Add(Me.BtnSelect)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Name = "FmQueryBuilderDBType"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "データベース種類の選択"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents RadMySql As RadioButton
    Friend WithEvents RadPostgres As RadioButton
    Friend WithEvents RadOracle As RadioButton
    Friend WithEvents RadSqlServer As RadioButton
    Friend WithEvents Label1 As Label
    Friend WithEvents BtnSelect As Button
    Friend WithEvents BtnCancel As Button
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents Label2 As Label
    Friend WithEvents LblProviderInfo As Label
End Class
