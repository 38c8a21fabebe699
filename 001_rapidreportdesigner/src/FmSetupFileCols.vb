' A wizard step that lists the columns already held in Runner.Instance.Cols and lets the user set
' a caption and a required flag for each one. On load it adds one row per column, holding the name
' as a caption cell, the current caption, and whether the name is in DataSrc.Required. Next
' rebuilds the column list in table order, writes the captions back into the existing Col objects
' found by name, and replaces both DataSrc.Required and Runner.Instance.Cols. Step starts as
' CANCEL, Back sets it to PATH and Next sets it to DONE. A close that still has CANCEL asks for
' confirmation first.
Option Strict On
Option Explicit On
Imports teltarix.table
Imports teltarix.common
Imports teltarix.common.SCM
Imports teltarix.common.Style

Public Class FmSetupFileCols
    Inherits UForm

    Public Setup As SetupFile

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub New(ByVal runner As Runner, ByVal setup As SetupFile)
        InitializeComponent()
        Me.Setup = setup
        ' With CANCEL as the default, any close other than Back or Next counts as a cancel, and
        ' FormClosing asks for confirmation.
        Me.Setup.Step = SetupFile.EStep.CANCEL
        Me.Text = runner.GetTitle
    End Sub

    Private Sub FmSetupCols_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim p As New UInputTable.InputRecordProvider
        Dim layout As New CLayoutBuilder
        p.AddField("no", New CCaptionFieldProvider("No", True), layout.Next).Setting.HorizontalAlignment = UTable.EHAlign.CENTER
        p.AddField("name", New CCaptionFieldProvider("列名"), layout.Next)
        p.AddField(MSCM.String(100, ImeMode.Disable).ImeModeIs(ImeMode.On).KeyIs("caption").CaptionIs("見出し").ImeModeIs(ImeMode.On), layout.Next)
        p.AddField(Bool.KeyIs("required").CaptionIs("必須"), layout.Next)
        layout = Nothing
        Me.TblCols.Content.SetRecordProvider(p)
        TblCols.CreateCaption()
        ' The four widths follow the field order: no, name, caption and required.
        TblCols.Cols.SetSize(30, 250, 250, 50)
        TblCols.HeaderContent.Setting = MStyle.GetTableSetting("_table_header")
        TblCols.HeaderContent.BorderSetting = MStyle.GetTableBorderSetting("_table_header_border")
        TblCols.SetAutoNumber("no")
        Dim record As UTable.CRecord
        For Each col As Fetch.Col In Setup.Runner.Instance.Cols
            record = TblCols.Content.AddRecord()
            record.Fields("name").Value = col.Name
            record.Fields("caption").Value = col.Caption
            record.Fields("required").Value = Setup.DataSrc.Required.Contains(col.Name)
        Next
    End Sub

    Private Sub BtnBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnBack.Click
        Setup.Step = SetupFile.EStep.PATH
        Close()
    End Sub

    Private Sub BtnNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnNext.Click
        Dim cols As New Fetch.Cols
        Dim reqs As ArrayList = New ArrayList
        For Each r As UTable.CRecord In Me.TblCols.Content.Records
            ' Each row is matched back to its existing Col object through the displayed name. That
            ' same object is changed below rather than copied.
            Dim col As Fetch.Col = Setup.Runner.Instance.Cols.GetByName(CType(r.Fields("name").Value, String))
            ' If the caption normalizes to Nothing, the column name is used instead. For example,
            ' a column named "price" with such a caption ends up with the caption "price".
            Dim symbol As String = Fetch.NormalizeSymbol(r.Fields("caption").Value)
            If symbol IsNot Nothing Then
                col.Caption = symbol
            Else
                col.Caption = col.Name
            End If
            If CType(r.Fields("required").Value, Boolean) Then reqs.Add(col.Name)
            cols.AddCol(col)
        Next
        ' The required list is rebuilt from the ticked rows alone, so a column that was unticked
        ' drops out of DataSrc.Required.
        Setup.DataSrc.Required = reqs
        Setup.Runner.Instance.Cols = cols
        Setup.Step = SetupFile.EStep.DONE
        Close()
    End Sub

    Private Sub FmSetupFileCols_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If Setup.Step = SetupFile.EStep.CANCEL Then e.Cancel = Not rapidreport.designer.Runner.ClosingConfirm
    End Sub


End Class
