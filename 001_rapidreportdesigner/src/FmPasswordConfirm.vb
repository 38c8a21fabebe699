''' <summary>
''' Asks for the password of a protected connection setting. A right password lifts the protection
''' from the data source, so its connection string can be edited and is saved unprotected unless a
''' new password is set.
''' </summary>
Public Class FmPasswordConfirm

    Private _DataSrc As DataSrcDB

    ''' <summary>
    ''' True only after the right password was entered.
    ''' </summary>
    Public Confirmed As Boolean = False

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub New(dataSrc As DataSrcDB)
        InitializeComponent()
        Me._DataSrc = dataSrc
    End Sub

    Private Sub BtnOk_Click(sender As Object, e As EventArgs) Handles BtnOk.Click
        If Not FmPassword.HashPassword(TxtPassword.Text).Equals(Me._DataSrc.Password) Then
            MessageBox.Show("パスワードが正しくありません")
            TxtPassword.SelectAll()
            TxtPassword.Select()
            Return
        End If
        Me._DataSrc.Password = Nothing
        Me.Confirmed = True
        Me.Close()
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click
        Me.Close()
    End Sub

End Class
