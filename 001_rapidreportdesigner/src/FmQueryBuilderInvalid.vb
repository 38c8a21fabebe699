''' <summary>
''' Dialog that lists error messages, one per line, and records whether the user wants to go back or
''' start a new query.
''' </summary>
Public Class FmQueryBuilderInvalid
    Inherits System.Windows.Forms.Form

    Public Enum EResult
        BACK
        NEWQUERY
    End Enum

    Public Sub New()

        ' この呼び出しはデザイナーで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。

    End Sub

    Public Sub New(errors As List(Of String))
        ' この呼び出しはデザイナーで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        Dim msg As String = ""
        For Each e As String In errors
            msg = msg & e & vbCrLf
        Next
        TxtErrors.Text = msg
    End Sub

    ''' <summary>
    ''' Defaults to BACK, so closing the window any other way counts as going back.
    ''' </summary>
    Public Result As EResult = EResult.BACK

    Private Sub BtnBack_Click(sender As Object, e As EventArgs) Handles BtnBack.Click
        Result = EResult.BACK
        Me.Close()
    End Sub

    Private Sub BtnNewQuery_Click(sender As Object, e As EventArgs) Handles BtnNewQuery.Click
        Result = EResult.NEWQUERY
        Me.Close()
    End Sub
End Class
