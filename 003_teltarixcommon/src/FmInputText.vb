''' <summary>
''' Modal dialog for editing one text value held by a _innerText target. Open builds the form, sizes
''' it from MFrameworkSettings and uses the target's caption as the title, or a single space when
''' the caption is empty. It then shows the form modally and disposes it once closed. On load the
''' text box takes the target's font, IME mode and value, and all of the text is selected. Each
''' TextChanging event passes the box's Text to target.IsValidText and cancels the change when that
''' returns False. Only the OK button writes the text back to target.Value; Cancel closes without
''' touching the target. Resizing keeps the box 8 pixels narrower than the form and leaves the OK
''' button's height plus 40 pixels below it.
''' </summary>
Public Class FmInputText
    Public target As _innerText

    Public Shared Sub Open(ByVal target As _innerText)
        Dim form As New FmInputText
        form.target = target
        form.Text = target.Caption
        form.Size = New Size(FrameworkSettings.MFrameworkSettings.InputTextFormWidth, FrameworkSettings.MFrameworkSettings.InputTextFormHeight)
        If String.IsNullOrEmpty(form.Text) Then form.Text = " "
        form.ShowDialog()
        form.Dispose()
    End Sub

    Private Sub FmInputText_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        With TextBox
            .Font = target.Font
            .ImeMode = target.ImeMode
            .Text = target.Value
            If Not .Text Is Nothing Then
                .SelectionStart = 0
                .SelectionLength = .Text.Length
            End If
        End With
    End Sub

    Private Sub TextBox_TextChanging(ByVal sender As System.Windows.Forms.TextBox, ByRef cancel As Boolean) Handles TextBox.TextChanging
        If target.IsValidText(TextBox.Text) = False Then
            cancel = True
        End If
    End Sub

    Private Sub FmInputText_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Resize
        TextBox.Size = New Size(Me.Width - 8, Me.Height - (BtnOK.Height + 40))
    End Sub

    Private Sub BtnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnOK.Click
        target.Value = TextBox.Text
        Me.Close()
    End Sub

    Private Sub BtnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnCancel.Click
        Me.Close()
    End Sub
End Class
