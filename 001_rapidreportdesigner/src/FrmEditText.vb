''' <summary>
''' Lets the user edit text in which expressions are embedded as #{exp} or #{exp,mock}, where a mock
''' containing "}", "," or "'" is wrapped in single quotes with "\" escapes. The embed button looks
''' at where the caret is. In plain text it opens an empty FrmEditExpWithMock and inserts a new
''' expression at the caret. Inside an existing expression it cuts that span out, splits it with
''' extExp and extMock, and replaces it with the edited result. resultToText writes the syntax that
''' nextTextIndex and extMock read, and resultLength must match its length so the caret lands after
''' the closing brace. Result is set only by OK, so Escape or Cancel close the form with it left
''' Nothing.
''' </summary>
Public Class FrmEditText

    Public Result As ResultClass = Nothing
    Public Context As EditContext


    Public Sub New()

        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

    End Sub

    Public Sub New(ByVal text As String, ByVal imeControl As Boolean, ByVal context As EditContext)

        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()
        Me.TxtText.Text = text
        Me.Context = context
        ' This comes after the Text assignment, so the button stays disabled even if that
        ' assignment raised TextChanged; only a real edit enables OK.
        Me.BtnOK.Enabled = False
        If imeControl Then
            Me.TxtText.ImeMode = Windows.Forms.ImeMode.[On]
        End If

    End Sub


    Private Sub FrmEditText_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown

        Select Case e.KeyCode
            Case Keys.Escape
                Close()
        End Select

    End Sub


    Private Sub BtnEmbedExp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnEmbedExp.Click

        Dim lText As String = TxtText.Text
        If lText Is Nothing Then
            lText = ""
        End If
        ' Clamped so that a caret beyond the text still counts as being at its end.
        Dim lSelectIndex As Integer = Math.Min(TxtText.SelectionStart, lText.Length)
        Dim lIndex As Integer = 0

        ' Walks alternating text and expression spans. It ends because once lIndex reaches the
        ' end, nextExpIndex returns the length, which the clamped caret never exceeds.
        Do
            Dim lExpIndex As Integer = nextExpIndex(lText, lIndex)

            ' A caret at or before the next "#{" is in plain text, so a new expression is inserted
            ' there; in "ab#{x,1}cd" a caret at 2 inserts before the existing one.
            If lSelectIndex <= lExpIndex Then
                embedExp(lText, lSelectIndex)
                Return

            Else
                lIndex = lExpIndex

                If lIndex < lText.Length Then

                    Dim lNextTextIndex As Integer = nextTextIndex(lText, lIndex)

                    ' In "ab#{x,1}cd" the expression spans 2 to 8, so a caret at 5 edits "#{x,1}",
                    ' while a caret at 8 moves on to the following text.
                    If lSelectIndex < lNextTextIndex Then
                        ' nextTextIndex returns length + 1 for an unclosed expression, so the end
                        ' is clamped to the text.
                        embedExp(lText, lIndex, Math.Min(lNextTextIndex, lText.Length))
                        Return
                    Else
                        lIndex = lNextTextIndex
                    End If

                End If

            End If

        Loop while True

    End Sub


    Private Sub embedExp(ByVal text As String, ByVal index As Integer)

        Dim lText1 As String = text.Substring(0, index)
        Dim lText2 As String = text.Substring(index, text.Length - index)

        Using Context.Controller.DialogBlock()
            Using lForm As New FrmEditExpWithMock(Nothing, Nothing, Context)
            With lForm
                .ShowDialog()
                If .Result IsNot Nothing Then
                    Me.TxtText.Text = lText1 & "#{" & resultToText(.Result) & "}" & lText2
                    ' Puts the caret just past the inserted "}": the prefix length, plus the
                    ' expression text, plus 3 for "#{" and "}".
                    Me.TxtText.SelectionStart = (lText1.Length + resultLength(.Result) + 3)
                End If
            End With
            End Using
        End Using
        TxtText.Focus()

    End Sub

    Private Sub embedExp(ByVal text As String, ByVal startIndex As Integer, ByVal endIndex As Integer)

        Dim lText1 As String = text.Substring(0, startIndex)
        Dim lText2 As String = text.Substring(startIndex, endIndex - startIndex)
        Dim lText3 As String = text.Substring(endIndex)

        ' An unclosed expression has no trailing brace, so only the leading "#{" is stripped;
        ' "#{x,1}" becomes "x,1".
        If lText2.EndsWith("}") Then
            lText2 = lText2.Substring(2, lText2.Length - 3)
        Else
            lText2 = lText2.Substring(2, lText2.Length - 2)
        End If

        Using Context.Controller.DialogBlock()
            Using lForm As New FrmEditExpWithMock(extExp(lText2), extMock(lText2), Context)
            With lForm
                .ShowDialog()
                If .Result IsNot Nothing Then
                    Me.TxtText.Text = lText1 & "#{" & resultToText(.Result) & "}" & lText3
                    Me.TxtText.SelectionStart = (lText1.Length + resultLength(.Result) + 3)
                End If
            End With
            End Using
        End Using
        TxtText.Focus()

    End Sub


    Private Function resultToText(ByVal result As FrmEditExpWithMock.ResultClass) As String

        Dim lExp As String = result.Exp

        If Not String.IsNullOrEmpty(result.Mock) Then
            ' Quoting keeps a "}" or "," in the sample value from ending the expression or
            ' starting another part. Inside the quotes, "'" and "\" are escaped with "\".
            If result.Mock.Contains("}") Or result.Mock.Contains(",") Or result.Mock.Contains("'") Then
                lExp = lExp & ",'" & result.Mock.Replace("\", "\\").Replace("'", "\'") & "'"
            Else
                ' Without those characters the mock is written bare, and extMock later returns it
                ' unchanged.
                lExp = lExp & "," & result.Mock
            End If
        End If

        Return lExp

    End Function

    ''' <summary>
    ''' Must equal resultToText(result).Length. With Exp "x" and Mock "it's": 1 + (4 + 1) + 2 quotes
    ''' + 1 escape = 9, which is the length of x,'it\'s'.
    ''' </summary>
    Private Function resultLength(ByVal result As FrmEditExpWithMock.ResultClass) As Integer

        Dim lLength As Integer = 0

        If Not String.IsNullOrEmpty(result.Exp) Then
            lLength = lLength + result.Exp.Length
        End If

        If Not String.IsNullOrEmpty(result.Mock) Then
            lLength = lLength + result.Mock.Length + 1
            If result.Mock.Contains("}") Or result.Mock.Contains(",") Or result.Mock.Contains("'") Then
                ' Each backslash or quote in the mock gains one escape character, counted as the
                ' characters the Replace calls remove.
                lLength = lLength + 2 + result.Mock.Length - result.Mock.Replace("\", "").Replace("'", "").Length
            End If
        End If

        Return lLength

    End Function


    Private Sub TxtText_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TxtText.TextChanged
        Me.BtnOK.Enabled = True
    End Sub


    Private Sub BtnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnCancel.Click

        Close()

    End Sub


    Private Sub BtnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnOK.Click

        Result = New ResultClass(TxtText.Text)
        Close()

    End Sub


    ''' <summary>
    ''' Returns the index of the next "#{" at or after startIndex, or source.Length when there is
    ''' none.
    ''' </summary>
    Private Function nextExpIndex(ByVal source As String, ByRef startIndex As Integer) As Integer

        For i As Integer = startIndex To source.Length - 2
            If source(i) = "#"c And source(i + 1) = "{"c Then return i
        Next
        Return source.Length

    End Function

    ''' <summary>
    ''' Returns the index just after the "}" that closes the expression starting at startIndex.
    ''' Braces inside single-quoted mocks are skipped, as is any character following a backslash
    ''' within quotes. When no closing brace is found, it returns source.Length + 1.
    ''' </summary>
    Private Function nextTextIndex(ByVal source As String, ByVal startIndex As Integer) As Integer

        Dim lIndex As Integer = startIndex
        Dim lInQuote As Boolean = False
        Dim lInEscape As Boolean = False

        Do While lIndex < source.Length

            If lInQuote Then
                If lInEscape Then
                    lInEscape = False
                Else
                    If source(lIndex) = "'"c Then
                        lInQuote = False
                    ElseIf source(lIndex) = "\"c Then
                        lInEscape = True
                    End If
                End If

            Else
                If source(lIndex) = "}"c Then
                    return lIndex + 1
                ElseIf source(lIndex) = "'"c Then
                    lInQuote = True
                End If
            End If

            lIndex = lIndex + 1

        Loop

        Return source.Length + 1

    End Function


    ''' <summary>
    ''' Returns the text before the first comma outside single quotes, or the whole string when
    ''' there is no such comma.
    ''' </summary>
    Private Function extExp(ByVal expAndMock As String) As String
        Dim lIsInQuote As Boolean = false
        For i As Integer = 0 To expAndMock.Length - 1
            Dim lChar As Char = expAndMock(i)
            If Not lIsInQuote Then
                If lChar = "," Then
                    return expAndMock.Substring(0, i)
                ElseIf lChar = "'" Then
                    lIsInQuote = true
                End If
            ElseIf lChar = "'" Then
                lIsInQuote = false
            End If
        Next
        return expAndMock
    End Function

    ''' <summary>
    ''' Returns the text after the first unquoted comma, without its surrounding quotes and escapes, or Nothing
    ''' when there is no comma.
    ''' </summary>
    Private Function extMock(ByVal expAndMock As String) As String
        Dim lIsInQuote As Boolean = false
        For i As Integer = 0 To expAndMock.Length - 1
            Dim lChar As Char = expAndMock(i)
            If Not lIsInQuote Then
                If lChar = "," Then
                    Dim lMock As String = expAndMock.Substring(i + 1)
                    If (lMock.Length > 1 And lMock.StartsWith("'") And lMock.EndsWith("'")) Then
                        ' The regex keeps the character after each backslash, so 'it\'s' yields
                        ' it's, reversing resultToText's escaping.
                        lMock = System.Text.RegularExpressions.Regex.Replace(lMock.Substring(1, lMock.Length - 2), "\\(.)", "$1")
                    End If
                    return lMock
                ElseIf lChar = "'" Then
                    lIsInQuote = true
                End If
            ElseIf lChar = "'" Then
                lIsInQuote = false
            End If
        Next
        return Nothing
    End Function

    Public Class ResultClass

        Public Text As String = Nothing

        Public Sub New(ByVal text As String)
            ' An empty edit leaves Text as Nothing rather than an empty string.
            If Not String.IsNullOrEmpty(text) Then
                Me.Text = text
            End If
        End Sub

    End Class


End Class
