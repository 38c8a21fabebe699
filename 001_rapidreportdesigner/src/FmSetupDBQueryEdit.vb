' Runs the SQL query editing step of a database data source setup. The constructor moves the data
' source's pending query into the text box and clears it from the source. It also sets Step to
' CANCEL, so any close that bypasses Next or Back asks for confirmation. A side table lists recent
' queries: entering one loads it while _LoadRecentFlag suppresses undo tracking, and the footer
' undo button restores the last typed text. Next fetches columns for the query, records it as
' recent and sets Step to COLS; Back stores the text and sets Step to SELECT.
Imports teltarix.table

Public Class FmSetupDBQueryEdit
    ''' <summary>
    ''' Shared with the caller, which can read Step after the form closes to learn which path ended
    ''' it.
    ''' </summary>
    Public Setup As SetupDB

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub New(runner As Runner, setup As SetupDB)
        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        Me.Setup = setup

        ' Only Next and Back overwrite this, so the Closing handler prompts on every other way of
        ' closing.
        Me.Setup.Step = SetupDB.EStep.CANCEL

        ' Tabキーはコントロール移動とする
        TblRecentQueries.KeyboardOperation.TabBehavior = CKeyboardOperation.EBehavior.Move2Control

        LblProviderInfo.Text = Me.Setup.DataSrc().GetConName()

        ' _LoadRecentFlag is still True here, so setting the text skips TextChanged's undo update,
        ' which needs _UndoButtonField and that field is only created in Load.
        Try
            If Me.Setup.DataSrc().QueryString IsNot Nothing Then
                TxtQuery.Text = Me.Setup.DataSrc().QueryString
                ' Set by hand because TextChanged was suppressed above.
                _UndoEditQuery = Me.Setup.DataSrc().QueryString
            End If
        Finally
            ' Until Next or Back writes it back, the query lives only in the text box, so a
            ' cancelled edit leaves the source with no query.
            Me.Setup.DataSrc().QueryString = Nothing
            _LoadRecentFlag = False
        End Try

        _CloseRecentQueries()

        Me.Text = runner.GetTitle()
    End Sub

    '==========================================================================
    '=
    '= 画面初期化
    '=
    '==========================================================================
    Private Sub FmDataImportDBQueryEdit_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Recent queries use a single "query" column, and the footer holds one undo button that
        ' stays disabled until a history entry is loaded.
        Dim rp = New UInputTable.InputRecordProvider()

        Dim blCol = New CLayoutBuilder()
        rp.AddField("query", New CFieldProvider(), blCol.Next())

        Dim blRow = New CLayoutBuilder()
        Dim rcUndo = TblRecentQueries.FooterContent.AddRecord()
        _UndoButtonField = rcUndo.AddField("undo", New CButtonFieldProvider("元に戻す"), blRow.Next())
        _UndoButtonField.Setting.Editable = UTable.EAllow.DENY
        rcUndo.Rows(0).Size = 23

        TblRecentQueries.Content.SetRecordProvider(rp)
        TblRecentQueries.DefaultGridSize.Row = 64
        TblRecentQueries.Setting.Editable = UTable.EAllow.DENY

        Using TblRecentQueries.RenderBlock()
            For Each recentQuery As String In Setup.Runner.Controller.Env.RecentQueries
                Dim rc = TblRecentQueries.Content.AddRecord()
                rc.Fields("query").Value = recentQuery
            Next
            ' The 240 wide column fits the 264 pixel gap between the closed (40) and open (304)
            ' text box margins.
            TblRecentQueries.Cols.SetSize(New Integer() {240})
        End Using
    End Sub

    Private Sub BtnSave_Click(sender As Object, e As EventArgs) Handles BtnSave.Click
        ' 編集中のフィールドがあれば退避
        Setup.Runner.Controller.LeaveEdit()

        Using Setup.Runner.Controller.DialogBlock()
            Dim dlg = New SaveFileDialog()

            dlg.AddExtension = True
            dlg.Filter = "SQLファイル(*.sql)|*.sql"
            dlg.InitialDirectory = Setup.Runner.Controller.Env.SqlDirectory

            If dlg.ShowDialog() = DialogResult.OK Then
                Try
                    ' Overwrites rather than appends, in Shift_JIS, the same encoding
                    ' BtnLoad_Click reads with.
                    Using sw As New System.IO.StreamWriter(dlg.FileName, False, System.Text.Encoding.GetEncoding("shift_jis"))
                        sw.Write(TxtQuery.Text)
                    End Using

                    ' The folder is remembered only after a successful write.
                    Setup.Runner.Controller.Env.SqlDirectory = System.IO.Path.GetDirectoryName(dlg.FileName)

                    MessageBox.Show(dlg.FileName & "を保存しました", "確認")
                Catch ex As Exception
                    MessageBox.Show(dlg.FileName & "の保存に失敗しました", "確認")
                End Try
            End If
        End Using
    End Sub

    Private Sub BtnLoad_Click(sender As Object, e As EventArgs) Handles BtnLoad.Click
        Dim dlg = New OpenFileDialog()

        Using Setup.Runner.Controller.DialogBlock()
            dlg.AddExtension = True
            dlg.Filter = "SQLファイル(*.sql)|*.sql|全てのファイル|*.*"
            dlg.InitialDirectory = Setup.Runner.Controller.Env.SqlDirectory

            If dlg.ShowDialog() = DialogResult.OK Then
                Try
                    Using sr As New System.IO.StreamReader(dlg.FileName, System.Text.Encoding.GetEncoding("shift_jis"))
                        ' This fires TextChanged with the flag False, so the loaded text becomes
                        ' the new undo point and the undo button is disabled.
                        TxtQuery.Text = sr.ReadToEnd
                    End Using

                    Setup.Runner.Controller.Env.SqlDirectory = System.IO.Path.GetDirectoryName(dlg.FileName)
                Catch ex As Exception
                    MessageBox.Show(dlg.FileName & "の読み込みに失敗しました", "確認")
                End Try
            End If
        End Using
    End Sub

    Private Sub BtnRecentQueries_Click(sender As Object, e As EventArgs) Handles BtnRecentQueries.Click
        If TblRecentQueries.Visible Then
            _CloseRecentQueries()
        Else
            _OpenRecentQueries()
        End If
    End Sub

    Private Sub _CloseRecentQueries()
        TblRecentQueries.Visible = False

        ' The width is computed from the form width at the time of the call.
        TxtQuery.Size = New Size(Me.Width - 40, TxtQuery.Size.Height)

        BtnRecentQueries.Text = "履歴を開く"
    End Sub

    Private Sub _OpenRecentQueries()
        TblRecentQueries.Visible = True

        TxtQuery.Size = New Size(Me.Width - 304, TxtQuery.Size.Height)

        BtnRecentQueries.Text = "履歴を閉じる"
    End Sub

    Private _LoadRecentFlag As Boolean = True

    ''' <summary>
    ''' Loading with the flag True keeps _UndoEditQuery at the last typed text, so undo can return
    ''' to it; Finally clears the flag even if the assignment throws.
    ''' </summary>
    Private Sub TblRecentQueries_FieldEnter(field As UTable.CField) Handles TblRecentQueries.FieldEnter
        If field.Key = "query" Then
            Try
                _LoadRecentFlag = True

                TxtQuery.Text = field.Value

                _UndoButtonField.Setting.Editable = UTable.EAllow.ALLOW
            Finally
                _LoadRecentFlag = False
            End Try
        End If
    End Sub

    Private Sub TblRecentQueries_FieldButtonClick(field As UTable.CField) Handles TblRecentQueries.FieldButtonClick
        If field.Key = "undo" Then
            ' The resulting TextChanged stores the same text as the undo point and disables the
            ' button again.
            TxtQuery.Text = _UndoEditQuery
        End If
    End Sub

    Private _UndoEditQuery As String = ""
    Private _UndoButtonField As UTable.CField

    ''' <summary>
    ''' Every user edit becomes the undo snapshot.
    ''' </summary>
    Private Sub TxtQuery_TextChanged(sender As Object, e As EventArgs) Handles TxtQuery.TextChanged
        If _LoadRecentFlag = False Then
            _UndoEditQuery = TxtQuery.Text

            Using TblRecentQueries.RenderBlock()
                _UndoButtonField.Setting.Editable = UTable.EAllow.DENY
            End Using
        End If
    End Sub

    Private Sub BtnNext_Click(sender As Object, e As EventArgs) Handles BtnNext.Click
        ' Empty text counts as no query.
        If DesignerUtil.EmptyToNull(TxtQuery.Text) Is Nothing Then
            MessageBox.Show("SQLが入力されていません")

            TxtQuery.Focus()

            Return
        End If

        Try
            Try
                Me.Cursor = Cursors.WaitCursor

                ' Written first because GetFetchCols is given the value read back from the source.
                Setup.DataSrc().QueryString = TxtQuery.Text


                ' Captured before replacement so the old column set can receive the new one
                ' through Preserve.
                Dim preCols = Setup.Runner.Instance.Cols

                ' If this throws, Cols and Step stay unchanged and the form stays open with a
                ' message, although QueryString has already been set.
                Setup.Runner.Instance.Cols = Setup.DataSrc().GetDataProvider().GetFetchCols(Setup.DataSrc().QueryString)

                If preCols IsNot Nothing Then
                    preCols.Preserve(Setup.Runner.Instance.Cols)
                End If


                Setup.Runner.Controller.Env.AddToRecentQuery(Setup.DataSrc().QueryString)

                Setup.Step = SetupDB.EStep.COLS
            Finally
                ' Restores the cursor before either Close or the error message.
                Me.Cursor = Cursors.Default
            End Try

            ' Step is COLS by now, so Closing does not prompt.
            Close()
        Catch ex As Exception
            MessageBox.Show("エラーが発生しました" & vbCrLf & ex.Message)
        End Try
    End Sub


    Private Sub BtnBack_Click(sender As Object, e As EventArgs) Handles BtnBack.Click
        ' Back keeps even empty text, with no check.
        Setup.DataSrc().QueryString = TxtQuery.Text

        Setup.Step = SetupDB.EStep.SELECT

        Close()
    End Sub


    Private Sub FmDataImportDBQuery_Closing(sender As Object, e As ComponentModel.CancelEventArgs) Handles MyBase.Closing
        If Me.Setup.Step = SetupDB.EStep.CANCEL Then
            ' Cancelling the confirmation sets e.Cancel and keeps the form open.
            e.Cancel = Not _ClosingConfirm()
        End If
    End Sub

    Private Function _ClosingConfirm() As Boolean
        ' Button2 (Cancel) is the default, so pressing Enter does not discard the settings.
        Dim res = MessageBox.Show("設定内容を保存せずに閉じます。よろしいですか？", _
                                  "確認", _
                                  MessageBoxButtons.OKCancel, _
                                  MessageBoxIcon.None, _
                                  MessageBoxDefaultButton.Button2)
        If res = Windows.Forms.DialogResult.Cancel Then
            Return False
        End If

        Return True
    End Function
End Class
