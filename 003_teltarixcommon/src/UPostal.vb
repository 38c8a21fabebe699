' Postal code input with a fixed "999-9999" mask whose Text property leaves out the hyphen. It can
' look up the address for a 7-digit code in a comma-separated file, chosen by the first three
' digits, under the configured PostalPath. Validating clears incomplete input unless
' AutoRegularizeValue is False.
Imports System.Windows.Forms
Imports System.IO
Imports System.Text
Imports System.ComponentModel

'郵便番号入力コントロール
Public Class UPostal
    Inherits MaskedTextBox

    Public AutoRegularizeValue As Boolean = True
    Public Shared MASK_STRING As String = "999-9999"    '郵便番号パターンマスク

    '初期設定
    Public Sub New()
        MyBase.New()
        Mask = MASK_STRING
    End Sub

    ''' <summary>
    ''' Hidden from designer serialization so that forms do not save a mask; the constructor sets it
    ''' instead.
    ''' </summary>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Shadows Property Mask() As String
        Get
            Return MyBase.Mask
        End Get
        Set(ByVal Value As String)
            MyBase.Mask = Value
        End Set
    End Property

    '郵便番号のプロパティ
    Public Overloads Property Text() As String
        Get
            ' "123-4567" reads as "1234567". Spaces at either end from unfilled positions are
            ' trimmed; spaces inside are kept.
            Return MyBase.Text.Replace("-", "").Trim
        End Get
        Set(ByVal Value As String)
            ' Nothing is written as empty text: Mono's MaskedTextBox throws on a null Text.
            MyBase.Text = If(Value, "")
        End Set
    End Property

    '郵便番号から検索した住所
    Public Class CAddress
        Public Kana1 As String
        Public Kana2 As String
        Public Kana3 As String
        Public Kanji1 As String
        Public Kanji2 As String
        Public Kanji3 As String
    End Class

    Public Shared Function GetAddress(ByVal postal As String) As CAddress   '郵便番号から住所を取得
        'その郵便番号を含む住所ファイルを探し出す
        Dim no As String = postal.Replace("-", "")
        ' A code that is not exactly 7 characters after removing hyphens cannot select a file, so
        ' Nothing is returned.
        If no.Length <> 7 Then Return Nothing

        Dim path As String = FrameworkSettings.MFrameworkSettings.PostalPath & "\\" & no.Substring(0, 3)
        If Not File.Exists(FrameworkSettings.MFrameworkSettings.PostalPath & "\\" & no.Substring(0, 3)) Then Return Nothing

        'その中からデータを取得
        Dim sr As New StreamReader(path, Encoding.GetEncoding(932))
        Try
            Do While Not sr.EndOfStream
                Dim s() As String = sr.ReadLine.Split(",")
                ' Only the first line whose first field equals the code is used; fields 1 to 6
                ' fill the kana and kanji parts in that order.
                If s(0).Equals(no) Then
                    Return New CAddress With {.Kana1 = s(1), .Kana2 = s(2), .Kana3 = s(3), _
                        .Kanji1 = s(4), .Kanji2 = s(5), .Kanji3 = s(6)}
                End If
            Loop
        Finally
            sr.Close()
        End Try
        Return Nothing
    End Function

    Public Function GetAddress() As CAddress    '自分の郵便番号から住所を取得
        Return GetAddress(Text)
    End Function

    '選択状態にする
    Private Sub UPostal_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.GotFocus
        SelectionStart = 0
        ' Selects all 8 mask positions, including the hyphen.
        SelectionLength = Mask.Length
    End Sub

    Private Sub UPostal_Validating(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Validating
        If AutoRegularizeValue Then
            RegularizeValue()
        End If
    End Sub

    '入力完了していなければ空白にする
    Sub RegularizeValue()
        ' This uses the hyphen-free Text, so "123-45" reads as "12345", has length 5 and is
        ' cleared. A space left inside by a skipped digit also causes clearing.
        If Text IsNot Nothing AndAlso (Not Text.Length = 7 Or Text.IndexOf(" ") >= 0) Then Text = Nothing
    End Sub
End Class
