''' <summary>
''' 起動ログ: 起動時に読み込めなかったもの(エラー)と読み込んだもの(メッセージ)を表示します。
''' </summary>
Public Class FmStartupLog
    Public Env As Environment

    Public Sub New(ByVal env As Environment)
        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        Me.Env = env
    End Sub

    Private Sub FmStartupLog_Load(sender As Object, e As EventArgs) Handles Me.Load
        Me.TxtError.Text = Me.Env.StartupLog.GetError()
        Me.TxtMessage.Text = Me.Env.StartupLog.GetMessage()
        Me.ChkSkip.Checked = Me.Env.DesignerSetting.SkipStartupLog
        Me.ActiveControl = Me.BtnClose
    End Sub

    ''' <summary>
    ''' The check box is the skip_startuplog setting, saved with the other settings on exit.
    ''' </summary>
    Private Sub FmStartupLog_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Me.Env.DesignerSetting.SkipStartupLog = Me.ChkSkip.Checked
    End Sub

    Private Sub FmStartupLog_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        Select Case e.KeyCode
            Case Keys.Escape
                Me.Close()
        End Select
    End Sub
End Class
