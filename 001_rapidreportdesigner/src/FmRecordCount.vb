''' <summary>
''' 行追加時の行数入力ダイアログ
''' </summary>
Public Class FmRecordCount
    ''' 結果オブジェクト
    Public Class CResult
        ''' <summary>
        ''' 0 is only the default. A Result that is actually returned always carries the spinner's
        ''' value.
        ''' </summary>
        Public Count As Integer = 0
    End Class

    ''' コンストラクタ
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' This stays Nothing when the dialog is closed by Cancel or Escape. Callers can treat Nothing
    ''' as "no rows requested".
    ''' </summary>
    Public Result As CResult = Nothing

    Private Sub FmAddRecordSpecCount_Load(sender As Object, e As EventArgs) Handles Me.Load
        NumRecordCount.Value = 1
        ' Selecting the first character of the preset "1" selects the whole text, so typing
        ' replaces it.
        NumRecordCount.Select(0, 1)
    End Sub

    Private Sub NumRecordCount_KeyDown(sender As Object, e As KeyEventArgs) Handles NumRecordCount.KeyDown
        ' Enter confirms the same way as OK, and Escape closes without a result.
        Select Case e.KeyCode
            Case Keys.Return
                Call Decide()

            Case Keys.Escape
                Me.Close()
        End Select
    End Sub

    Private Sub BtnOK_Click(sender As Object, e As EventArgs) Handles BtnOK.Click
        Call Decide()
    End Sub

    Public Sub Decide()
        Dim r As New CResult
        Try
            ' If the conversion throws, Result is not set. The spinner is reset to 1 with its text
            ' selected and focused, and the dialog stays open.
            r.Count = CInt(NumRecordCount.Value)
            Result = r
            Me.Close()
        Catch ex As Exception
            NumRecordCount.Text = 1
            NumRecordCount.Select(0, 1)
            NumRecordCount.Focus()
        End Try
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click
        Me.Close()
    End Sub

End Class
