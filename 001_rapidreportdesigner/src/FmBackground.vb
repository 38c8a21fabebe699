''' <summary>
''' The background image of the design (a scanned form to trace, for instance): open or clear the
''' image and place it on the page by offset, scale and opacity. It stays open beside the designer
''' (TopMost, hidden on close) and the designer shows the image while its background box is checked.
''' </summary>
Public Class FmBackground

    Public Controller As Controller
    Private _Loading As Boolean = False

    Public Sub New()

        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

    End Sub

    Public Sub New(ByVal controller As Controller)

        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        Me.Controller = controller
        Me.TopMost = True
        _Loading = True
        Try
            Dim bs = controller.Env.BackgroundSetting
            Me.NumX.Value = _Clamp(Me.NumX, bs.X)
            Me.NumY.Value = _Clamp(Me.NumY, bs.Y)
            Me.NumScale.Value = _Clamp(Me.NumScale, If(bs.Scale > 0, bs.Scale, 1.0F) * 100)
            Me.NumAlpha.Value = _Clamp(Me.NumAlpha, bs.Alpha)
        Finally
            _Loading = False
        End Try
        _UpdateState()
    End Sub

    Private Shared Function _Clamp(ByVal num As NumericUpDown, ByVal v As Single) As Decimal
        Return Math.Max(num.Minimum, Math.Min(num.Maximum, CDec(v)))
    End Function

    Private Sub _UpdateState()
        Dim has = Controller.Env.BackgroundImage IsNot Nothing
        ' The preview lays the same image under its pages.
        Controller.Env.BackgroundSetting.Image = Controller.Env.BackgroundImage
        Me.BtnClear.Enabled = has
        Me.LblImage.Text = If(has, Controller.Env.BackgroundImage.Width & " x " & Controller.Env.BackgroundImage.Height, "画像なし")
        If Controller.FmDesigner IsNot Nothing Then
            Controller.FmDesigner.ChkBackground.Enabled = has
            Controller.FmDesigner.ChkBackground.Checked = has
        End If
    End Sub

    ''' <summary>Reads an image file as the background and shows it.</summary>
    Public Sub LoadImage(ByVal path As String)
        Dim img As Image
        Using fs As New IO.FileStream(path, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
            ' A copy, so the file is not held open.
            Using src = Image.FromStream(fs)
                img = New Bitmap(src)
            End Using
        End Using
        Controller.Env.BackgroundImage = img
        Controller.Env.BackgroundDirectory = IO.Path.GetDirectoryName(path)
        Using Controller.UpdateBlock(Controller.EUpdateMode.BUFFER_BACKGROUND)
            _UpdateState()
        End Using
    End Sub

    Private Sub BtnOpen_Click(sender As Object, e As EventArgs) Handles BtnOpen.Click
        Me.TopMost = False
        Try
            Using dialog As New OpenFileDialog()
                dialog.Filter = "画像ファイル(*.png;*.jpg;*.jpeg;*.bmp;*.gif;*.tif;*.tiff)|*.png;*.jpg;*.jpeg;*.bmp;*.gif;*.tif;*.tiff"
                dialog.InitialDirectory = Controller.Env.BackgroundDirectory
                If dialog.ShowDialog(Me) = DialogResult.OK Then
                    Try
                        LoadImage(dialog.FileName)
                    Catch ex As Exception
                        MessageBox.Show(dialog.FileName & "の読み込みに失敗しました" & vbCrLf & ex.Message, "確認")
                    End Try
                End If
            End Using
        Finally
            Me.TopMost = True
        End Try
    End Sub

    Private Sub BtnClear_Click(sender As Object, e As EventArgs) Handles BtnClear.Click
        Controller.Env.BackgroundImage = Nothing
        Using Controller.UpdateBlock(Controller.EUpdateMode.BUFFER_BACKGROUND)
            _UpdateState()
        End Using
    End Sub

    Private Sub Num_ValueChanged(sender As Object, e As EventArgs) Handles NumX.ValueChanged, NumY.ValueChanged, NumScale.ValueChanged, NumAlpha.ValueChanged
        If _Loading OrElse Controller Is Nothing Then
            Exit Sub
        End If
        Dim bs = Controller.Env.BackgroundSetting
        bs.X = CSng(Me.NumX.Value)
        bs.Y = CSng(Me.NumY.Value)
        bs.Scale = CSng(Me.NumScale.Value) / 100.0F
        bs.Alpha = CInt(Me.NumAlpha.Value)
        Using Controller.UpdateBlock(Controller.EUpdateMode.BUFFER_BACKGROUND)
        End Using
    End Sub

    ' 閉じても破棄せず隠す（Controllerが再表示する）
    Private Sub FmBackground_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            Me.Hide()
        End If
    End Sub

End Class
