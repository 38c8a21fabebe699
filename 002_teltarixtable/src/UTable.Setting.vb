Partial Public Class UTable
    Inherits Control

    ''' <summary>
    ''' One layer of display and behaviour settings. A member left at its unset value (Color.Empty,
    ''' NONE, Nothing) lets the next layer decide; see CDynamicSetting.
    ''' </summary>
    Public Class CSetting
        ''' <summary>
        ''' Color.Empty is the only unset marker, because color_aux compares each layer's colour
        ''' against it; Color.Transparent is a different value, so a Transparent set on any layer
        ''' ends the lookup there.
        ''' </summary>
        Public ForeColor As Color = Color.Empty
        Public BackColor As Color = Color.Empty
        Public AlterBackColor As Color = Color.Empty
        Public CaptionForeColor As Color = Color.Empty
        Public CaptionBackColor As Color = Color.Empty
        Public FocusForeColor As Color = Color.Empty
        Public FocusBackColor As Color = Color.Empty
        Public FocusRecordForeColor As Color = Color.Empty
        Public FocusRecordBackColor As Color = Color.Empty
        Public FocusCaptionForeColor As Color = Color.Empty
        Public FocusCaptionBackColor As Color = Color.Empty
        Public FocusRecordCaptionForeColor As Color = Color.Empty
        Public FocusRecordCaptionBackColor As Color = Color.Empty
        Public IncludeFocusRecordCaptionForeColor As Color = Color.Empty
        Public IncludeFocusRecordCaptionBackColor As Color = Color.Empty
        Public RangedForeColor As Color = Color.Empty
        Public RangedBackColor As Color = Color.Empty
        Public DraggingForeColor As Color = Color.Empty
        Public DraggingBackColor As Color = Color.Empty
        Public ButtonBackColor As Color = Color.Empty
        ''' <summary>
        ''' Nothing leaves the font to a lower layer; Font() and CaptionFont() skip every layer
        ''' whose font is Nothing.
        ''' </summary>
        Public Font As Font = Nothing
        Public CaptionFont As Font = Nothing
        ''' <summary>
        ''' Each NONE value marks the member as unset in this layer, in the same way as Color.Empty
        ''' does for the colours.
        ''' </summary>
        Public HorizontalAlignment As EHAlign = EHAlign.NONE
        Public VerticalAlignment As EVAlign = EVAlign.NONE
        Public LeftBound As EBound = EBound.NONE
        Public TopBound As EBound = EBound.NONE
        Public Editable As EAllow = EAllow.NONE
        Public TabStop As ETabStop = ETabStop.NONE
        Public TextWrap As ETextWrap = ETextWrap.NONE
        Public StayVertical As EStay = EStay.NONE
        Public StayHorizontal As EStay = EStay.NONE
        Public CaptionStyle As ECaptionStyle = ECaptionStyle.NONE
        Public Cursor As Cursor = Nothing
        ''' <summary>
        ''' Zero is the empty flag combination, so unlike the other members this one has no value
        ''' that tells unset apart from a real choice.
        ''' </summary>
        Public StringFormatFlags As StringFormatFlags = 0
    End Class

    ''' <summary>
    ''' Border colours and styles of a record, content or record provider. Unset is Color.Empty and
    ''' EBorderStyle.NONE.
    ''' </summary>
    Public Class CBorderSetting
        Public BorderColor As Color = Color.Empty
        Public BorderStyle As EBorderStyle = EBorderStyle.NONE
        Public CaptionBorderColor As Color = Color.Empty
        Public CaptionBorderStyle As EBorderStyle = EBorderStyle.NONE
        Public RecordBorderColor As Color = Color.Empty
        Public RecordBorderStyle As EBorderStyle = EBorderStyle.NONE
    End Class

    ''' <summary>
    ''' The table-wide setting and the last layer of every lookup, so each member holds a real value.
    ''' Color.Transparent means "not used" to the field providers (for example no alternating
    ''' colour).
    ''' </summary>
    Public Class CGlobalSetting
        Inherits CSetting

        ''' <summary>
        ''' Each member takes its numeric value from EAllow, so a conversion by integer between
        ''' ESortable and EAllow keeps the meaning.
        ''' </summary>
        Public Enum ESortable
            [DEFAULT] = EAllow.DEFAULT
            ALLOW = EAllow.ALLOW
            DENY = EAllow.DENY
        End Enum

        ''' <summary>
        ''' CGlobalSetting inherits CSetting, not CBorderSetting, so these border members are its
        ''' own fields with the same names and hold the table-wide defaults.
        ''' </summary>
        Public BorderColor As Color = Color.Gray
        Public BorderStyle As EBorderStyle = EBorderStyle.DOT
        Public CaptionBorderColor As Color = Color.Gray
        Public CaptionBorderStyle As EBorderStyle = EBorderStyle.SOLID
        Public RecordBorderColor As Color = Color.Gray
        Public RecordBorderStyle As EBorderStyle = EBorderStyle.SOLID
        Public FixedColBorderColor As Color = Color.DimGray
        Public FixedColBorderStyle As EBorderStyle = EBorderStyle.SOLID

        Public ContentBackColor As Color = Color.DimGray
        Public HeaderContentBackColor As Color = Color.DarkGray
        Public FooterContentBackColor As Color = Color.DarkGray

        Public AlterConsistent As Boolean = False
        Public AutoScrollOnSorted As Boolean = True
        Public FocusColorAlways As Boolean = False
        Public RangeToggleValue As Boolean = True
        Public UserRangeSelectable As Boolean = True
        Public EnterContent As CContent = Nothing
        ''' <summary>
        ''' wheelScroll moves by SmallChange times this count, and showScrollBar sets SmallChange to
        ''' DefaultGridSize.Row, so with a row of 20 one wheel event moves 60.
        ''' </summary>
        Public MouseWheelScrollRows As Integer = 3
        ''' <summary>
        ''' getLastRowSize_aux descends into a last record's child only while this value exceeds the
        ''' current level, so with 0 and a start level of 0 it stops at the top-level last record.
        ''' </summary>
        Public VScrollToEdgeLevel As Integer = 0
        ''' <summary>
        ''' With RECORD, ScrollTo replaces the field rectangle's Y and Height with those of its
        ''' record, so vertical scrolling brings the whole record into view.
        ''' </summary>
        Public ScrollUnit As EScrollUnit = EScrollUnit.FIELD
        Public UserColAdjustable As EAllow = EAllow.ALLOW
        Public UserColResizable As EAllow = EAllow.ALLOW
        Public UserSortable As EAllow = EAllow.ALLOW

        ''' <summary>
        ''' The inherited members keep the Empty and NONE values from CSetting's initializers until
        ''' this constructor gives each of them a real value.
        ''' </summary>
        Public Sub New()
            ForeColor = Color.Black
            BackColor = Color.White
            AlterBackColor = Color.Beige
            CaptionForeColor = Color.Black
            CaptionBackColor = Color.Silver
            ' Transparent fore colours here keep the colour in use wherever no earlier layer sets
            ' one, since GlobalSetting answers every lookup that falls through.
            FocusForeColor = Color.Transparent
            FocusBackColor = Color.LightCyan
            FocusRecordForeColor = Color.Transparent
            FocusRecordBackColor = Color.PeachPuff
            FocusCaptionForeColor = Color.Transparent
            FocusCaptionBackColor = Color.CornflowerBlue
            FocusRecordCaptionForeColor = Color.Transparent
            FocusRecordCaptionBackColor = Color.CornflowerBlue
            IncludeFocusRecordCaptionForeColor = Color.Transparent
            IncludeFocusRecordCaptionBackColor = Color.Transparent
            RangedForeColor = Color.Transparent
            RangedBackColor = Color.LightGreen
            DraggingForeColor = Color.Transparent
            DraggingBackColor = Color.LightGreen
            ButtonBackColor = Color.LightGray
            ' Font() also falls back on Control.DefaultFont, so clearing this later still yields a
            ' font.
            Font = Control.DefaultFont
            HorizontalAlignment = EHAlign.LEFT
            VerticalAlignment = EVAlign.MIDDLE
            LeftBound = EBound.NOT_BOUND
            TopBound = EBound.NOT_BOUND
            Editable = EAllow.ALLOW
            TabStop = ETabStop.STOP
            TextWrap = ETextWrap.NOWRAP
            StayVertical = EStay.NOT_STAY
            StayHorizontal = EStay.NOT_STAY
            CaptionStyle = ECaptionStyle.METALLIC
            ' CaptionFont is left Nothing here, so when no layer sets one CaptionFont() ends at
            ' Font().
            Cursor = Cursors.Default
        End Sub
    End Class

    Partial Public Class CDynamicSetting

        ''' <summary>
        ''' The layers in order of priority: the setting handed out by the SetupSetting event, the
        ''' field, its description (Setting2 before Setting), then for the record and each parent
        ''' record the record, its content and its record provider. GlobalSetting comes last.
        ''' </summary>
        Public Sub New(ByVal field As CField)
            ' The list is filled once here, so a layer whose HasSetting turns true after
            ' construction is not consulted by this instance.
            Me.Settings = New List(Of CSetting)()
            Me.GlobalSetting = field.Table.Setting
            Dim h As CSetting = Nothing
            ' h is added only when it is no longer Nothing after the event, and then it comes
            ' ahead of every other layer.
            field.Table.raiseSetupSetting(field, h)
            If h IsNot Nothing Then Me.Settings.Add(h)
            If field.HasSetting Then Me.Settings.Add(field.Setting)
            If field.Desc IsNot Nothing Then
                If field.Desc.HasSetting2 Then Me.Settings.Add(field.Desc.Setting2)
                If field.Desc.HasSetting Then Me.Settings.Add(field.Desc.Setting)
            End If
            ' The loop climbs through Content.ParentRecord and ends at a content with no parent
            ' record; for a field in a child record, the child's record, content and provider come
            ' before those of its parent.
            Dim r As CRecord = field.Record
            Do While r IsNot Nothing
                If r.HasSetting Then Me.Settings.Add(r.Setting)
                If r.Content.HasSetting Then Me.Settings.Add(r.Content.Setting)
                If r.Provider IsNot Nothing AndAlso r.Provider.HasSetting Then Me.Settings.Add(r.Provider.Setting)
                r = r.Content.ParentRecord
            Loop
        End Sub

        ''' <summary>
        ''' Returns the first colour other than Color.Empty in priority order; if a field leaves
        ''' BackColor empty and its record's content sets Yellow, the result is Yellow.
        ''' GlobalSetting's value is returned as it stands.
        ''' </summary>
        Private Function color_aux(ByVal getter As Func(Of CSetting, Color)) As Color
            For Each s As CSetting In Me.Settings
                If getter(s) <> Color.Empty Then Return getter(s)
            Next
            Return getter(GlobalSetting)
        End Function

        Public Function ForeColor() As Color
            Return color_aux(Function(s) s.ForeColor)
        End Function
        Public Function BackColor() As Color
            Return color_aux(Function(s) s.BackColor)
        End Function
        Public Function AlterBackColor() As Color
            Return color_aux(Function(s) s.AlterBackColor)
        End Function
        Public Function CaptionForeColor() As Color
            Return color_aux(Function(s) s.CaptionForeColor)
        End Function
        Public Function CaptionBackColor() As Color
            Return color_aux(Function(s) s.CaptionBackColor)
        End Function
        Public Function FocusForeColor() As Color
            Return color_aux(Function(s) s.FocusForeColor)
        End Function
        Public Function FocusBackColor() As Color
            Return color_aux(Function(s) s.FocusBackColor)
        End Function
        Public Function FocusRecordForeColor() As Color
            Return color_aux(Function(s) s.FocusRecordForeColor)
        End Function
        Public Function FocusRecordBackColor() As Color
            Return color_aux(Function(s) s.FocusRecordBackColor)
        End Function

        ''' <summary>
        ''' The same search as color_aux with Nothing as the unset value, ending at
        ''' Control.DefaultFont.
        ''' </summary>
        Public Function Font() As Font
            For Each s As CSetting In Me.Settings
                If s.Font IsNot Nothing Then Return s.Font
            Next
            If GlobalSetting.Font IsNot Nothing Then Return GlobalSetting.Font
            Return Control.DefaultFont
        End Function
        ''' <summary>
        ''' Falls back on Font when no layer sets a caption font.
        ''' </summary>
        Public Function CaptionFont() As Font
            ' A CaptionFont on any layer, even a low one, wins over a Font on a higher layer; if a
            ' record sets only Font and nothing sets CaptionFont, captions use that record's Font
            ' through Font().
            For Each s As CSetting In Me.Settings
                If s.CaptionFont IsNot Nothing Then Return s.CaptionFont
            Next
            If GlobalSetting.CaptionFont IsNot Nothing Then Return GlobalSetting.CaptionFont
            Return Me.Font()
        End Function
    End Class

End Class
