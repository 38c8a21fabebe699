''' <summary>
''' Edits the report title, paper size, orientation and, for blank and list templates, simple mode
''' on a shared Wizard object, then stores the next step in Wizard.Step and closes. The
''' Wizard-taking constructor sets Step to CANCEL, so closing the window without Back or Next leaves
''' CANCEL. Both buttons copy the controls back through _UpdateSettings before setting Step.
''' </summary>
Public Class FmWizardSetUp

    ''' <summary>
    ''' Assigned only by the second constructor; every handler reads or writes it.
    ''' </summary>
    Public Wizard As Wizard

    Public Sub New()

        ' この呼び出しは、Windows フォームデザイナで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。

    End Sub

    Public Sub New(wizard As Wizard)

        ' この呼び出しは、Windows フォームデザイナで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        Me.Wizard = wizard
        ' CANCEL is the default outcome; only BtnBack and BtnNext overwrite it.
        Me.Wizard.Step = Wizard.EStep.CANCEL
        Select Case Me.Wizard.TemplateType
            Case Wizard.ETemplateType.BLANK
                Me.Text = "帳票デザイン 空白から作成"
                Me.GrpSimpleMode.Visible = True
            Case Wizard.ETemplateType.SINGLE
                Me.Text = "帳票デザイン 単票形式"
                Me.GrpSimpleMode.Visible = False
            Case Wizard.ETemplateType.MULTI
                Me.Text = "帳票デザイン 一覧表形式"
                Me.GrpSimpleMode.Visible = True
        End Select
        With Me.CmbPaperType
            .DataSource = {New ComboItem("A3", "a3"),
                           New ComboItem("A4", "a4"),
                           New ComboItem("A5", "a5"),
                           New ComboItem("B4", "b4"),
                           New ComboItem("B5", "b5")}
            .DisplayMember = "Caption"
            .ValueMember = "Value"
            ' Load later replaces this with Wizard.PaperType, which must match a lowercase value
            ' such as "a4" to be selected.
            .SelectedValue = "a4"
        End With
    End Sub

    Private Sub FmWizardSetUp_Load(sender As Object, e As EventArgs) Handles Me.Load
        Me.TxtTitle.Text = Me.Wizard.Title
        Me.CmbPaperType.SelectedValue = Me.Wizard.PaperType
        Me.ChkLandscape.Checked = Me.Wizard.Landscape
        Select Case Me.Wizard.TemplateType
            Case Wizard.ETemplateType.BLANK, Wizard.ETemplateType.MULTI
                ' SINGLE hides the simple-mode group, so its checkbox is neither loaded nor saved
                ' for that type.
                Me.ChkSimpleMode.Checked = Me.Wizard.ExcelSheetMode
        End Select
        Me.TxtTitle.SelectAll()
    End Sub

    Private Sub ChkSimpleMode_CheckedChanged(sender As Object, e As EventArgs) Handles ChkSimpleMode.CheckedChanged
        ' Disabled controls keep their values, and _UpdateSettings still saves them.
        Me.CmbPaperType.Enabled = Not Me.ChkSimpleMode.Checked
        Me.ChkLandscape.Enabled = Not Me.ChkSimpleMode.Checked
    End Sub

    Private Sub BtnBack_Click(sender As Object, e As EventArgs) Handles BtnBack.Click
        '戻るボタン押下
        _UpdateSettings()
        Me.Wizard.Step = Wizard.EStep.START
        Me.Close()
    End Sub

    Private Sub BtnNext_Click(sender As Object, e As EventArgs) Handles BtnNext.Click
        '次へボタン押下
        _UpdateSettings()
        Select Case Me.Wizard.TemplateType
            Case Wizard.ETemplateType.BLANK
                Me.Wizard.Step = Wizard.EStep.EXECUTE
            Case Wizard.ETemplateType.SINGLE, Wizard.ETemplateType.MULTI
                ' BLANK skips SELECT and goes straight to EXECUTE.
                Me.Wizard.Step = Wizard.EStep.SELECT
        End Select
        Me.Close()
    End Sub

    Private Sub _UpdateSettings()
        '設定を更新する
        Me.Wizard.Title = Me.TxtTitle.Text
        Me.Wizard.PaperType = CStr(Me.CmbPaperType.SelectedValue)
        Me.Wizard.Landscape = Me.ChkLandscape.Checked
        Select Case Me.Wizard.TemplateType
            Case Wizard.ETemplateType.BLANK, Wizard.ETemplateType.MULTI
                Me.Wizard.ExcelSheetMode = Me.ChkSimpleMode.Checked
        End Select

        ' Runs after all fields are copied, so the layout sees the new values together.
        Me.Wizard.UpdateLayout()

    End Sub

End Class
