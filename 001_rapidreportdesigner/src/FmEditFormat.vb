''' <summary>
''' Edits a format string: typed in, or picked from the formats that fit the column's type, with
''' a sample of the result. Result stays Nothing when the dialog is cancelled.
''' </summary>
Public Class FmEditFormat

    ''' <summary>
    ''' The accepted format; an empty format is kept as Nothing (no formatting). The wizard keeps
    ''' one per column, starting empty.
    ''' </summary>
    Public Class ResultClass
        Public Format As String = Nothing
        Public Sub New()
        End Sub
        Public Sub New(ByVal format As String)
            Me.Format = format
        End Sub
        Public Overrides Function ToString() As String
            Return If(Me.Format, "")
        End Function
    End Class

    Public Result As ResultClass = Nothing
    Public Type As Fetch.EType = Fetch.EType.UNKNOWN

    Private Shared ReadOnly _NumberFormats As String() = {"#,##0", "#,##0.00", "0", "0.0", "0.00", "0%", "0.0%", "\#,##0"}
    Private Shared ReadOnly _DateFormats As String() = {"yyyy/MM/dd", "yyyy/MM/dd HH:mm", "yyyy/MM/dd HH:mm:ss", "yyyy年M月d日", "M月d日", "HH:mm", "yyyy-MM-dd"}

    Public Sub New()

        ' この呼び出しは、Windows フォームデザイナで必要です。
        InitializeComponent()

    End Sub

    Public Sub New(ByVal value As Object)
        Me.New(value, Fetch.EType.UNKNOWN)
    End Sub

    Public Sub New(ByVal value As Object, ByVal type As Fetch.EType)

        ' この呼び出しは、Windows フォームデザイナで必要です。
        InitializeComponent()

        Me.Type = type
        If value IsNot Nothing Then
            Me.TxtFormat.Text = value.ToString()
        End If
        Me.LstFormats.Items.Clear()
        Select Case type
            Case Fetch.EType.NUMBER
                Me.LstFormats.Items.AddRange(_NumberFormats)
            Case Fetch.EType.DATE
                Me.LstFormats.Items.AddRange(_DateFormats)
            Case Else
                Me.LstFormats.Items.AddRange(_NumberFormats)
                Me.LstFormats.Items.AddRange(_DateFormats)
        End Select
        _UpdateSample()
    End Sub

    ''' <summary>
    ''' A sample of the format: on 1234567.891 for numbers, on the current time for dates (or on both
    ''' when the type is not known).
    ''' </summary>
    Public Shared Function Sample(ByVal format As String, ByVal type As Fetch.EType) As String
        If String.IsNullOrEmpty(format) Then
            Return ""
        End If
        Dim samples As New List(Of String)
        Try
            If type <> Fetch.EType.DATE Then
                samples.Add(1234567.891.ToString(format))
            End If
            If type <> Fetch.EType.NUMBER Then
                samples.Add(New DateTime(2024, 4, 1, 9, 5, 30).ToString(format))
            End If
        Catch ex As FormatException
            Return "書式が正しくありません"
        End Try
        ' A format that does not fit a kind gives back its own text (a date format on the number);
        ' that sample is left out when the other kind shows one.
        If samples.Count > 1 Then samples.Remove(format)
        Return String.Join(" / ", samples)
    End Function

    Private Sub _UpdateSample()
        Me.LblSample.Text = Sample(Me.TxtFormat.Text, Me.Type)
    End Sub

    Private Sub TxtFormat_TextChanged(sender As Object, e As EventArgs) Handles TxtFormat.TextChanged
        _UpdateSample()
    End Sub

    Private Sub LstFormats_SelectedIndexChanged(sender As Object, e As EventArgs) Handles LstFormats.SelectedIndexChanged
        If Me.LstFormats.SelectedItem IsNot Nothing Then
            Me.TxtFormat.Text = CStr(Me.LstFormats.SelectedItem)
        End If
    End Sub

    Private Sub LstFormats_DoubleClick(sender As Object, e As EventArgs) Handles LstFormats.DoubleClick
        BtnOk_Click(sender, e)
    End Sub

    Private Sub BtnOk_Click(sender As Object, e As EventArgs) Handles BtnOk.Click
        Me.Result = New ResultClass(If(String.IsNullOrEmpty(Me.TxtFormat.Text), Nothing, Me.TxtFormat.Text))
        Me.Close()
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click
        Me.Result = Nothing
        Me.Close()
    End Sub

End Class
