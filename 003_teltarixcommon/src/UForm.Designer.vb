Partial Class UForm

	Private Sub InitializeComponent()
		Me.SuspendLayout()
		'
		'UForm
		'
		Me.ClientSize = New System.Drawing.Size(292, 266)
		Me.KeyPreview = True
		Me.Name = "UForm"
		Me.ResumeLayout(False)

	End Sub
End Class
