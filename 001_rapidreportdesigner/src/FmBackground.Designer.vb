<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FmBackground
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
        Me.BtnOpen = New System.Windows.Forms.Button()
        Me.BtnClear = New System.Windows.Forms.Button()
        Me.LblImage = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.NumX = New System.Windows.Forms.NumericUpDown()
        Me.NumY = New System.Windows.Forms.NumericUpDown()
        Me.NumScale = New System.Windows.Forms.NumericUpDown()
        Me.NumAlpha = New System.Windows.Forms.NumericUpDown()
        CType(Me.NumX, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumY, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumScale, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumAlpha, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'BtnOpen
        '
        Me.BtnOpen.Location = New System.Drawing.Point(12, 12)
        Me.BtnOpen.Name = "BtnOpen"
        Me.BtnOpen.Size = New System.Drawing.Size(100, 28)
        Me.BtnOpen.TabIndex = 0
        Me.BtnOpen.Text = "画像を開く..."
        Me.BtnOpen.UseVisualStyleBackColor = True
        '
        'BtnClear
        '
        Me.BtnClear.Location = New System.Drawing.Point(118, 12)
        Me.BtnClear.Name = "BtnClear"
        Me.BtnClear.Size = New System.Drawing.Size(70, 28)
        Me.BtnClear.TabIndex = 1
        Me.BtnClear.Text = "クリア"
        Me.BtnClear.UseVisualStyleBackColor = True
        '
        'LblImage
        '
        Me.LblImage.Location = New System.Drawing.Point(12, 46)
        Me.LblImage.Name = "LblImage"
        Me.LblImage.Size = New System.Drawing.Size(176, 14)
        Me.LblImage.TabIndex = 2
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(12, 70)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(80, 14)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "左位置(pt)"
        '
        'NumX
        '
        Me.NumX.DecimalPlaces = 1
        Me.NumX.Location = New System.Drawing.Point(98, 68)
        Me.NumX.Maximum = New Decimal(New Integer() {5000, 0, 0, 0})
        Me.NumX.Minimum = New Decimal(New Integer() {5000, 0, 0, -2147483648})
        Me.NumX.Name = "NumX"
        Me.NumX.Size = New System.Drawing.Size(90, 19)
        Me.NumX.TabIndex = 4
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(12, 96)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(80, 14)
        Me.Label2.TabIndex = 5
        Me.Label2.Text = "上位置(pt)"
        '
        'NumY
        '
        Me.NumY.DecimalPlaces = 1
        Me.NumY.Location = New System.Drawing.Point(98, 94)
        Me.NumY.Maximum = New Decimal(New Integer() {5000, 0, 0, 0})
        Me.NumY.Minimum = New Decimal(New Integer() {5000, 0, 0, -2147483648})
        Me.NumY.Name = "NumY"
        Me.NumY.Size = New System.Drawing.Size(90, 19)
        Me.NumY.TabIndex = 6
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(12, 122)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(80, 14)
        Me.Label3.TabIndex = 7
        Me.Label3.Text = "倍率(%)"
        '
        'NumScale
        '
        Me.NumScale.Location = New System.Drawing.Point(98, 120)
        Me.NumScale.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.NumScale.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.NumScale.Name = "NumScale"
        Me.NumScale.Size = New System.Drawing.Size(90, 19)
        Me.NumScale.TabIndex = 8
        Me.NumScale.Value = New Decimal(New Integer() {100, 0, 0, 0})
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(12, 148)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(80, 14)
        Me.Label4.TabIndex = 9
        Me.Label4.Text = "濃さ(0-255)"
        '
        'NumAlpha
        '
        Me.NumAlpha.Location = New System.Drawing.Point(98, 146)
        Me.NumAlpha.Maximum = New Decimal(New Integer() {255, 0, 0, 0})
        Me.NumAlpha.Name = "NumAlpha"
        Me.NumAlpha.Size = New System.Drawing.Size(90, 19)
        Me.NumAlpha.TabIndex = 10
        Me.NumAlpha.Value = New Decimal(New Integer() {128, 0, 0, 0})
        '
        'FmBackground
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(200, 178)
        Me.Controls.Add(Me.BtnOpen)
        Me.Controls.Add(Me.BtnClear)
        Me.Controls.Add(Me.LblImage)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.NumX)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.NumY)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.NumScale)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.NumAlpha)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "FmBackground"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "背景画像"
        CType(Me.NumX, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumY, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumScale, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumAlpha, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents BtnOpen As System.Windows.Forms.Button
    Friend WithEvents BtnClear As System.Windows.Forms.Button
    Friend WithEvents LblImage As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents NumX As System.Windows.Forms.NumericUpDown
    Friend WithEvents NumY As System.Windows.Forms.NumericUpDown
    Friend WithEvents NumScale As System.Windows.Forms.NumericUpDown
    Friend WithEvents NumAlpha As System.Windows.Forms.NumericUpDown
End Class
