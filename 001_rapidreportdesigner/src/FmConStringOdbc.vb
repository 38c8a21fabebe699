Imports System.Data.Odbc

''' <summary>
''' Builds an ODBC connection string from its usual items. Items the form has no box for are kept
''' in "other" as they were.
''' </summary>
Public Class FmConStringOdbc

    Public Class ResultClass
        Public ConString As String
    End Class

    ''' <summary>
    ''' Stays Nothing when the dialog is cancelled.
    ''' </summary>
    Public Result As ResultClass = Nothing

    Private _Boxes As Dictionary(Of String, TextBox)

    Public Sub New()
        Me.New(Nothing)
    End Sub

    Public Sub New(conString As String)
        InitializeComponent()
        _Boxes = New Dictionary(Of String, TextBox)(StringComparer.OrdinalIgnoreCase) From {
            {"Driver", TxtDriver}, {"Dsn", TxtDsn}, {"Server", TxtServer}, {"Port", TxtPort},
            {"Database", TxtDatabase}, {"Uid", TxtUid}, {"Pwd", TxtPwd}}
        If Not String.IsNullOrEmpty(conString) Then
            Try
                Dim sb As New OdbcConnectionStringBuilder(conString)
                Dim other As New OdbcConnectionStringBuilder()
                For Each key As String In sb.Keys
                    Dim value As String = CStr(sb(key))
                    If _Boxes.ContainsKey(key) Then
                        ' The builder keeps the braces around a driver name: {MariaDB Unicode}.
                        _Boxes(key).Text = IIf(key.Equals("Driver", StringComparison.OrdinalIgnoreCase), value.Trim("{"c, "}"c), value)
                    ElseIf value.Length > 0 Then
                        other(key) = value
                    End If
                Next
                TxtOther.Text = other.ConnectionString
            Catch ex As ArgumentException
                ' A string the builder can't read is kept whole, to be mended by hand.
                TxtOther.Text = conString
            End Try
        End If
        _UpdateConString()
    End Sub

    ''' <summary>
    ''' Throws ArgumentException when "other" is not a valid connection string.
    ''' </summary>
    Private Function _Build() As String
        Dim sb As New OdbcConnectionStringBuilder(TxtOther.Text)
        For Each kv In _Boxes
            Dim value As String = kv.Value.Text.Trim()
            If value.Length = 0 Then
                Continue For
            End If
            If kv.Key = "Driver" Then
                sb.Driver = value
            ElseIf kv.Key = "Dsn" Then
                sb.Dsn = value
            Else
                sb(kv.Key) = value
            End If
        Next
        Return sb.ConnectionString
    End Function

    Private Sub _UpdateConString()
        Try
            TxtConString.Text = _Build()
        Catch ex As ArgumentException
            TxtConString.Text = ""
        End Try
    End Sub

    Private Sub Txt_TextChanged(sender As Object, e As EventArgs) Handles TxtDriver.TextChanged, TxtDsn.TextChanged, TxtServer.TextChanged, TxtPort.TextChanged, TxtDatabase.TextChanged, TxtUid.TextChanged, TxtPwd.TextChanged, TxtOther.TextChanged
        If _Boxes IsNot Nothing Then
            _UpdateConString()
        End If
    End Sub

    Private Sub BtnOk_Click(sender As Object, e As EventArgs) Handles BtnOk.Click
        Dim conString As String
        Try
            conString = _Build()
        Catch ex As ArgumentException
            MessageBox.Show("その他の設定の形式が正しくありません")
            TxtOther.Select()
            Return
        End Try
        If conString.Length = 0 Then
            MessageBox.Show("接続文字列が入力されていません")
            TxtDriver.Select()
            Return
        End If
        Me.Result = New ResultClass()
        Me.Result.ConString = conString
        Me.Close()
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click
        Me.Close()
    End Sub

End Class
