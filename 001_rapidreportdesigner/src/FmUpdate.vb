''' <summary>
''' 更新確認の結果: 最新バージョン、お知らせ、ライセンスキーの更新結果を表示します。
''' </summary>
Public Class FmUpdate
    ''' <summary>
    ''' Gives access to Env, used for the licence expiry month.
    ''' </summary>
    Public Controller As Controller
    Public Result As DesignerUtil.RequestUpdateResult
    Public RegistResult As Environment.ERegistResult

    ''' <summary>
    ''' The check result and the registration outcome are worked out by the caller; this form only
    ''' shows them.
    ''' </summary>
    Public Sub New(ByVal controller As Controller, ByVal result As DesignerUtil.RequestUpdateResult, ByVal registResult As Environment.ERegistResult)
        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        Me.Controller = controller
        Me.Result = result
        Me.RegistResult = registResult
    End Sub

    Private Sub FmUpdate_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' The assembly version as text with four parts, such as 1.2.3.4.
        Dim current As String = GetType(FmUpdate).Assembly.GetName().Version.ToString()
        If Me.Result.Version Is Nothing OrElse Me.Result.Version = current Then
            Me.LblVersion.Text = "お使いのバージョン（" & current & "）は最新です。"
        Else
            Me.LblVersion.Text = "新しいバージョン（" & Me.Result.Version & "）があります。" & vbCrLf &
                                 "お使いのバージョン： " & current
        End If
        If Me.Result.LicenseKey Is Nothing Then
            Me.LblLicense.Text = "ライセンスキーの更新はありません。"
        Else
            ' RegistResult is read only when a licence key came back. With no Else branch, any
            ' other value leaves the label's designer text.
            Select Case Me.RegistResult
                Case Environment.ERegistResult.VALID
                    Me.LblLicense.Text = "ライセンスキーを更新しました（有効期限：" & Me.Controller.Env.LimitMonth.ToString("yyyy年MM月") & "）"
                Case Environment.ERegistResult.NOEFFECT
                    Me.LblLicense.Text = "ライセンスキーの有効期限は更新されませんでした。"
                Case Environment.ERegistResult.INVALID
                    Me.LblLicense.Text = "受け取ったライセンスキーが不正です。"
            End Select
        End If
        Me.TxtMessage.Text = Me.Result.Message
    End Sub

    Private Sub BtnClose_Click(sender As Object, e As EventArgs) Handles BtnClose.Click
        Me.Close()
    End Sub
End Class
