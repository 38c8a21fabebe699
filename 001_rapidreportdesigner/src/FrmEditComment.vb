''' <summary>
''' Edits the comment of the report, a group or a content. Result stays Nothing when the dialog is
''' cancelled; an emptied comment gives a Result whose Comment is Nothing (the key is removed).
''' </summary>
Public Class FrmEditComment

    Public Class ResultClass
        Public Comment As String
        Public Sub New(ByVal comment As String)
            Me.Comment = comment
        End Sub
    End Class

    Public Result As ResultClass = Nothing

    Public Sub New()

        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

    End Sub

    ''' <param name="editable">False shows the comment read-only.</param>
    Public Sub New(ByVal comment As Object, ByVal editable As Boolean)

        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        If comment IsNot Nothing Then
            ' Line breaks are kept as they were typed; the box shows them as CR LF.
            Me.TxtComment.Text = comment.ToString().Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf)
        End If
        Me.TxtComment.ReadOnly = Not editable
        Me.BtnOk.Enabled = editable
    End Sub

    Private Sub BtnOk_Click(sender As Object, e As EventArgs) Handles BtnOk.Click
        Dim text = Me.TxtComment.Text.Replace(vbCrLf, vbLf)
        Me.Result = New ResultClass(If(String.IsNullOrEmpty(text), Nothing, text))
        Me.Close()
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click
        Me.Result = Nothing
        Me.Close()
    End Sub

End Class
