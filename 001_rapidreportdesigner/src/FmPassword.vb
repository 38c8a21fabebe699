Imports System.Security.Cryptography

''' <summary>
''' Asks twice for the password that protects a connection setting. Only a digest of it is kept,
''' so the saved .rrrn never holds the password itself.
''' </summary>
Public Class FmPassword

    ''' <summary>
    ''' Stays Nothing unless OK passes both checks; the caller reads Nothing as cancelled.
    ''' </summary>
    Public Password As String = Nothing

    Private Sub BtnOk_Click(sender As Object, e As EventArgs) Handles BtnOk.Click
        If TxtPassword.Text.Length = 0 Then
            MessageBox.Show("パスワードが入力されていません")
            TxtPassword.Select()
            Return
        End If
        If Not TxtPassword.Text.Equals(TxtPasswordConfirm.Text) Then
            MessageBox.Show("パスワードが一致しません")
            TxtPasswordConfirm.SelectAll()
            TxtPasswordConfirm.Select()
            Return
        End If
        Me.Password = HashPassword(TxtPassword.Text)
        Me.Close()
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' SHA-256 of the UTF-8 text as lower-case hex; FmPasswordConfirm compares the same digest.
    ''' </summary>
    Public Shared Function HashPassword(password As String) As String
        Using sha As SHA256 = SHA256.Create()
            Return BitConverter.ToString(sha.ComputeHash(Encoding.UTF8.GetBytes(password))).Replace("-", "").ToLower()
        End Using
    End Function

End Class
