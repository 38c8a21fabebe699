' Numeric text box that accepts only a bare number matching a regex built from the digit limits
' and the sign setting, and shows a formatted form when it is not focused. On Enter the formatted
' text is turned back into the plain number for editing, with trailing fractional zeros optionally
' removed. On Leave it is formatted again, and Validating clears values outside MinValue and
' MaxValue. ForceSetText and ignoreFormat let formatted text with commas or padding bypass the
' regex, and ignoreChanged keeps these internal rewrites from raising NumberCommitted.
Imports System
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports System.Windows.Forms

Public Class UNumberBox
    Inherits UTextBox

    Public Event NumberCommitted()

    '初期設定
    Public Sub New()
        MyBase.New()
        Me.ImeMode = Windows.Forms.ImeMode.Disable
        Me.TextAlign = HorizontalAlignment.Right
        ' Builds the pattern for the default limits (8 digits, no fraction, no sign), which is
        ' ^[0-9]{0,8}$, so TextChanging has a pattern from the start.
        updateFormatRegex()
    End Sub

    Private _MaxValue As Object = Nothing
    Private _MinValue As Object = Nothing
    Private _AllowNegative As Boolean = False
    Private _MaxNumLen As Integer = 8
    Private _MaxFracLen As Integer = 0
    Private _ZeroSurplus As Boolean = False
    Private _TrimFrac As Boolean = True
    Private _Camma As Boolean = False

    Public SpecificFormat As String = Nothing
    Public TrimFracZero As Boolean = FrameworkSettings.MFrameworkSettings.TrimFracZero

    ''' <summary>
    ''' 数値を取得/設定します。
    ''' </summary>
    Public Overrides Property Value() As Object
        Get
            ' The number is parsed back from the displayed text, so formatted and unformatted text
            ' give the same value.
            Return parseValue(Text)
        End Get
        Set(ByVal value As Object)
            Try
                ' While focused, the raw value goes through the regex check. When unfocused, an
                ' in-range value is formatted and shown, and an out-of-range value leaves the text
                ' unchanged.
                If value Is Nothing Then
                    Text = ""
                ElseIf Focused Then
                    'フォーカス時
                    Text = value
                ElseIf valueInRange(value) Then
                    'フォーカスが外れている場合、フォーマットをかけてから設定
                    ForceSetText(Format(value, Me.formatString))
                End If
            Catch ex As System.Exception
                ' Any failure while formatting or assigning blanks the box instead of passing the
                ' exception on.
                Text = ""
            End Try
        End Set
    End Property

    Private ignoreFormat As Boolean = False '書式チェックを一時的に無視するかどうか
    Private Sub UNumberBox_TextChanging(ByVal sender As System.Windows.Forms.TextBox, ByRef cancel As Boolean) Handles MyBase.TextChanging
        If Not formatRegex Is Nothing And ignoreFormat = False Then
            ' A Text that does not match the current pattern cancels the change. ForceSetText
            ' turns this check off for formatted output.
            cancel = Not formatRegex.Match(Text).Success
        End If
    End Sub

    '文字列を数値型に戻す
    Private Function parseValue(ByVal s As String) As Object
        Try
            If String.IsNullOrEmpty(s) Then
                Return Nothing
            Else
                ' Every character other than digits, dot and minus is removed before parsing, so
                ' "1,234.50" becomes 1234.50. Text that cannot be parsed gives Nothing.
                Return Decimal.Parse(Regex.Replace(s, "[^0-9.-]", ""))
            End If
        Catch ex As System.Exception
            Return Nothing
        End Try
    End Function

    '値が許容範囲以内かチェックする。
    Private Function valueInRange(ByVal v As Object) As Boolean
        ' The comparison is late-bound on Object, so the value and the bounds must be comparable
        ' with each other. A Nothing value, or a bound that is not set, counts as in range.
        If Not v Is Nothing Then
            If Not MaxValue Is Nothing Then
                If v > MaxValue Then Return False
            End If
            If Not MinValue Is Nothing Then
                If v < MinValue Then Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' 小数点以下を含めた最大桁数
    ''' </summary>
    Public Property MaxNumLen() As Integer
        Get
            Return _MaxNumLen
        End Get
        Set(ByVal value As Integer)
            ' MaxNumLen counts fractional digits too and is part of the input pattern, so the
            ' regex is rebuilt at once.
            _MaxNumLen = value
            updateFormatRegex()
        End Set
    End Property

    ''' <summary>
    ''' 小数点以下の最大桁数
    ''' </summary>
    Public Property MaxFracLen() As Integer
        Get
            Return _MaxFracLen
        End Get
        Set(ByVal value As Integer)
            _MaxFracLen = value
            updateFormatRegex()
        End Set
    End Property

    ''' <summary>
    ''' 取り得る最大の数
    ''' </summary>
    ''' <returns>範囲制限なしの場合はNOTHING</returns>
    Public Property MaxValue() As Object
        Get
            Return _MaxValue
        End Get
        Set(ByVal value As Object)
            ' Bounds are checked only in valueInRange. The rebuilt regex does not change here,
            ' because the pattern depends only on MaxNumLen, MaxFracLen and AllowNegative.
            _MaxValue = value
            updateFormatRegex()
        End Set
    End Property

    ''' <summary>
    ''' 取り得る最小の数
    ''' </summary>
    ''' <returns>範囲制限なしの場合はNOTHING</returns>
    Public Property MinValue() As Object
        Get
            Return _MinValue
        End Get
        Set(ByVal value As Object)
            _MinValue = value
            updateFormatRegex()
        End Set
    End Property

    ''' <summary>
    ''' マイナス値を許容するかどうか
    ''' </summary>
    Public Property AllowNegative() As Boolean
        Get
            Return _AllowNegative
        End Get
        Set(ByVal value As Boolean)
            _AllowNegative = value
            updateFormatRegex()
        End Set
    End Property

    ''' <summary>
    ''' フォーカスを失った時に空白部分に 0 を表示するかどうか。
    ''' </summary>
    Public Property ZeroSurplus() As Boolean
        Get
            Return _ZeroSurplus
        End Get
        Set(ByVal value As Boolean)
            ' This is a display-only setting. It takes effect the next time the text is formatted,
            ' on Leave or through SetFormattedText.
            _ZeroSurplus = value
        End Set
    End Property

    ''' <summary>
    ''' 小数点以下の空白部分を削って表示するかどうか
    ''' </summary>
    Public Property TrimFrac() As Boolean
        Get
            Return _TrimFrac
        End Get
        Set(ByVal value As Boolean)
            _TrimFrac = value
        End Set
    End Property

    ''' <summary>
    ''' 3桁ずつカンマを打つかどうか
    ''' </summary>
    Public Property Camma() As Boolean
        Get
            Return _Camma
        End Get
        Set(ByVal value As Boolean)
            _Camma = value
        End Set
    End Property

    ''' <summary>
    ''' フォーマットチェックとその正規表現
    ''' </summary>
    Private ignoreChanged As Boolean = False
    Private formatRegex As Regex

    '指定されたフォーマットに適合する正規表現を作成
    Public Shared Function CreateFormatRegex(ByVal maxNumLen As Integer, ByVal maxFracLen As Integer, ByVal allowNegative As Boolean) As Regex
        Dim negativeStr As String = ""
        If allowNegative = True Then
            negativeStr = "-?"
        End If
        If maxFracLen > 0 Then
            ' The integer part allows maxNumLen minus maxFracLen digits. For example, 8 and 2 with
            ' negatives allowed give ^-?[0-9]{0,6}(\.[0-9]{0,2})?$, which also accepts partial
            ' input such as "", "-" or "12." while the user types.
            Return New Regex("^" & negativeStr & "[0-9]{0," & maxNumLen - maxFracLen & "}(\.[0-9]{0," & maxFracLen & "})?$")
        Else
            Return New Regex("^" & negativeStr & "[0-9]{0," & maxNumLen & "}$")
        End If
    End Function

    Private Sub updateFormatRegex()
        formatRegex = CreateFormatRegex(MaxNumLen, MaxFracLen, AllowNegative)
    End Sub

    Private Sub ForceSetText(ByVal s As String)
        Try
            ' The flag is reset in Finally, so a failure cannot leave the regex check turned off.
            ignoreFormat = True
            Text = s
        Finally
            ignoreFormat = False
        End Try
    End Sub


    Private Sub UNumberBox_TextCommitted(ByVal sender As System.Windows.Forms.TextBox) Handles MyBase.TextCommitted
        ' Suppressed while Enter or SetFormattedText rewrite the text, so only user commits raise
        ' NumberCommitted.
        If Not ignoreChanged Then
            RaiseEvent NumberCommitted()
        End If
    End Sub

    '入力を促す状態にする(カンマ、余白の 0 を削除)
    '※このままの状態でピッタリ MaxLength分入力できないと、パターンマッチに引っかかる。
    Private Sub UNumberBox_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Enter
        Try
            ignoreChanged = True
            ' Assigning the parsed value removes commas and padding; for example, "001,234.50"
            ' becomes "1234.50".
            Text = Value

            '小数点以下の 0 を削除
            If TrimFracZero AndAlso Not String.IsNullOrEmpty(Text) Then
                Dim v As String = Text
                ' Only text with a decimal point is trimmed, so "1200" stays as it is. "1234.50"
                ' becomes "1234.5" and "12.00" becomes "12".
                If v.Contains(".") Then
                    Do While v.EndsWith("0")
                        v = v.Substring(0, v.Length - 1)
                    Loop
                    If v.EndsWith(".") Then v = v.Substring(0, v.Length - 1)
                    Text = v
                End If
            End If

            ' Selects the full length of the text so that typing replaces it.
            SelectionLength = Text.Length
        Finally
            ignoreChanged = False
        End Try
    End Sub

    '入力を促していた状態から元プロパティどおりのフォーマットに戻す
    Private Sub UNumberBox_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Leave
        SetFormattedText()
    End Sub

    'プロパティから導かれる書式
    Private Function formatString() As Object
        ' SpecificFormat, when set, replaces the format built from the properties.
        If SpecificFormat Is Nothing Then
            Return formatString(MaxNumLen, MaxFracLen, Camma, ZeroSurplus, TrimFrac)
        Else
            Return SpecificFormat
        End If
    End Function

    Public Sub SetFormattedText()
        Try
            ignoreChanged = True
            '数字が想定範囲内の場合のみ書式を変更する。
            If Not Value Is Nothing Then
                ForceSetText(Format(Value, formatString))
            End If
        Finally
            ignoreChanged = False
        End Try
    End Sub

    'プロパティから導かれる書式
    Public Shared Function formatString(ByVal maxNumLen As Integer, ByVal maxFracLen As Integer, ByVal camma As Boolean, ByVal zeroPadding As Boolean, ByVal trimFrac As Boolean) As String
        Dim fracStr As String = ""
        ' For example, maxFracLen 2 gives ".##" (optional digits) with trimFrac and ".00" without
        ' it.
        If maxFracLen > 0 Then
            If trimFrac = True Then
                fracStr = "." & "".PadLeft(maxFracLen, "#"c)
            Else
                fracStr = "." & "".PadLeft(maxFracLen, "0"c)
            End If
        End If

        ' Comma grouping wins over zero padding. With 8 digits, 2 of them fractional, and trimFrac
        ' on, camma gives "#,##0.##" (1234.5 shows as "1,234.5"), padding gives "000000.##", and
        ' otherwise the format is "0.##".
        If camma Then
            Return "#,##0" & fracStr
        ElseIf zeroPadding Then
            Return "".PadLeft(maxNumLen - maxFracLen, "0"c) & fracStr
        Else
            Return "0" & fracStr
        End If
    End Function

    '値がプロパティに適合していなければ値をクリア
    Private Sub UNumberBox_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Validating
        ' An out-of-range value is cleared through the Value setter, which leaves the text empty.
        If Not valueInRange(Value) Then
            Value = Nothing
        End If
    End Sub
End Class
