''' <summary>
''' Lets the user choose how the shared Runner's instance gets its data (database, file or edit), or
''' load a saved report runner file, then closes. The constructor sets Runner.Step to CANCEL, and
''' only choosing a data source changes it to SETUP, so the caller can read Step after the form
''' closes to see what was picked. The recent-files menu is rebuilt from Env.RecentFiles on load,
''' after the registration dialog and after every load attempt. Closing while Step is still CANCEL
''' and an instance exists asks for confirmation first.
''' </summary>
Public Class FmSetupSelect

    Public Runner As Runner

    Public Sub New()
        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
    End Sub

    Public Sub New(ByVal runner As Runner)
        MyBase.New()

        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        Me.Runner = runner
        ' CANCEL is the default outcome, so closing without a choice reports cancel; _ExecuteSetUp
        ' overwrites it.
        Me.Runner.Step = Runner.EStep.CANCEL

        Me.Text = Me.Runner.GetTitle()
    End Sub

    Private Sub FmSetupSelect_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Focuses the button that matches the existing instance's source type; with no instance no
        ' button is preselected.
        If Me.Runner.Instance IsNot Nothing Then
            Select Case Me.Runner.Instance.DataSrcType
                Case Runner.EDataSrcType.DB
                    Me.BtnDataBase.Select()
                Case Runner.EDataSrcType.FILE
                    Me.BtnFile.Select()
                Case Runner.EDataSrcType.EDIT
                    Me.BtnEdit.Select()
            End Select
        End If
        Me._UpdateStatus()
    End Sub

    Private Sub MnRegist_Click(sender As Object, e As EventArgs) Handles MnRegist.Click
        Dim fm As New FmRegist(Me.Runner.Controller)
        fm.ShowDialog()
        ' Rebuilds the recent-file menu once the modal registration dialog returns.
        Me._UpdateStatus()
    End Sub

    Private Sub BtnDataBase_Click(sender As Object, e As EventArgs) Handles BtnDataBase.Click
        Me._ExecuteSetUp(Runner.EDataSrcType.DB)
    End Sub

    Private Sub BtnFile_Click(sender As Object, e As EventArgs) Handles BtnFile.Click
        Me._ExecuteSetUp(Runner.EDataSrcType.FILE)
    End Sub

    Private Sub BtnEdit_Click(sender As Object, e As EventArgs) Handles BtnEdit.Click
        Me._ExecuteSetUp(Runner.EDataSrcType.EDIT)
    End Sub

    Private Sub _ExecuteSetUp(ByVal srcType As Runner.EDataSrcType)
        ' An instance is created only when none exists, so a loaded instance keeps its other
        ' settings and only its source type changes.
        If Me.Runner.Instance Is Nothing Then
            Me.Runner.NewInstance()
        End If
        Me.Runner.Instance.DataSrcType = srcType
        ' SETUP is set before Close so FormClosing skips the confirmation prompt.
        Me.Runner.Step = Runner.EStep.SETUP
        Me.Close()
    End Sub

    Private Sub BtnClose_Click(sender As Object, e As EventArgs) Handles BtnClose.Click
        Me.Close()
    End Sub

    Private Sub _UpdateStatus()
        Me._UpdateRecentFileList()
    End Sub

    Private Sub MnOpen_Click(sender As Object, e As EventArgs) Handles MnOpen.Click
        Dim dlg As New OpenFileDialog()

        dlg.AddExtension = True
        dlg.Filter = "レポートランナー(*.rrrn)|*.rrrn|レポートランナー(*.json)|*.json"
        dlg.InitialDirectory = Me.Runner.Controller.Env.ReportRunnerDirectory
        If dlg.ShowDialog = DialogResult.OK Then
            Me._OpenReportRunner(dlg.FileName)
        End If
        dlg = Nothing
    End Sub

    Private Sub _OpenReportRunner(ByVal path As String)
        Try
            Me.Runner.LoadInstance(path)
            Me.Close()
        Catch ex As Exception
            MessageBox.Show(path & "の読み込みに失敗しました。")
            ' A path that fails to load is dropped from the recent list, and Finally rebuilds the
            ' menu whether loading succeeded or failed.
            Me.Runner.Controller.Env.RecentFiles.Remove(path)
        Finally
            Me._UpdateStatus()
        End Try
    End Sub

    Private Sub MnClose_Click(sender As Object, e As EventArgs) Handles MnClose.Click
        Me.Close()
    End Sub

    Private Sub _UpdateRecentFileList()
        ' Cleared first because this runs repeatedly and would otherwise duplicate entries;
        ' Nothing entries are skipped.
        Me.MnRecentFiles.DropDownItems.Clear()
        For Each strPath As String In Me.Runner.Controller.Env.RecentFiles
            If strPath IsNot Nothing Then
                Dim item As RecentFileMenu = New RecentFileMenu(strPath)
                AddHandler item.Click, AddressOf _RecentFileMenu_Click
                Me.MnRecentFiles.DropDownItems.Add(item)
            End If
        Next
    End Sub

    Private Sub _RecentFileMenu_Click(sender As Object, e As EventArgs)
        _OpenReportRunner(CType(sender, RecentFileMenu).Path)
    End Sub

    Private Sub FmSetupSelect_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If Me.Runner.Instance IsNot Nothing AndAlso Me.Runner.Step = Runner.EStep.CANCEL Then
            ' Closing is cancelled when ClosingConfirm returns False, keeping the form open.
            e.Cancel = Not Runner.ClosingConfirm()
        End If
    End Sub
End Class
