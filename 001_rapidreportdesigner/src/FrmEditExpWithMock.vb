''' <summary>
''' Edits one expression and the sample value the designer shows in its place. The lists offer
''' the fields, methods and operators of the context; a double click puts the chosen name into the
''' expression at the cursor.
''' </summary>
Public Class FrmEditExpWithMock

    Public Result As ResultClass = Nothing
    Public Context As EditContext

    Public Sub New()

        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

    End Sub

    Public Sub New(ByVal exp As String, ByVal mock As String, ByVal context As EditContext)

        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()
        Me.TxtExp.Text = exp
        Me.TxtMock.Text = mock
        Me.Context = context
        _FillLists()
        ' Setting the texts raised TextChanged, which enabled OK.
        Me.BtnOK.Enabled = False

    End Sub

    Private Sub _FillLists()
        If Me.Context Is Nothing Then
            Exit Sub
        End If
        For Each f As EditContext.FieldHelp In Me.Context.CollectFields.List
            Me.LstField.Items.Add(New ListItem("." & f.Key, f.Caption))
        Next
        If Me.Context.Controller.Env.MethodHelpSet IsNot Nothing Then
            For Each m As EditContext.MethodHelp In Me.Context.Controller.Env.MethodHelpSet.GetAvailable(Me.Context.EvalContext)
                Me.LstMethod.Items.Add(New ListItem(m.Key, m.GetHelp()))
            Next
        End If
        If Me.Context.Controller.Env.OperatorHelpSet IsNot Nothing Then
            For Each o As EditContext.OperatorHelp In Me.Context.Controller.Env.OperatorHelpSet.List
                Me.LstOperator.Items.Add(New ListItem(o.Key, o.Help))
            Next
        End If
    End Sub

    ''' <summary>
    ''' A name in a list, with the help shown when it is selected.
    ''' </summary>
    Private Class ListItem
        Public Text As String
        Public Help As String
        Public Sub New(ByVal text As String, ByVal help As String)
            Me.Text = text
            Me.Help = help
        End Sub
        Public Overrides Function ToString() As String
            Return Me.Text
        End Function
    End Class

    Private Sub Lst_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles LstField.SelectedIndexChanged, LstMethod.SelectedIndexChanged, LstOperator.SelectedIndexChanged
        Dim item As ListItem = TryCast(CType(sender, ListBox).SelectedItem, ListItem)
        If item IsNot Nothing Then
            Me.TxtHelp.Text = If(item.Help, "")
        End If
    End Sub

    Private Sub Lst_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles LstField.DoubleClick, LstMethod.DoubleClick, LstOperator.DoubleClick
        Dim item As ListItem = TryCast(CType(sender, ListBox).SelectedItem, ListItem)
        If item IsNot Nothing Then
            InsertText(item.Text)
        End If
    End Sub

    ''' <summary>
    ''' Replaces the selection of the expression box and leaves the cursor after the text.
    ''' </summary>
    Public Sub InsertText(ByVal text As String)
        Dim start As Integer = Math.Min(Me.TxtExp.SelectionStart, Me.TxtExp.Text.Length)
        Dim length As Integer = Math.Min(Me.TxtExp.SelectionLength, Me.TxtExp.Text.Length - start)
        Me.TxtExp.Text = Me.TxtExp.Text.Substring(0, start) & text & Me.TxtExp.Text.Substring(start + length)
        Me.TxtExp.SelectionStart = start + text.Length
        Me.TxtExp.Focus()
    End Sub

    ''' <summary>
    ''' KeyPreview lets the form see Escape even while a text box has focus.
    ''' </summary>
    Private Sub FrmEditExpWithMock_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown

        Select Case e.KeyCode
            Case Keys.Escape
                Close()
        End Select

    End Sub

    Private Sub Txt_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TxtExp.TextChanged, TxtMock.TextChanged
        Me.BtnOK.Enabled = True
    End Sub

    Private Sub BtnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnCancel.Click

        Close()

    End Sub

    Private Sub BtnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnOK.Click

        ' Result is only set here, so Cancel and Escape leave it Nothing.
        Result = New ResultClass(TxtExp.Text, TxtMock.Text)
        Close()

    End Sub

    Public Class ResultClass

        Public Exp As String = Nothing
        Public Mock As String = Nothing

        Public Sub New(ByVal exp As String, ByVal mock As String)
            ' Empty texts are stored as Nothing.
            If Not String.IsNullOrEmpty(exp) Then
                Me.Exp = exp
            End If
            If Not String.IsNullOrEmpty(mock) Then
                Me.Mock = mock
            End If
        End Sub

    End Class

End Class
