' Holds one process-wide style table and turns its entries into fonts, colors and table settings.
' Load fills the shared Style field once, either from a file or from a ready Hashtable, and every
' lookup below reads that field. GetEntry merges several named entries into one flat table, and
' ToColor and ToFont convert single setting values. Fill, GetTableSetting and
' GetTableBorderSetting copy a named entry onto CSetting or CBorderSetting objects. Until Load has
' run, Style is Nothing, so lookups return an empty table or Nothing, or leave their target
' unchanged.
Imports System.Windows.Forms
Imports System.Drawing
Imports teltarix.common.Json
Imports teltarix.table.UTable
Imports teltarix.common.FrameworkSettings

Namespace Style
    Public Module MStyle

        Public Const CONTROL_HEIGHT As Integer = 24
        ''' <summary>
        ''' Shared default font. ToFont uses its name, size and style as the base values and returns
        ''' this same instance when an entry sets nothing.
        ''' </summary>
        Public CONTROL_FONT As New Font("ＭＳ ゴシック", 11, FontStyle.Regular)
 
#Region "スタイル情報"

        ''' <summary>スタイル定義</summary>
        Public Style As Hashtable = Nothing

#End Region

#Region "スタイル情報ローダー"

        ''' <summary>スタイルファイルを読み込みます。</summary>
        ''' <param name="path">スタイルファイル</param>
        Public Sub Load(ByVal path As String)
            ' Any failure in reading the file or in the cast to Hashtable is caught here and shown
            ' in a message box. Style keeps its previous value because the assignment happens only
            ' inside the overload below.
            Try
                ' The parsed tree must be a Hashtable at its root; any other object type makes
                ' CType throw, and that exception is caught below.
                Load(CType(MakeTree(path), Hashtable))
            Catch ex As Exception
                MessageBox.Show(ex.Message, "style load error")
            End Try
        End Sub

        ''' <summary>スタイルを読み込みます。</summary>
        ''' <param name="desc">スタイル定義</param>
        Public Sub Load(ByVal desc As Hashtable)
            ' Replaces the whole table rather than merging into it, so a second Load drops every
            ' earlier entry.
            Style = desc

            ' The value is converted to Boolean implicitly, so it must be a Boolean or a string
            ' such as "true" or "false". In WinForms, EnableVisualStyles only affects controls
            ' created after the call.
            If Not Style Is Nothing AndAlso Style.ContainsKey("xpstyle") AndAlso Style("xpstyle") Then
                Application.EnableVisualStyles()
            End If
        End Sub

        ''' <summary>エントリにキーの設定があるかを判定します。</summary>
        ''' <param name="entry">エントリ</param>
        ''' <param name="key">キー</param>
        ''' <returns>設定があれば true</returns>
        Public Function HasSetting(ByVal entry As Hashtable, ByVal key As String) As Boolean
            ' A key whose value is an empty string counts as unset. Values must not be Nothing,
            ' because ToString is called on them.
            Return entry.ContainsKey(key) AndAlso Not String.IsNullOrEmpty(entry(key).ToString())
        End Function

        ''' <summary>指定したフォントでの表示幅を取得します。</summary>
        ''' <param name="maxLength">文字数</param>
        ''' <param name="font">フォント</param>
        ''' <returns>表示幅</returns>
        Public Function GetDisplayWidth(ByVal maxLength As Integer, ByVal font As Font) As Integer
            ' Width is the character count times the rounded font size times
            ' ControlSizeCoefficient, converted to Integer on return. For example, 10 characters
            ' at size 11 give 10 * 11.25 * ControlSizeCoefficient.
            Return maxLength * getRealFontSize(font.Size) * ControlSizeCoefficient
        End Function

        Private Function getRealFontSize(ByVal size As Decimal) As Decimal
            ' Rounds the size to the nearest multiple of 0.75. For example, 11 / 0.75 = 14.67,
            ' plus 0.5 gives 15.17, Fix gives 15, and 15 * 0.75 = 11.25.
            Return Fix(size / 0.75D + 0.5D) * 0.75
        End Function

#End Region

        ''' <summary>文字列のカラー設定を Color に変換します。</summary>
        ''' <param name="entry">文字列のカラー設定</param>
        ''' <returns>Color な値</returns>
        Public Function ToColor(ByVal entry As String) As Color
            ' The entry must have at least one character. A value starting with "#" needs six hex
            ' digits after it, or Substring throws.
            If entry.Substring(0, 1).Equals("#") Then
                ' Reads "#RRGGBB" as three hex pairs and builds an opaque color. For example,
                ' "#FF8000" becomes 255, 128, 0.
                Return Color.FromArgb(Convert.ToInt32(entry.Substring(1, 2), 16), _
                                      Convert.ToInt32(entry.Substring(3, 2), 16), _
                                      Convert.ToInt32(entry.Substring(5, 2), 16))
            Else
                ' Anything without "#" is treated as a known color name, such as "Red" or
                ' "Control".
                Return Color.FromName(entry)
            End If
        End Function

        ''' <summary>フォント設定を Font に変換します。</summary>
        ''' <param name="entry">フォント設定</param>
        ''' <returns>Font な値</returns>
        Public Function ToFont(ByVal entry As Hashtable) As Font
            ' Starts from the default font, so any part the entry leaves out keeps the
            ' CONTROL_FONT value.
            Dim fname As String = CONTROL_FONT.Name
            Dim fsize As Single = CONTROL_FONT.Size
            Dim fstyle As FontStyle = CONTROL_FONT.Style
            Dim fset As Boolean = False

            If HasSetting(entry, "name") Then
                fname = CType(entry("name"), String)
                fset = True
            End If
            If HasSetting(entry, "size") Then
                ' The size value may be a number or a numeric string; CType converts either to
                ' Single.
                fsize = CType(entry("size"), Single)
                fset = True
            End If
            ' Styles are read only when the value is a list. A plain string such as "bold" is
            ' skipped, and font style then stays as CONTROL_FONT.Style.
            If HasSetting(entry, "style") AndAlso TypeOf (entry("style")) Is ArrayList Then
                For Each s As String In entry("style")
                    Select Case s
                        Case "normal"
                            ' FontStyle.Regular is zero, so "normal" adds no flag, and the result
                            ' is the union of the listed styles on top of the base style.
                            fstyle = fstyle Or FontStyle.Regular
                        Case "bold"
                            fstyle = fstyle Or FontStyle.Bold
                        Case "italic"
                            fstyle = fstyle Or FontStyle.Italic
                        Case "underline"
                            fstyle = fstyle Or FontStyle.Underline
                    End Select
                    ' Set for every list element, even unknown words, so a list with only unknown
                    ' words still yields a new Font with the base style.
                    fset = True
                Next
            End If

            If fset Then
                Return New Font(fname, fsize, fstyle)
            Else
                ' The shared instance itself is returned here, not a new Font.
                Return CONTROL_FONT
            End If
        End Function

        ''' <summary>定義されたスタイルをマージして返します。</summary>
        ''' <param name="key">スタイル区分</param>
        ''' <returns>スタイル定義</returns>
        Public Function GetEntry(ByVal ParamArray key() As Object) As Hashtable
            ' A new table is built on every call, so callers may change the result without
            ' touching Style.
            Dim ret As New Hashtable()
            If Not Style Is Nothing Then
                ' Each argument may hold several names separated by commas. Entries are merged
                ' left to right, so a later name overrides an earlier one for the same setting.
                ' For example, GetEntry("base, input", "error") applies base, then input, then
                ' error.
                For Each k As String In key
                    If Not String.IsNullOrEmpty(k) Then
                        For Each i As String In k.Split(","c)
                            If Not String.IsNullOrEmpty(i) Then
                                ' Names are trimmed after the empty check, so a name of only
                                ' spaces becomes "" and simply matches no entry.
                                Dim tkey As String = i.Trim()
                                ' Each entry in Style must be a Hashtable, because _merge takes
                                ' Hashtable and the Object value is converted implicitly.
                                If Style.ContainsKey(tkey) Then _merge(Style(tkey), ret)
                            End If
                        Next i
                    End If
                Next k
            End If
            Return ret
        End Function

        ''' <summary>2つの Hashtable をマージします。</summary>
        ''' <param name="src">マージ元</param>
        ''' <param name="dst">マージ先</param>
        Private Sub _merge(ByVal src As Hashtable, ByVal dst As Hashtable)
            For Each i As Object In src.Keys
                ' Empty values in src are skipped, so an entry cannot blank out a setting that an
                ' earlier entry already supplied.
                If HasSetting(src, i) Then
                    If dst.ContainsKey(i) Then
                        ' An existing key is overwritten, which gives later entries priority.
                        dst(i) = src(i)
                    Else
                        dst.Add(i, src(i))
                    End If
                End If
            Next i
        End Sub

#Region "Table関連スタイル取得メソッド"

        ''' <summary>テーブル定義情報を取得します。</summary>
        ''' <param name="key">スタイル区分</param>
        ''' <returns>テーブル定義情報</returns>
        Public Function GetTableSetting(ByVal key As String) As CSetting
            'style にキー情報がなければ Nothing を返す 
            If Style Is Nothing OrElse Not Style.ContainsKey(key) Then
                ' Nothing is returned when no style is loaded or when it lacks the key.
                Return Nothing
            End If

            ' Starts from a fresh CSetting, so any property the entry does not mention keeps
            ' CSetting's own initial value.
            Dim ts As New CSetting()
            Fill(ts, key)

            Return ts
        End Function

        ''' <summary>定義情報をテーブル定義情報に反映します。</summary>
        ''' <param name="s">テーブル定義情報</param>
        ''' <param name="key">スタイル区分</param>
        Public Sub Fill(ByVal s As CSetting, ByVal key As String)
            'style にキー情報がなければ処理終了
            If Style Is Nothing OrElse Not Style.ContainsKey(key) Then
                ' Leaves s untouched when no style is loaded or the key is absent. This is also
                ' why Fill can layer several entries onto one CSetting.
                Exit Sub
            End If

            ' The entry must be a Hashtable; the Object value is converted implicitly.
            Dim rec As Collections.Hashtable = Style(key)

            ' Every color below follows the same rule. A missing or empty key leaves the property
            ' as it is, "default" resets it to Color.Empty, and any other text is parsed by
            ' ToColor.
            If HasSetting(rec, "forecolor") Then
                If rec("forecolor") = "default" Then
                    s.ForeColor = Color.Empty
                Else
                    s.ForeColor = ToColor(rec("forecolor"))
                End If
            End If

            If HasSetting(rec, "backcolor") Then
                If rec("backcolor") = "default" Then
                    s.BackColor = Color.Empty
                Else
                    s.BackColor = ToColor(rec("backcolor"))
                End If
            End If

            If HasSetting(rec, "alterbackcolor") Then
                If rec("alterbackcolor") = "default" Then
                    s.AlterBackColor = Color.Empty
                Else
                    s.AlterBackColor = ToColor(rec("alterbackcolor"))
                End If
            End If

            If HasSetting(rec, "captionforecolor") Then
                If rec("captionforecolor") = "default" Then
                    s.CaptionForeColor = Color.Empty
                Else
                    s.CaptionForeColor = ToColor(rec("captionforecolor"))
                End If
            End If

            If HasSetting(rec, "captionbackcolor") Then
                If rec("captionbackcolor") = "default" Then
                    s.CaptionBackColor = Color.Empty
                Else
                    s.CaptionBackColor = ToColor(rec("captionbackcolor"))
                End If
            End If

            If HasSetting(rec, "focuscaptionforecolor") Then
                If rec("focuscaptionforecolor") = "default" Then
                    s.FocusCaptionForeColor = Color.Empty
                Else
                    s.FocusCaptionForeColor = ToColor(rec("focuscaptionforecolor"))
                End If
            End If

            If HasSetting(rec, "focuscaptionbackcolor") Then
                If rec("focuscaptionbackcolor") = "default" Then
                    s.FocusCaptionBackColor = Color.Empty
                Else
                    s.FocusCaptionBackColor = ToColor(rec("focuscaptionbackcolor"))
                End If
            End If

            If HasSetting(rec, "rangedforecolor") Then
                If rec("rangedforecolor") = "default" Then
                    s.RangedForeColor = Color.Empty
                Else
                    s.RangedForeColor = ToColor(rec("rangedforecolor"))
                End If
            End If

            If HasSetting(rec, "rangedbackcolor") Then
                If rec("rangedbackcolor") = "default" Then
                    s.RangedBackColor = Color.Empty
                Else
                    s.RangedBackColor = ToColor(rec("rangedbackcolor"))
                End If
            End If

            If HasSetting(rec, "draggingforecolor") Then
                If rec("draggingforecolor") = "default" Then
                    s.DraggingForeColor = Color.Empty
                Else
                    s.DraggingForeColor = ToColor(rec("draggingforecolor"))
                End If
            End If

            If HasSetting(rec, "draggingbackcolor") Then
                If rec("draggingbackcolor") = "default" Then
                    s.DraggingBackColor = Color.Empty
                Else
                    s.DraggingBackColor = ToColor(rec("draggingbackcolor"))
                End If
            End If

            If HasSetting(rec, "buttonbackcolor") Then
                If rec("buttonbackcolor") = "default" Then
                    s.ButtonBackColor = Color.Empty
                Else
                    s.ButtonBackColor = ToColor(rec("buttonbackcolor"))
                End If
            End If

            If HasSetting(rec, "focusforecolor") Then
                If rec("focusforecolor") = "default" Then
                    s.FocusForeColor = Color.Empty
                Else
                    s.FocusForeColor = ToColor(rec("focusforecolor"))
                End If
            End If

            If HasSetting(rec, "focusbackcolor") Then
                If rec("focusbackcolor") = "default" Then
                    s.FocusBackColor = Color.Empty
                Else
                    s.FocusBackColor = ToColor(rec("focusbackcolor"))
                End If
            End If

            If HasSetting(rec, "focusrecordforecolor") Then
                If rec("focusrecordforecolor") = "default" Then
                    s.FocusRecordForeColor = Color.Empty
                Else
                    s.FocusRecordForeColor = ToColor(rec("focusrecordforecolor"))
                End If
            End If

            If HasSetting(rec, "focusrecordbackcolor") Then
                If rec("focusrecordbackcolor") = "default" Then
                    s.FocusRecordBackColor = Color.Empty
                Else
                    s.FocusRecordBackColor = ToColor(rec("focusrecordbackcolor"))
                End If
            End If

            If HasSetting(rec, "focusrecordcaptionforecolor") Then
                If rec("focusrecordcaptionforecolor") = "default" Then
                    s.FocusRecordCaptionForeColor = Color.Empty
                Else
                    s.FocusRecordCaptionForeColor = ToColor(rec("focusrecordcaptionforecolor"))
                End If
            End If

            If HasSetting(rec, "focusrecordcaptionbackcolor") Then
                If rec("focusrecordcaptionbackcolor") = "default" Then
                    s.FocusRecordCaptionBackColor = Color.Empty
                Else
                    s.FocusRecordCaptionBackColor = ToColor(rec("focusrecordcaptionbackcolor"))
                End If
            End If

            If HasSetting(rec, "includefocusrecordcaptionforecolor") Then
                If rec("includefocusrecordcaptionforecolor") = "default" Then
                    s.IncludeFocusRecordCaptionForeColor = Color.Empty
                Else
                    s.IncludeFocusRecordCaptionForeColor = ToColor(rec("includefocusrecordcaptionforecolor"))
                End If
            End If

            If HasSetting(rec, "includefocusrecordcaptionbackcolor") Then
                If rec("includefocusrecordcaptionbackcolor") = "default" Then
                    s.IncludeFocusRecordCaptionBackColor = Color.Empty
                Else
                    s.IncludeFocusRecordCaptionBackColor = ToColor(rec("includefocusrecordcaptionbackcolor"))
                End If
            End If

            ' Alignment and bound keywords are matched exactly. An unrecognized word leaves the
            ' property unchanged rather than resetting it.
            If HasSetting(rec, "halign") Then
                Select Case rec("halign")
                    Case "left"
                        s.HorizontalAlignment = UTable.EHAlign.left
                    Case "right"
                        s.HorizontalAlignment = UTable.EHAlign.right
                    Case "middle"
                        s.HorizontalAlignment = UTable.EHAlign.middle
                    Case "default"
                        s.HorizontalAlignment = UTable.EHAlign.default_
                End Select
            End If

            If HasSetting(rec, "valign") Then
                Select Case rec("valign")
                    Case "top"
                        s.VerticalAlignment = EVAlign.top
                    Case "bottom"
                        s.VerticalAlignment = EVAlign.bottom
                    Case "middle"
                        s.VerticalAlignment = EVAlign.middle
                    Case "default"
                        s.VerticalAlignment = EVAlign.default_
                End Select
            End If

            If HasSetting(rec, "leftbound") Then
                Select Case rec("leftbound")
                    Case "bound"
                        s.LeftBound = EBound.bound
                    Case "not_bound"
                        s.LeftBound = EBound.not_bound
                    Case "default"
                        s.LeftBound = EBound.default_
                End Select
            End If

            If HasSetting(rec, "topbound") Then
                Select Case rec("topbound")
                    Case "bound"
                        s.TopBound = EBound.bound
                    Case "not_bound"
                        s.TopBound = EBound.not_bound
                    Case "default"
                        s.TopBound = EBound.default_
                End Select
            End If

            ' Unlike the colors, fonts are checked with ContainsKey, so the value must be either
            ' the string "default", which clears the font to Nothing, or a nested Hashtable for
            ' ToFont. Any other string fails the cast to Hashtable.
            If rec.ContainsKey("font") Then
                If TypeOf (rec("font")) Is String AndAlso rec("font") = "default" Then
                    s.Font = Nothing
                Else
                    s.Font = ToFont(CType(rec("font"), Hashtable))
                End If
            End If
            If rec.ContainsKey("captionfont") Then
                If TypeOf (rec("captionfont")) Is String AndAlso rec("captionfont") = "default" Then
                    s.CaptionFont = Nothing
                Else
                    s.CaptionFont = ToFont(CType(rec("captionfont"), Hashtable))
                End If
            End If
            If rec.ContainsKey("captionstyle") Then
                ' Here too the key only has to exist. An empty string matches no case and leaves
                ' CaptionStyle unchanged.
                Select Case rec("captionstyle")
                    Case "metallic"
                        s.CaptionStyle = ECaptionStyle.metallic
                    Case "gradient"
                        s.CaptionStyle = ECaptionStyle.Gradient
                    Case "flat"
                        s.CaptionStyle = ECaptionStyle.flat
                    Case "default"
                        s.CaptionStyle = ECaptionStyle.default_
                End Select
            End If
            If rec.ContainsKey("stayvertical") Then
                ' Only the words "stay", "not_stay" and "default" change the value; anything else
                ' is ignored.
                Select Case rec("stayvertical")
                    Case "stay"
                        s.StayVertical = EStay.stay
                    Case "not_stay"
                        s.StayVertical = EStay.not_stay
                    Case "default"
                        s.StayVertical = EStay.default_
                End Select
            End If
            If rec.ContainsKey("stayhorizontal") Then
                ' Uses the same keyword mapping as stayvertical; Exit Select just ends the matched
                ' case.
                Select Case rec("stayhorizontal")
                    Case "stay"
                        s.StayHorizontal = EStay.stay
                        Exit Select
                    Case "not_stay"
                        s.StayHorizontal = EStay.not_stay
                        Exit Select
                    Case "default"
                        s.StayHorizontal = EStay.default_
                        Exit Select
                End Select
            End If
        End Sub


        ''' <summary>スタイル情報を返します。</summary>
        ''' <param name="key">スタイル区分</param>
        ''' <returns>スタイル情報</returns>
        Public Function GetTableBorderSetting(ByVal key As String) As CBorderSetting
            'style にキー情報がなければ Nothing を返す 
            If Style Is Nothing OrElse Not Style.ContainsKey(key) Then
                ' Same rule as GetTableSetting: Nothing is returned when no style is loaded or the
                ' key is absent.
                Return Nothing
            End If

            ' A new CBorderSetting is built on each call and filled only from this one entry,
            ' unlike Fill, which writes onto an object the caller passes in.
            Dim bs As New CBorderSetting()
            Dim rec As Collections.Hashtable = Style(key)
            If HasSetting(rec, "bordercolor") Then
                ' No "default" keyword is recognized for border colors, so the value goes straight
                ' to ToColor.
                bs.BorderColor = ToColor(rec("bordercolor"))
            End If
            If HasSetting(rec, "borderstyle") Then
                ' The same six keywords are accepted for the table, caption and record borders. An
                ' unknown word leaves that style at CBorderSetting's initial value.
                Select Case rec("borderstyle")
                    Case "solid"
                        bs.BorderStyle = EBorderStyle.solid
                    Case "dot"
                        bs.BorderStyle = EBorderStyle.dot
                    Case "dash"
                        bs.BorderStyle = EBorderStyle.dash
                    Case "dashdot"
                        bs.BorderStyle = EBorderStyle.dashdot
                    Case "dashdotdot"
                        bs.BorderStyle = EBorderStyle.dashdotdot
                    Case "bold"
                        bs.BorderStyle = EBorderStyle.bold
                End Select
            End If

            If HasSetting(rec, "captionbordercolor") Then
                ' Caption border settings are read independently of the table border, so either
                ' one may be set alone.
                bs.CaptionBorderColor = ToColor(rec("captionbordercolor"))
            End If
            If HasSetting(rec, "captionborderstyle") Then
                Select Case rec("captionborderstyle")
                    Case "solid"
                        bs.CaptionBorderStyle = EBorderStyle.solid
                    Case "dot"
                        bs.CaptionBorderStyle = EBorderStyle.dot
                    Case "dash"
                        bs.CaptionBorderStyle = EBorderStyle.dash
                    Case "dashdot"
                        bs.CaptionBorderStyle = EBorderStyle.dashdot
                    Case "dashdotdot"
                        bs.CaptionBorderStyle = EBorderStyle.dashdotdot
                    Case "bold"
                        bs.CaptionBorderStyle = EBorderStyle.bold
                End Select
            End If

            If HasSetting(rec, "recordbordercolor") Then
                ' Record borders use the same color and style parsing as the two border groups
                ' above.
                bs.RecordBorderColor = ToColor(rec("recordbordercolor"))
            End If
            If HasSetting(rec, "recordborderstyle") Then
                Select Case rec("recordborderstyle")
                    Case "solid"
                        bs.RecordBorderStyle = EBorderStyle.solid
                    Case "dot"
                        bs.RecordBorderStyle = EBorderStyle.dot
                    Case "dash"
                        bs.RecordBorderStyle = EBorderStyle.dash
                    Case "dashdot"
                        bs.RecordBorderStyle = EBorderStyle.dashdot
                    Case "dashdotdot"
                        bs.RecordBorderStyle = EBorderStyle.dashdotdot
                    Case "bold"
                        bs.RecordBorderStyle = EBorderStyle.bold
                End Select
            End If

            ' Properties whose keys are missing or empty keep CBorderSetting's initial values.
            Return bs
        End Function

#End Region

    End Module
End Namespace
