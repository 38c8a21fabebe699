''' <summary>
''' The wizard's first step: a blank report, a single-record or a list report from the data
''' source's columns, or an Excel sheet taken in as the template. Closing the form any other way
''' leaves the wizard cancelled.
''' </summary>
Public Class FmWizardStart

    Public Wizard As Wizard

    Public Sub New()

        ' この呼び出しは、Windows フォームデザイナで必要です。
        InitializeComponent()

    End Sub

    Public Sub New(wizard As Wizard)

        ' この呼び出しは、Windows フォームデザイナで必要です。
        InitializeComponent()

        Me.Wizard = wizard
        Me.Wizard.Step = Wizard.EStep.CANCEL
        ' The single-record and list templates are built from the data's columns, so they need
        ' data to have been set up.
        Dim hasCols As Boolean = Me.Wizard.Data IsNot Nothing
        Me.BtnSingle.Enabled = hasCols
        Me.BtnMulti.Enabled = hasCols
    End Sub

    Private Sub _Start(templateType As Wizard.ETemplateType)
        Me.Wizard.TemplateType = templateType
        ' A new template choice starts the column selection over.
        Me.Wizard.SelectSetting = Nothing
        Me.Wizard.UpdateLayout()
        Me.Wizard.Step = Wizard.EStep.SETUP
        Me.Close()
    End Sub

    Private Sub BtnBlank_Click(sender As Object, e As EventArgs) Handles BtnBlank.Click
        _Start(Wizard.ETemplateType.BLANK)
    End Sub

    Private Sub BtnSingle_Click(sender As Object, e As EventArgs) Handles BtnSingle.Click
        _Start(Wizard.ETemplateType.SINGLE)
    End Sub

    Private Sub BtnMulti_Click(sender As Object, e As EventArgs) Handles BtnMulti.Click
        _Start(Wizard.ETemplateType.MULTI)
    End Sub

    Private Sub BtnImportXlsx_Click(sender As Object, e As EventArgs) Handles BtnImportXlsx.Click
        Me.Wizard.Step = Wizard.EStep.IMPORT_XLSX
        Me.Close()
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click
        Me.Wizard.Step = Wizard.EStep.CANCEL
        Me.Close()
    End Sub

End Class
