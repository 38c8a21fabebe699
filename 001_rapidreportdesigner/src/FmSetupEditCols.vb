' A wizard step where the user types a list of column names, together with the loop class that
' shows it and turns its outcome into the runner's next step. SetupEdit.Run shows FmSetupEditCols
' while its Step is COLS and then reads the Step value the form left behind. The form sets that
' value to CANCEL when it is built. Back changes it to BACK, and Next changes it to DONE after
' checking the names and storing them in Runner.Instance.Cols. Run maps DONE to the runner's
' DESIGN step and BACK to SETUP_SELECT, and leaves CANCEL as the runner's step.
Option Strict On
Option Explicit On
Imports teltarix.table
Imports teltarix.common
Imports teltarix.common.SCM
Imports teltarix.common.Style

Public Class FmSetupEditCols
    Inherits UForm

    Public Setup As SetupEdit

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub New(ByVal runner As Runner, ByVal setup As SetupEdit)
        InitializeComponent()
        Me.Setup = setup
        ' Because the default is CANCEL, closing the window any way other than Back or Next leaves
        ' CANCEL. That triggers the closing confirmation and ends Run's loop.
        Me.Setup.Step = SetupEdit.EStep.CANCEL
        Me.Text = runner.GetTitle
    End Sub

    ''' <summary>
    ''' The two widths set below follow the field order, 30 for the number column and 310 for the
    ''' name. NotSelectableCols = 1 keeps the cursor out of the number column.
    ''' </summary>
    Private Sub FmSetupEditCols_SafeInit(ByVal sender As UForm, ByRef cancel As Boolean) Handles Me.SafeInit
        Dim p As New UInputTable.InputRecordProvider
        Dim layout As New CLayoutBuilder
        p.AddField("_", New CCaptionFieldProvider("No", True), layout.Next).Setting.HorizontalAlignment = UTable.EHAlign.CENTER
        p.AddField(MSCM.String(100, ImeMode.Disable).KeyIs("name").CaptionIs("列名").ImeModeIs(ImeMode.On), layout.Next)
        layout = Nothing
        Me.TblCols.Content.SetRecordProvider(p)
        TblCols.SetAutoNumber("_")
        TblCols.CreateCaption()
        TblCols.Cols.SetSize(30, 310)
        TblCols.NotSelectableCols = 1
        TblCols.HeaderContent.Setting = MStyle.GetTableSetting("_table_header")
        TblCols.HeaderContent.BorderSetting = MStyle.GetTableBorderSetting("_table_header_border")
        TblCols.Content.Setting = MStyle.GetTableSetting("_schema_table")
    End Sub

    ''' <summary>
    ''' One record is added per stored column, so going back into this step shows the names entered
    ''' earlier. Undo buffering is switched on only after these rows are added.
    ''' </summary>
    Private Sub FmSetupEditCols_SafeLoad(ByVal sender As UForm) Handles Me.SafeLoad
        If Setup.Runner.Instance.Cols IsNot Nothing Then
            For Each col As Fetch.Col In Setup.Runner.Instance.Cols
                TblCols.Content.AddRecord().Fields("name").Value = col.Name
            Next
        End If
        TblCols.UndoBufferEnabled = True
    End Sub

    Private Sub BtnAddCol_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnAddCol.Click
        Me.TblCols.AddRecord()
    End Sub

    Private Sub BtnRemoveCol_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnRemoveCol.Click
        Me.TblCols.RemoveRecord()
    End Sub

    Private Sub BtnBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnBack.Click
        Setup.Step = SetupEdit.EStep.BACK
        Close()
    End Sub


    Private Sub BtnNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnNext.Click
        ' Commits a cell that is still being edited, so its text is part of the values read below.
        If Me.TblCols.Editor IsNot Nothing Then Me.TblCols.LeaveEdit()

        Dim cols As Fetch.Cols = New Fetch.Cols()
        Dim col As String
        Dim i As Integer
        For i = 0 To Me.TblCols.Content.Records.Count - 1
            With Me.TblCols.Content.Records(i)
                ' Rows whose name normalizes to Nothing are skipped. Duplicates are checked on the
                ' normalized name, so two identical entries "a" and "a" stop at the second row.
                col = Fetch.NormalizeSymbol(.Fields("name").Value)
                If col Is Nothing Then Continue For
                ' On a duplicate nothing is stored and Step stays CANCEL. Returning here keeps the
                ' form open for correction.
                If cols.ContainsName(col) Then
                    .Fields("name").Focus()
                    MessageBox.Show(col & "が重複しています")
                    TblCols.Focus()
                    Return
                End If
                cols.AddCol(col)
            End With
        Next
        If cols.Count = 0 Then
            MessageBox.Show("列が入力されていません")
            Me.TblCols.Select()
            Return
        End If

        ' The runner's columns are replaced as a whole, and only after every row has passed the
        ' checks.
        Setup.Runner.Instance.Cols = cols
        Setup.Step = SetupEdit.EStep.DONE
        Close()
    End Sub

    Private Sub FmSetupEditCols_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If Setup.Step = SetupEdit.EStep.CANCEL Then e.Cancel = Not rapidreport.designer.Runner.ClosingConfirm
    End Sub

End Class

Public Class SetupEdit

    Public Runner As Runner
    Public [Step] As EStep

    Public Enum EStep
        COLS
        DONE
        BACK
        CANCEL
    End Enum

    ''' <summary>
    ''' Setting the runner to CANCEL up front means a loop exit through EStep.CANCEL needs no
    ''' further assignment.
    ''' </summary>
    Public Sub New(ByVal runner As Runner)
        Me.Runner = runner
        Me.Runner.Step = Designer.Runner.EStep.CANCEL
        Me.Step = SetupEdit.EStep.COLS
    End Sub

    Public Sub Run()
        Dim f As FmSetupEditCols
        ' The form always leaves Step as DONE, BACK or CANCEL, so the loop shows the form once and
        ' exits on its next pass.
        Do
            Select Case Me.Step
            Case EStep.COLS
                f = New FmSetupEditCols(Runner, Me)
                Try
                    f.ShowDialog()
                Finally
                    f.Dispose()
                End Try
            Case EStep.DONE
                Runner.Step = rapidreport.designer.Runner.EStep.DESIGN
                Exit Do
            Case EStep.BACK
                Runner.Step = rapidreport.designer.Runner.EStep.SETUP_SELECT
                Exit Do
            Case EStep.CANCEL
                Exit Do
            End Select
        Loop
    End Sub

    Public Function DataSrc() As DataSrcEdit
        Return Runner.Instance.DataSrcEdit
    End Function

End Class
