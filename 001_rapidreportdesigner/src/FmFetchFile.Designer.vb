Imports Newtonsoft.Json
Imports NPOI.SS.UserModel
Imports NPOI.XSSF.UserModel
Imports teltarix.csv
Imports teltarix.table

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class FmFetchFile
    Inherits FmFetch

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
        Label3 = New System.Windows.Forms.Label()
        LblPos = New System.Windows.Forms.Label()
        LblSheetName = New System.Windows.Forms.Label()
        Label2 = New System.Windows.Forms.Label()
        Label1 = New System.Windows.Forms.Label()
        BtnPath = New System.Windows.Forms.Button()
        LblPath = New System.Windows.Forms.Label()
        BtnReset = New System.Windows.Forms.Button()
        LblCaption = New System.Windows.Forms.Label()
        Label4 = New System.Windows.Forms.Label()
        GroupBox1 = New System.Windows.Forms.GroupBox()
        GroupBox1.SuspendLayout()
        SuspendLayout()
        ' 
        ' Label3
        ' 
        Label3.AutoSize = True
        Label3.Location = New System.Drawing.Point(200, 251)
        Label3.Name = "Label3"
        Label3.Size = New System.Drawing.Size(175, 12)
        Label3.TabIndex = 108
        Label3.Text = "Excelシート内でのデータ取得位置："
        ' 
        ' LblPos
        ' 
        LblPos.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        LblPos.Location = New System.Drawing.Point(381, 244)
        LblPos.Name = "LblPos"
        LblPos.Size = New System.Drawing.Size(419, 23)
        LblPos.TabIndex = 106
        LblPos.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        ' 
        ' LblSheetName
        ' 
        LblSheetName.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        LblSheetName.Location = New System.Drawing.Point(285, 211)
        LblSheetName.Name = "LblSheetName"
        LblSheetName.Size = New System.Drawing.Size(515, 23)
        LblSheetName.TabIndex = 107
        LblSheetName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        ' 
        ' Label2
        ' 
        Label2.AutoSize = True
        Label2.Location = New System.Drawing.Point(200, 218)
        Label2.Name = "Label2"
        Label2.Size = New System.Drawing.Size(79, 12)
        Label2.TabIndex = 105
        Label2.Text = "Excelシート名："
        ' 
        ' Label1
        ' 
        Label1.AutoSize = True
        Label1.Location = New System.Drawing.Point(200, 157)
        Label1.Name = "Label1"
        Label1.Size = New System.Drawing.Size(254, 12)
        Label1.TabIndex = 104
        Label1.Text = "帳票に渡すデータを含んだファイルを選択してください。"
        ' 
        ' BtnPath
        ' 
        BtnPath.Location = New System.Drawing.Point(806, 178)
        BtnPath.Name = "BtnPath"
        BtnPath.Size = New System.Drawing.Size(120, 23)
        BtnPath.TabIndex = 0
        BtnPath.Text = "ファイル選択..."
        BtnPath.UseVisualStyleBackColor = True
        ' 
        ' LblPath
        ' 
        LblPath.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        LblPath.Location = New System.Drawing.Point(200, 178)
        LblPath.Name = "LblPath"
        LblPath.Size = New System.Drawing.Size(600, 23)
        LblPath.TabIndex = 103
        LblPath.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        ' 
        ' BtnReset
        ' 
        BtnReset.Location = New System.Drawing.Point(932, 178)
        BtnReset.Name = "BtnReset"
        BtnReset.Size = New System.Drawing.Size(120, 23)
        BtnReset.TabIndex = 1
        BtnReset.TabStop = False
        BtnReset.Text = "リセット"
        BtnReset.UseVisualStyleBackColor = True
        ' 
        ' LblCaption
        ' 
        LblCaption.Location = New System.Drawing.Point(100, 12)
        LblCaption.Name = "LblCaption"
        LblCaption.Size = New System.Drawing.Size(723, 15)
        LblCaption.TabIndex = 117
        ' 
        ' Label4
        ' 
        Label4.Location = New System.Drawing.Point(6, 12)
        Label4.Name = "Label4"
        Label4.Size = New System.Drawing.Size(88, 15)
        Label4.TabIndex = 116
        Label4.Text = "帳票の見出し："
        ' 
        ' GroupBox1
        ' 
        GroupBox1.Controls.Add(Label4)
        GroupBox1.Controls.Add(LblCaption)
        GroupBox1.Location = New System.Drawing.Point(202, 84)
        GroupBox1.Name = "GroupBox1"
        GroupBox1.Size = New System.Drawing.Size(852, 32)
        GroupBox1.TabIndex = 118
        GroupBox1.TabStop = False
        ' 
        ' FmFetchFile
        ' 
        AutoScaleDimensions = New System.Drawing.SizeF(6F, 12F)
        AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        ClientSize = New System.Drawing.Size(1184, 461)
        Controls.Add(GroupBox1)
        Controls.Add(BtnReset)
        Controls.Add(Label3)
        Controls.Add(LblPos)
        Controls.Add(LblSheetName)
        Controls.Add(Label2)
        Controls.Add(Label1)
        Controls.Add(BtnPath)
        Controls.Add(LblPath)
        Name = "FmFetchFile"
        Controls.SetChildIndex(LblPath, 0)
        Controls.SetChildIndex(BtnPath, 0)
        Controls.SetChildIndex(Label1, 0)
        Controls.SetChildIndex(Label2, 0)
        Controls.SetChildIndex(LblSheetName, 0)
        Controls.SetChildIndex(LblPos, 0)
        Controls.SetChildIndex(Label3, 0)
        Controls.SetChildIndex(BtnReset, 0)
        Controls.SetChildIndex(GroupBox1, 0)
        GroupBox1.ResumeLayout(False)
        ResumeLayout(False)
        PerformLayout()
    End Sub
    Friend WithEvents Label3 As Label
    Friend WithEvents LblPos As Label
    Friend WithEvents LblSheetName As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents BtnPath As Button
    Friend WithEvents LblPath As Label
    Friend WithEvents BtnReset As Button
    Friend WithEvents LblCaption As Label
    Friend WithEvents Label4 As Label
    Friend WithEvents GroupBox1 As GroupBox
End Class
