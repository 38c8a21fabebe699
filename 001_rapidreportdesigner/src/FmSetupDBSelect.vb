' A database setup wizard step that shows the setup's current data source, lets the user enter or
' build an ODBC or OLE DB connection string, checks it, and can protect it with a password. The
' constructor sets Setup.Step to CANCEL, and each navigation button changes it before closing, so
' the Closing handler asks for confirmation only when no button was used. The query buttons go
' through _Store, then the ODBC or OLE variant, which validates the connection, adds it to the
' recent list and calls _SetPassword. A password-protected source starts with the provider tabs
' disabled and the string masked until _Unprotect succeeds.
Imports teltarix.table
Imports teltarix.report

Imports MSDASC

Public Class FmSetupDBSelect

    ''' <summary>
    ''' Shared data source and outcome; Step stays CANCEL unless a button sets it before the form
    ''' closes.
    ''' </summary>
    Public Setup As SetupDB

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub New(runner As Runner, setup As SetupDB)
        Me.InitializeComponent()
        Me.Setup = setup
        ' Starts as CANCEL so that closing the window any other way counts as a cancel and
        ' triggers the confirmation in the Closing handler.
        Me.Setup.Step = SetupDB.EStep.CANCEL

        Dim env = Me.Setup.DataSrc().GetDataProvider()

        Dim conString As String
        ' For a protected source the real string is never put in the combo box, and the tabs are
        ' disabled so it cannot be replaced until unprotected.
        If Me.Setup.DataSrc().Password IsNot Nothing Then
            conString = "[パスワードで保護されています]"
            Me.TabProvider.Enabled = False
            Me.ChkProtect.Checked = True
        Else
            conString = env.ConString
        End If

        ' Only ODBC and OLE select a tab and fill a box; any other provider type leaves the
        ' designer's default tab and no string.
        Select Case Me.Setup.DataSrc().ProviderType
            Case DataProvider.EType.ODBC
                Me.TabProvider.SelectedTab = Me.TabOdbc
                Me.CmbConStringOdbc.Text = conString

            Case DataProvider.EType.OLE
                Me.TabProvider.SelectedTab = Me.TabOle
                Me.CmbConStringOle.Text = conString

            Case Else
                ' nop
        End Select

        Me.TxtConName.Text = Me.Setup.DataSrc().ConName

        ' With an existing connection string, focus goes to the button for the previous mode, so
        ' that choice is the default one to press.
        If Me.Setup.DataSrc().ConString IsNot Nothing Then
            Select Case Me.Setup.DataSrc().Mode
                Case DataSrcDB.EMode.BUILD
                    Me.BtnQueryBuilder.Select()
                Case DataSrcDB.EMode.EDIT
                    Me.BtnQueryEdit.Select()
                Case Else
                    ' nop
            End Select
        End If
        Me.Text = runner.GetTitle()
    End Sub

    ''' <summary>
    ''' Reads through Setup.Runner, so Setup must be assigned before Load, as the parameterized
    ''' constructor does.
    ''' </summary>
    Private Sub FmDataImportDBConnection_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim str As String
        For Each str In Setup.Runner.Controller.Env.RecentConStringsOle
            Me.CmbConStringOle.Items.Add(str)
        Next
        For Each str In Setup.Runner.Controller.Env.RecentConStringsOdbc
            Me.CmbConStringOdbc.Items.Add(str)
        Next
    End Sub


    Private Sub BtnConStringOdbc_Click(sender As Object, e As EventArgs) Handles BtnConStringOdbc.Click
        Dim frm As New FmConStringOdbc(Me.CmbConStringOdbc.Text)
        frm.ShowDialog()
        If frm.Result IsNot Nothing Then
            Me.CmbConStringOdbc.Text = frm.Result.ConString
        End If
    End Sub

    Private Sub BtnConStringOle_Click(sender As Object, e As EventArgs) Handles BtnConStringOle.Click
        Dim links = New MSDASC.DataLinks()
        ' PromptNew returns Nothing when the Data Links dialog is cancelled; ConnectionString is
        ' read late-bound from the returned COM object.
        Dim connection As Object = links.PromptNew()
        If connection IsNot Nothing Then
            Me.CmbConStringOle.Text = CStr(connection.ConnectionString)
        End If
    End Sub

    Private _Password As String = Nothing


    Private Sub ChkProtect_CheckedChanged(sender As Object, e As EventArgs) Handles ChkProtect.CheckedChanged
        ' Acts only when the box is unchecked while protected; a failed confirmation re-checks it,
        ' and that second event does nothing because Checked is True again.
        If Not Me.ChkProtect.Checked And Not Me.TabProvider.Enabled Then
            If Not _Unprotect() Then
                Me.ChkProtect.Checked = True
                Return
            End If
        End If
    End Sub

    Private Sub BtnQueryBuilder_Click(sender As Object, e As EventArgs) Handles BtnQueryBuilder.Click
        ' The connection name and mode are written only after the connection has been stored and
        ' validated; on failure the form stays open.
        If _Store() Then
            Me.Setup.DataSrc().ConName = DesignerUtil.EmptyToNull(Me.TxtConName.Text)
            Me.Setup.DataSrc().Mode = DataSrcDB.EMode.BUILD
            Me.Setup.Step = SetupDB.EStep.QUERYBUILDER
            Me.Close()
        End If
    End Sub

    Private Sub BtnQueryEdit_Click(sender As Object, e As EventArgs) Handles BtnQueryEdit.Click
        If _Store() Then
            Me.Setup.DataSrc().ConName = DesignerUtil.EmptyToNull(Me.TxtConName.Text)
            Me.Setup.DataSrc().Mode = DataSrcDB.EMode.EDIT
            Me.Setup.Step = SetupDB.EStep.QUERYEDIT
            Me.Close()
        End If
    End Sub


    ''' <summary>
    ''' The selected tab decides the provider; when protected, it is the tab the constructor picked
    ''' from the stored provider type.
    ''' </summary>
    Private Function _Store() As Boolean
        If Me.TabProvider.SelectedTab Is Me.TabOdbc Then
            Return _Store_Odbc()
        ElseIf Me.TabProvider.SelectedTab Is Me.TabOle Then
            Return _Store_Ole()
        Else
            Return False
        End If
    End Function

    Private Function _Store_Odbc() As Boolean
        ' While protected, the tab is disabled, so the stored provider and string are kept and
        ' only validated again.
        If Me.TabProvider.Enabled Then
            With Me.CmbConStringOdbc
                If String.IsNullOrEmpty(.Text) Then
                    MessageBox.Show("接続文字列が入力されていません")
                    .Focus()
                    Return False
                End If
                Me.Setup.DataSrc().ProviderType = DataProvider.EType.ODBC
                Me.Setup.DataSrc().ConString = .Text
            End With
        End If

        Try
            Me.Setup.DataSrc().GetDataProvider().ValidateConnection()
            ' Added to the recent list only after validation passes; any exception is shown and
            ' returns False, keeping the dialog open.
            Setup.Runner.Controller.Env.AddToRecentConStringOdbc(Me.Setup.DataSrc().ConString)

            Return _SetPassword()

        Catch ex As Exception
            MessageBox.Show("エラーが発生しました" & vbCrLf & ex.Message)
            Return False
        End Try
    End Function

    Private Function _Store_Ole() As Boolean
        If (Me.TabProvider.Enabled) Then
            With Me.CmbConStringOle
                If String.IsNullOrEmpty(.Text) Then
                    MessageBox.Show("接続文字列が入力されていません")
                    .Focus()
                    Return False
                End If
                Me.Setup.DataSrc().ProviderType = DataProvider.EType.OLE
                Me.Setup.DataSrc().ConString = .Text
            End With
        End If

        Try
            Me.Setup.DataSrc().GetDataProvider().ValidateConnection()
            Setup.Runner.Controller.Env.AddToRecentConStringOle(Me.Setup.DataSrc().ConString)

            Return _SetPassword()

        Catch ex As Exception
            MessageBox.Show("エラーが発生しました" & vbCrLf & ex.Message)
            Return False
        End Try
    End Function


    Private Function _SetPassword() As Boolean
        ' A password is asked only for a newly entered string with protection checked; a protected
        ' source returns True and keeps its password. If the password dialog gives Nothing the
        ' store fails, though ConString and ProviderType are already set.
        If (Me.TabProvider.Enabled And Me.ChkProtect.Checked) Then
            Dim passwordInput As New FmPassword()
            passwordInput.ShowDialog()
            If passwordInput.Password IsNot Nothing Then
                Me.Setup.DataSrc().Password = passwordInput.Password
                Return True
            Else
                Return False
            End If
        Else
            Return True
        End If
    End Function


    Private Function _Unprotect() As Boolean
        ' On success the tabs are enabled and the masked text is replaced by the real string in
        ' the selected tab's box; the password itself stays on the data source.
        Dim confirm As New FmPasswordConfirm(Me.Setup.DataSrc())
        confirm.ShowDialog()
        If (confirm.Confirmed) Then

            Me.TabProvider.Enabled = True
            If Me.TabProvider.SelectedTab Is Me.TabOdbc Then
                Me.CmbConStringOdbc.Text = Me.Setup.DataSrc().ConString
            ElseIf Me.TabProvider.SelectedTab Is Me.TabOle Then
                Me.CmbConStringOle.Text = Me.Setup.DataSrc().ConString
            End If
            Return True
        Else
            Return False
        End If
    End Function


    Private Sub BtnBack_Click(sender As Object, e As EventArgs) Handles BtnBack.Click
        ' Any Step other than CANCEL lets the Closing handler close without confirmation.
        Me.Setup.Step = SetupDB.EStep.BACK
        Me.Close()
    End Sub

    Private Sub FmSetupDBSelect_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        If Me.Setup.Step = SetupDB.EStep.CANCEL Then
            ' The form stays open when the confirmation returns False.
            e.Cancel = Not Runner.ClosingConfirm()
        End If
    End Sub

End Class
