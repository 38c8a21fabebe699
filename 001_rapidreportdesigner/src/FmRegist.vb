''' <summary>
''' Shows the licence state and lets the user register a serial number and token by hand, or fetch a
''' licence key through an update check. Load shows the version of the assembly holding FmDesigner
''' and calls _UpdateStatus, which rebuilds the message and serial box from Controller.Env. Both
''' registration paths call Env.Regist, save the key with Env.SaveLicense, then call _UpdateStatus
''' again. Controller must be set before Load runs, because Load and both registration handlers read
''' Controller.Env.
''' </summary>
Public Class FmRegist
    Public Controller As Controller


    ''' <summary>
    ''' Leaves Controller as Nothing, so the caller must assign it before the form is shown or Load
    ''' cannot read Controller.Env.
    ''' </summary>
    Public Sub New()

        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。

    End Sub
    Public Sub New(controller As Controller)
        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        Me.Controller = controller
    End Sub

    Private Sub FmRegist_Load(sender As Object, e As EventArgs) Handles Me.Load
        LblVersion.Text = "バージョン： " & GetType(FmDesigner).Assembly.GetName().Version.ToString()
        _UpdateStatus()
    End Sub

    Private Sub _UpdateStatus()
        ' Under TRIAL the serial box stays editable, while VALID and OBSOLETE show the stored
        ' serial read-only so only a new token can be typed; any other value leaves the controls
        ' as they are.
        Select Case Me.Controller.Env.Licensing
            Case Environment.ELicensing.TRIAL
                LblMessage.Text = "登録されていません。本製品は評価版として動作しています。" & vbCrLf & vbCrLf &
                                  "登録を行うには、ライセンスキーを入力してください。"

            Case Environment.ELicensing.OBSOLETE
                TxtSerialNo.Text = Me.Controller.Env.SerialNo
                TxtSerialNo.ReadOnly = True

                LblMessage.Text = "ライセンスキーの有効期限（" & Me.Controller.Env.LimitMonth.ToString("yyyy年MM月") & "）が切れています。" & vbCrLf & vbCrLf &
                                  "更新ライセンスを購入済みの場合は、「更新確認」ボタンからネットワーク自動更新を行えます。" & vbCrLf &
                                  "自動更新を行えない場合は、ライセンスキーを直接入力してください。"

            Case Environment.ELicensing.VALID
                TxtSerialNo.Text = Me.Controller.Env.SerialNo
                TxtSerialNo.ReadOnly = True

                LblMessage.Text = "登録済みです（有効期限：" & Me.Controller.Env.LimitMonth.ToString("yyyy年MM月") & "）" & vbCrLf & vbCrLf &
                                  "更新ライセンスを購入済みの場合は、「更新確認」ボタンからネットワーク自動更新を行うか、" & vbCrLf &
                                  "ライセンスキーを直接入力することで期限を延長できます。"
        End Select
    End Sub

    Private Sub FmRegist_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        Select Case e.KeyCode
            Case Keys.Escape
                Me.Close()
        End Select
    End Sub

    Private Sub BtnRegist_Click(sender As Object, e As EventArgs) Handles BtnRegist.Click
        Dim serialNo As String = TxtSerialNo.Text
        Dim token As String = TxtToken.Text

        ' VALID means the key was accepted, not that it is current, so Licensing is read again to
        ' tell an expired licence apart.
        Select Case Me.Controller.Env.Regist(serialNo, token)
            Case Environment.ERegistResult.VALID
                If Me.Controller.Env.Licensing = Environment.ELicensing.OBSOLETE Then
                    MessageBox.Show("登録されましたが、有効期限が切れています。" & vbCrLf & "有効期限: " & Me.Controller.Env.LimitMonth.ToString("yyyy年MM月"))
                Else
                    MessageBox.Show("登録されました。" & vbCrLf & "有効期限: " & Me.Controller.Env.LimitMonth.ToString("yyyy年MM月"))
                End If

                ' The token is saved only after Regist accepts it; a failed save is reported, but
                ' the status is still refreshed.
                If Not Me.Controller.Env.SaveLicense(token) Then
                    MessageBox.Show("ライセンスファイルの保存に失敗しました")
                End If

                _UpdateStatus()

            Case Environment.ERegistResult.NOEFFECT
                MessageBox.Show("有効期限を更新できませんでした。")

            Case Environment.ERegistResult.INVALID
                MessageBox.Show("ライセンスキーが不正です")
        End Select
    End Sub

    Private Sub _TextChanged(sender As Object, e As EventArgs) Handles TxtToken.TextChanged, TxtSerialNo.TextChanged
        ' Registration is offered only while both boxes hold text.
        BtnRegist.Enabled = Not String.IsNullOrEmpty(TxtSerialNo.Text) And Not String.IsNullOrEmpty(TxtToken.Text)
    End Sub

    Private Sub BtnUpdateCheck_Click(sender As Object, e As EventArgs) Handles BtnUpdateCheck.Click
        ' RequestUpdate returns Nothing when the check could not be made, and then no registration
        ' is attempted.
        Dim ret As DesignerUtil.RequestUpdateResult = DesignerUtil.RequestUpdate(Me.Controller)
        If ret Is Nothing Then
            MessageBox.Show("更新確認を行うことができませんでした。")
        Else
            ' Stays NOEFFECT when no key came back, and is handed to FmUpdate to report the
            ' outcome.
            Dim regist_result As Environment.ERegistResult = Environment.ERegistResult.NOEFFECT
            If ret.LicenseKey IsNot Nothing Then
                regist_result = Me.Controller.Env.Regist(ret.LicenseKey)
                ' The returned key is saved whenever one came back, independent of regist_result.
                If Not Me.Controller.Env.SaveLicense(ret.LicenseKey) Then
                    MessageBox.Show("ライセンスファイルの保存に失敗しました。")
                End If
            End If

            Dim fm As New FmUpdate(Me.Controller, ret, regist_result)
            ' The dialog is modal, so _UpdateStatus runs only after the user closes it.
            fm.ShowDialog()

            _UpdateStatus()
        End If
    End Sub

    Private Sub BtnClose_Click(sender As Object, e As EventArgs) Handles BtnClose.Click
        Me.Close()
    End Sub
End Class
