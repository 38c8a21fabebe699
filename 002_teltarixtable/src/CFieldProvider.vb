' Supplies the default behaviour and drawing for a table field: it creates fields, reports flags
' such as focusability, undo and IME mode, and paints a field's background and value. Render works
' in two passes, background then foreground. Each pass draws the provider's own layer, then the
' field's Decorator, then the table's focus decorator, with colours chosen by the shared BackColor
' and ForeColor priority rules. Shared helpers draw captions, buttons, check boxes and expand
' boxes, and build the border masks that SetBorder hands to a CBorder. SetToggle turns a field
' into an on/off switch by hooking shared mouse and key handlers that change the value through
' ToggleValue.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports teltarix.table.UTable

''' <summary>
''' F[h񋟃NX
''' </summary>
Public Class CFieldProvider
    Implements IFieldProvider


    ' ### ÉÃo[ ###
    ''' <summary>
    ''' LȡƍۗpAitBhÑL
    ''' </summary>
    ''' <remarks></remarks>
    Private _Caption As String

    ''' <summary>
    ''' Tab position reported through TabOrder; starts at 0, and this class only stores and returns
    ''' it.
    ''' </summary>
    Private _TabOrder As Integer = 0

    ''' <summary>
    ''' ACRbNX}[L
    ''' </summary>
    ''' <remarks></remarks>
    Public BorderLine% = EBorder.LEFT Or EBorder.TOP Or EBorder.BOTTOM Or EBorder.RIGHT

    ''' <summary>
    ''' g OɗLȗLbHonh邩Ah邩soB
    ''' </summary>
    ''' <remarks></remarks>
    Public Toggle As Boolean = False


    ''' <summary>
    ''' Lazily built 13x13 check box images shared by every instance; both are created together on
    ''' the first RenderCheckBox call and reused afterwards.
    ''' </summary>
    Private Shared _checkedImage As Bitmap = Nothing
    Private Shared _uncheckedImage As Bitmap = Nothing

    ' ### RXgN^ ###
    Public Sub New()
        ' Chains to the caption constructor, so a provider made this way starts with a Nothing
        ' caption.
        Me.New(Nothing)
    End Sub

    ''' <summary>
    ''' }ocaptioñCX^X
    ''' </summary>
    ''' <param name="caption"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal caption As String)
        Me.Caption = caption
    End Sub

    ' ### vpeB([_) ###
    ''' <summary>
    ''' LȡƍۗpAitBhÑL
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Caption() As String Implements IFieldProvider.Caption
        Get
            Return _Caption
        End Get
        Set(ByVal Value As String)
            _Caption = Value
        End Set
    End Property

    ''' <summary>
    ''' 񏇒
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property TabOrder() As Integer Implements IFieldProvider.TabOrder
        Get
            Return _TabOrder
        End Get
        Set(ByVal Value As Integer)
            _TabOrder = Value
        End Set
    End Property

    ' ### pubN\bh([ ###
    ''' <summary>
    ''' Ήl͈͂ݒ肷ꍇ́AenLϊKvȏꍇɃI[o[Ch鎖B
    ''' </summary>
    ''' <remarks></remarks>
    Public Overridable Function CreateField() As CField Implements IFieldProvider.CreateField
        ' Returns a new plain CField; this base provider adds nothing to it.
        Return New CField
    End Function

    ''' <summary>
    ''' Gf[^ݒ(CreateFielďɋN)
    ''' </summary>
    ''' <param name="field"></param>
    ''' <remarks></remarks>
    Public Overridable Sub FieldInitialize(ByVal field As CField) Implements IFieldProvider.FieldInitialize
    End Sub

    ''' <summary>
    ''' No editor by default; renderForeground draws the value text only while field.Editor is
    ''' Nothing.
    ''' </summary>
    Public Overridable Function CreateEditor() As IEditor Implements IFieldProvider.CreateEditor
        Return Nothing
    End Function

    ''' <summary>
    ''' Gf[^ݒ(CreateEditořɋN)
    ''' </summary>
    ''' <param name="field"></param>
    ''' <remarks></remarks>
    Public Overridable Sub EditorInitialize(ByVal field As CField, ByVal editor As IEditor) Implements IFieldProvider.EditorInitialize
    End Sub

    ''' <summary>
    ''' No provider-specific CSetting by default.
    ''' </summary>
    Public Overridable Function [Setting]() As CSetting Implements IFieldProvider.Setting
        Return Nothing
    End Function

    ''' <summary>
    ''' oEŹߎł邩Ah邩
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function Focusable() As Boolean Implements IFieldProvider.Focusable
        Return True
    End Function

    Public Overridable Function UndoEnabled() As Boolean Implements IFieldProvider.UndoEnabled
        Return True
    End Function

    ''' <summary>
    ''' Default IME mode is Disable; subclasses can return another mode.
    ''' </summary>
    Public Overridable Function ImeMode() As System.Windows.Forms.ImeMode Implements IFieldProvider.ImeMode
        Return System.Windows.Forms.ImeMode.Disable
    End Function

    Public Overridable Function Draggable() As Boolean Implements IFieldProvider.Draggable
        Return False
    End Function

    ''' <summary>
    ''' ʁA͂enm܂鎞🳂K܂B
    ''' </summary>
    ''' <param name="editor">/nL͂enĂ邩no͂Ƃ(͂̎K͂Ɉˑꍇ肢)</param>
    ''' <remarks></remarks>
    Public Overridable Function ValueRegularize(ByVal value As Object, ByVal editor As IEditor) As Object Implements IFieldProvider.ValueRegularize
        ' Identity by default: the value comes back unchanged and editor is ignored.
        Return value
    End Function

    ' ### pubN\bh([NG[W) ###
    ''' <summary>
    ''' ʕ`悷B
    ''' </summary>
    ''' <param name="g"></param>
    ''' <param name="field"></param>
    ''' <remarks></remarks>
    Public Overridable Sub Render(ByVal g As System.Drawing.Graphics, ByVal field As CField, ByVal rect As System.Drawing.Rectangle, ByVal alter As Boolean) Implements IFieldProvider.Render
        ' Each pass has three layers: the provider's own drawing, the field's Decorator, then the
        ' table's FocusFieldDecorator. The last layer runs only while both the table and this
        ' field have focus. Later layers paint over earlier ones, so the decorators' foreground
        ' ends up on top of the value text.
        Dim s As CDynamicSetting = field.DynamicSetting

        ' wiNO
        renderBackground(g, field, s, rect, alter)
        If field.Decorator IsNot Nothing Then field.Decorator.RenderBackground(g, field, rect)
        If field.Table.Focused AndAlso field.Focused AndAlso field.Table.FocusFieldDecorator IsNot Nothing Then
            field.Table.FocusFieldDecorator.RenderBackground(g, field, rect)
        End If

        ' ʑO\
        renderForeground(g, field, s, rect, alter)
        If field.Decorator IsNot Nothing Then field.Decorator.RenderForeground(g, field, rect)
        If field.Table.Focused AndAlso field.Focused AndAlso field.Table.FocusFieldDecorator IsNot Nothing Then
            field.Table.FocusFieldDecorator.RenderForeground(g, field, rect)
        End If
    End Sub

    ''' <summary>
    ''' Fills the whole cell with the colour chosen by BackColor, so the focus, range, focus-record
    ''' and alternate-row rules all apply here.
    ''' </summary>
    Protected Overridable Sub renderBackground(ByVal g As System.Drawing.Graphics, ByVal field As CField, ByVal s As CDynamicSetting, ByVal rect As Rectangle, ByVal alter As Boolean)
        RenderBackgroudRect(g, rect, BackColor(field, s, alter))
    End Sub

    Protected Overridable Sub renderForeground(ByVal g As System.Drawing.Graphics, ByVal field As CField, ByVal s As CDynamicSetting, ByVal rect As Rectangle, ByVal alter As Boolean)
        ' The value text is drawn only while no editor is attached, so the text and an open editor
        ' are never both painted in the cell.
        If field.Editor Is Nothing Then
            ' The text rectangle comes from CreateValueRect, clipped to the top-level content's
            ' rendering rectangle where the setting says to stay. The format comes from
            ' GetBoundedStringFormat, which may switch alignment to Near when the text does not
            ' fit.
            RenderValue(g, CreateValueRect(rect, s, field.TopLevelContent.RenderingRect), _
                formatValue(field.Value), ForeColor(field, s, alter), s.Font, GetBoundedStringFormat(g, field, s, rect))
        End If
    End Sub

    ''' <summary>
    ''' Measures the formatted value in the setting's font and format. Without colFix the layout
    ''' width is 100000, effectively unlimited, so the result is the text's natural width. With
    ''' colFix the width is held at the field's current rectangle width, and wrapped text shows up
    ''' as extra height.
    ''' </summary>
    Public Overridable Function GetAdjustSize(ByVal g As Graphics, ByVal field As CField, ByVal colFix As Boolean) As Size Implements IFieldProvider.GetAdjustSize
        Dim s As CDynamicSetting = field.DynamicSetting
        Dim w As Integer = 100000
        If colFix Then w = field.GetRectangle.Width
        Return g.MeasureString(formatValue(field.Value), s.Font, w, s.GetStringFormat).ToSize
    End Function

    ''' <summary>
    ''' Nothing yields Nothing rather than an empty string, which RenderValue treats as nothing to
    ''' draw; any other value uses ToString.
    ''' </summary>
    Protected Overridable Function formatValue(ByVal v As Object) As String
        If v IsNot Nothing Then
            Return v.ToString
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Starts from the setting's string format. For each axis whose bound is BOUND, it switches
    ''' that axis to Near alignment when the measured text is larger than rect. Example: centred
    ''' text measuring 150 wide in an 80-wide cell with LeftBound = BOUND becomes left aligned, so
    ''' its start stays inside the cell.
    ''' </summary>
    Public Function GetBoundedStringFormat(ByVal g As Graphics, ByVal f As CField, ByVal s As CDynamicSetting, ByVal rect As Rectangle) As StringFormat
        Dim format As StringFormat = s.GetStringFormat
        Dim sz As Size

        ' Measured only when some axis is bounded; otherwise sz stays 0 x 0 and neither test below
        ' can change the format.
        If s.LeftBound = EBound.BOUND Or s.TopBound = EBound.BOUND Then
            sz = g.MeasureString(formatValue(f.Value), s.Font, rect.Width, s.GetStringFormat).ToSize
        End If

        ' Vrvȏꍇ͗ɍڂB
        If s.LeftBound = EBound.BOUND AndAlso sz.Width > rect.Width Then format.Alignment = StringAlignment.Near
        If s.TopBound = EBound.BOUND AndAlso sz.Height > rect.Height Then format.LineAlignment = StringAlignment.Near

        Return format
    End Function

#Region "UTILS"
    ''' <summary>
    ''' Returns the first applicable colour in priority order: focused field, field inside the
    ''' selection range, field in the focused record, alternate row, then the plain background. The
    ''' first three apply only while the table has focus, an editor is open, or FocusColorAlways is
    ''' set. A colour equal to Color.Transparent counts as not configured, and the next rule is
    ''' tried.
    ''' </summary>
    Public Shared Function BackColor(ByVal field As CField, ByVal setting As CDynamicSetting, ByVal alter As Boolean) As Color
        ' NXers
        If field Is field.Table.FocusField AndAlso Not setting.FocusBackColor.Equals(Color.Transparent) AndAlso _
           (field.Table.Focused Or field.Table.Editor IsNot Nothing Or field.Table.Setting.FocusColorAlways) Then Return setting.FocusBackColor

        ' The range colour is skipped when the table has no SelectRange.
        If field.Table.SelectRange IsNot Nothing AndAlso field.Table.SelectRange.IsInclude(field) AndAlso Not setting.RangedBackColor.Equals(Color.Transparent) AndAlso _
           (field.Table.Focused Or field.Table.Editor IsNot Nothing Or field.Table.Setting.FocusColorAlways) Then Return setting.RangedBackColor

        If field.Record Is field.Table.FocusRecord AndAlso Not setting.FocusRecordBackColor.Equals(Color.Transparent) AndAlso _
           (field.Table.Focused Or field.Table.Editor IsNot Nothing Or field.Table.Setting.FocusColorAlways) Then Return setting.FocusRecordBackColor

        ' The alternate-row colour has no focus condition; alter is decided by the caller.
        If alter AndAlso Not setting.AlterBackColor.Equals(Color.Transparent) Then Return setting.AlterBackColor

        Return setting.BackColor
    End Function

    ''' <summary>
    ''' Same priority and focus conditions as BackColor, using the foreground colours. There is no
    ''' alternate-row colour here, so an alternate row falls back to setting.ForeColor.
    ''' </summary>
    Public Shared Function ForeColor(ByVal field As CField, ByVal setting As CDynamicSetting, ByVal alter As Boolean) As Color
        ' NXers
        If field Is field.Table().FocusField AndAlso Not setting.FocusForeColor.Equals(Color.Transparent) AndAlso _
           (field.Table.Focused Or field.Table.Editor IsNot Nothing Or field.Table.Setting.FocusColorAlways) Then Return setting.FocusForeColor

        If field.Table.SelectRange IsNot Nothing AndAlso field.Table.SelectRange.IsInclude(field) AndAlso Not setting.RangedForeColor.Equals(Color.Transparent) AndAlso _
           (field.Table.Focused Or field.Table.Editor IsNot Nothing Or field.Table.Setting.FocusColorAlways) Then Return setting.RangedForeColor

        If field.Record Is field.Table.FocusRecord AndAlso Not setting.FocusRecordForeColor.Equals(Color.Transparent) AndAlso _
           (field.Table.Focused Or field.Table.Editor IsNot Nothing Or field.Table.Setting.FocusColorAlways) Then Return setting.FocusRecordForeColor

        Return setting.ForeColor
    End Function

    ''' <summary>
    ''' Caption colour priority: the dragging colour while drag is True, then the focus caption
    ''' colour, then the focused record's caption colour, then the colour for fields inside the
    ''' focused record's enclosing record, then CaptionBackColor. Transparent again means not
    ''' configured.
    ''' </summary>
    Public Shared Function CaptionBackColor(ByVal field As CField, ByVal setting As CDynamicSetting, ByVal drag As Boolean) As Color
        If drag AndAlso Not setting.DraggingBackColor.Equals(Color.Transparent) Then Return setting.DraggingBackColor


        'XerIF
        If field.Table.FocusField IsNot Nothing AndAlso field.Table.FocusField.Desc.Layout IsNot Nothing AndAlso (field.Table.Focused Or field.Table.Editor IsNot Nothing Or field.Table.Setting.FocusColorAlways) AndAlso _
           field.Content.TopLevelContent Is field.Table.HeaderContent AndAlso Not setting.FocusCaptionBackColor.Equals(Color.Transparent) Then
            ' The focus caption is the header field on the same content level as the focused field
            ' that this record places at the focused field's layout point.
            If field.Content.Level.Equals(field.Table.FocusField.Content.Level) AndAlso field Is field.Record.FindField(field.Table.FocusField.Desc.Layout.Point) Then
                Return setting.FocusCaptionBackColor
            End If
        End If

        ' Applies when this caption's own record is the focus record.
        If Not setting.FocusRecordCaptionBackColor.Equals(Color.Transparent) AndAlso field.Record Is field.Table.FocusRecord AndAlso _
           (field.Table.Focused Or field.Table.Editor IsNot Nothing Or field.Table.Setting.FocusColorAlways) Then
            Return setting.FocusRecordCaptionBackColor
        ElseIf Not setting.IncludeFocusRecordCaptionBackColor.Equals(Color.Transparent) AndAlso field.Table.FocusField IsNot Nothing AndAlso _
               _GetIncludeFocusRecord(field.Table.FocusRecord).IsChild(field) AndAlso (field.Table.Focused Or field.Table.Editor IsNot Nothing Or field.Table.Setting.FocusColorAlways) Then
            ' Reached when the field is a child of the record returned by _GetIncludeFocusRecord,
            ' which climbs from the focus record to its nearest limiting ancestor.
            Return setting.IncludeFocusRecordCaptionBackColor

        Else

            Return setting.CaptionBackColor
        End If
    End Function

    ''' <summary>
    ''' Foreground counterpart of CaptionBackColor, with the same order of rules.
    ''' </summary>
    Public Shared Function CaptionForeColor(ByVal field As CField, ByVal setting As CDynamicSetting, ByVal drag As Boolean) As Color
        If drag AndAlso Not setting.DraggingForeColor.Equals(Color.Transparent) Then Return setting.DraggingForeColor

        'XerIF
        If field.Table.FocusField IsNot Nothing AndAlso field.Table.FocusField.Desc.Layout IsNot Nothing AndAlso (field.Table.Focused Or field.Table.Editor IsNot Nothing Or field.Table.Setting.FocusColorAlways) AndAlso _
           field.Content.TopLevelContent Is field.Table.HeaderContent AndAlso Not setting.FocusCaptionForeColor.Equals(Color.Transparent) Then
            If field.Content.Level.Equals(field.Table.FocusField.Content.Level) AndAlso field Is field.Record.FindField(field.Table.FocusField.Desc.Layout.Point) Then
                Return setting.FocusCaptionForeColor
            End If
        End If

        If Not setting.FocusRecordCaptionForeColor.Equals(Color.Transparent) AndAlso field.Record Is field.Table.FocusRecord AndAlso _
           (field.Table.Focused Or field.Table.Editor IsNot Nothing Or field.Table.Setting.FocusColorAlways) Then
            Return setting.FocusRecordCaptionForeColor
        ElseIf Not setting.IncludeFocusRecordCaptionForeColor.Equals(Color.Transparent) AndAlso field.Table.FocusRecord IsNot Nothing AndAlso _
               _GetIncludeFocusRecord(field.Table.FocusRecord).IsChild(field) AndAlso (field.Table.Focused Or field.Table.Editor IsNot Nothing Or field.Table.Setting.FocusColorAlways) Then
            Return setting.IncludeFocusRecordCaptionForeColor

        Else

            Return setting.CaptionForeColor
        End If
    End Function

    ''' <summary>
    ''' Walks up from record through Content.ParentRecord. It stops at the first record whose
    ''' content has LimitIncludeFocusColor set, or at the root when none has it. Example: focus
    ''' record C inside B inside A, where only B's content is limited, returns B. record must not be
    ''' Nothing, since its Content is read at once.
    ''' </summary>
    Private Shared Function _GetIncludeFocusRecord(ByVal record As CRecord) As CRecord
        Dim target As CRecord = record
        Do
            If target.Content.LimitIncludeFocusColor Then Return target
            If target.Content.ParentRecord Is Nothing Then Return target
            target = target.Content.ParentRecord
        Loop
    End Function

    ''' <summary>
    ''' Builds the text rectangle from the cell rect. When StayHorizontal or StayVertical is STAY,
    ''' that axis is clipped to rrect so the text stays inside it. Example: rect spanning 0..100,
    ''' rrect spanning 10..60 and StayHorizontal = STAY give l = 10, r = 60, width 50.
    ''' </summary>
    Public Shared Function CreateValueRect(ByVal rect As Rectangle, ByVal s As CDynamicSetting, ByVal rrect As Rectangle) As RectangleF
        Dim l As Single = rect.Left
        Dim r As Single = rect.Right
        Dim t As Single = rect.Top
        Dim b As Single = rect.Bottom

        ' lĂł܂ɂ
        If s.StayHorizontal = EStay.STAY Then l = Math.Max(l, rrect.Left) : r = Math.Min(r, rrect.Right)
        ' The result is then moved down 2 pixels and shortened by 2. Example: rect (0, 0, 100, 20)
        ' with no staying yields (0, 2, 100, 18).
        If s.StayVertical = EStay.STAY Then t = Math.Max(t, rrect.Top) : b = Math.Min(b, rrect.Bottom)

        ' [\gB
        Return New RectangleF(l, t + 2, r - l, b - t - 2)
    End Function

    Public Shared Sub RenderBackgroudRect(ByVal g As Graphics, ByVal rect As Rectangle, ByVal color As Color)
        Using b As New SolidBrush(color)
            g.FillRectangle(b, rect)
        End Using
    End Sub

    Public Shared Sub RenderValue(ByVal g As Graphics, ByVal rect As RectangleF, ByVal formattedValue As String, ByVal color As Color, ByVal font As Font, ByVal stringFormat As StringFormat)
        ' Nothing and empty text draw nothing and create no brush.
        If String.IsNullOrEmpty(formattedValue) Then Exit Sub
        Using b As New SolidBrush(color)
            ' ValueSanitize normalises a dash character before drawing; the string format decides
            ' wrapping and alignment inside rect.
            g.DrawString(ValueSanitize(formattedValue), font, b, rect, stringFormat)
        End Using
    End Sub

    Public Shared Sub RenderCaptionBackgroudRect(ByVal g As Graphics, ByVal rect As Rectangle, ByVal color As Color, ByVal style As ECaptionStyle)
        Select Case style

            Case ECaptionStyle.METALLIC
                Using b As New LinearGradientBrush(rect, color, GradientColor(color, 32), LinearGradientMode.Vertical)
                    g.FillRectangle(b, rect)
                End Using
                Using p As New Pen(GradientColor(color, 64))
                    g.DrawLine(p, New Point(rect.X + 1, rect.Y + 1), New Point(rect.Right - 1, rect.Y + 1))
                    g.DrawLine(p, New Point(rect.X + 1, rect.Y + 1), New Point(rect.X + 1, rect.Bottom - 1))
                End Using

            Case ECaptionStyle.GRADIENT
                Using b As New LinearGradientBrush(rect, color, GradientColor(color, 32), LinearGradientMode.Vertical)
                    g.FillRectangle(b, rect)
                End Using

            Case ECaptionStyle.FLAT
                Using b As New SolidBrush(color)
                    g.FillRectangle(b, rect)
                End Using
        End Select

    End Sub

    Public Shared Sub RenderCaptionValue(ByVal g As Graphics, ByVal field As CField, ByVal sortState As CSortState, ByVal rect As RectangleF, ByVal formattedValue As String, ByVal color As Color, ByVal font As Font, ByVal stringFormat As StringFormat)
        Using b As New SolidBrush(color)
            ' When this field is the table's sort field and rect is wider than 15, the text is
            ' drawn in a rectangle 15 narrower and 2 lower. The freed strip on the right holds a
            ' sort triangle in the text colour. Otherwise the text fills rect.
            If rect.Width > 15 And field.Table.SortState.Field Is field Then
                g.DrawString(ValueSanitize(formattedValue), font, b, _
                    New RectangleF(rect.X, rect.Y + 2, rect.Width - 15, rect.Height - 2), stringFormat)

                Dim p As New List(Of PointF)
                Select Case field.Table.SortState.Order
                    Case CSortState.EOrder.ASCEND
                        ' Ascending: the base lies at Bottom - 7 from Right - 14 to Right - 2,
                        ' with the apex 7 pixels higher at Right - 8, so the triangle points up.
                        p.Add(New PointF(rect.Right - 14, rect.Bottom - 7))
                        p.Add(New PointF(rect.Right - 2, rect.Bottom - 7))
                        p.Add(New PointF(rect.Right - 8, rect.Bottom - 14))
                    Case CSortState.EOrder.DESCEND
                        ' Descending: the base lies at Bottom - 12 and the apex at Bottom - 6, so
                        ' the triangle points down.
                        p.Add(New PointF(rect.Right - 14, rect.Bottom - 12))
                        p.Add(New PointF(rect.Right - 2, rect.Bottom - 12))
                        p.Add(New PointF(rect.Right - 8, rect.Bottom - 6))
                End Select
                g.FillPolygon(b, p.ToArray)
                ' Leaving inside the Using block still disposes the brush.
                Exit Sub
            Else
                g.DrawString(ValueSanitize(formattedValue), font, b, rect, stringFormat)
            End If
        End Using
    End Sub

    Public Shared Sub RenderCheckBox(ByVal g As Graphics, ByVal rect As Rectangle, ByVal value As Boolean)
        ' The top-left corner is placed 6 pixels left of and above the cell centre, so the 13x13
        ' image sits centred. Example: rect (10, 20, 40, 20) gives p = (24, 24).
        Dim p As New Point(rect.Left + rect.Width / 2 - 6, rect.Top + rect.Height / 2 - 6)
        ' Both images are built together, so testing one is enough; later calls only draw the
        ' cached bitmaps.
        If _checkedImage Is Nothing Then
            _checkedImage = New Bitmap(13, 13)
            _uncheckedImage = New Bitmap(13, 13)
            Using cg As Graphics = Graphics.FromImage(_checkedImage)
                System.Windows.Forms.CheckBoxRenderer.DrawCheckBox( _
                    cg, New Point(0, 0), System.Windows.Forms.VisualStyles.CheckBoxState.CheckedNormal)
            End Using
            Using ug As Graphics = Graphics.FromImage(_uncheckedImage)
                System.Windows.Forms.CheckBoxRenderer.DrawCheckBox( _
                    ug, New Point(0, 0), System.Windows.Forms.VisualStyles.CheckBoxState.UncheckedNormal)
            End Using
        End If
        If value Then
            g.DrawImage(_checkedImage, p)
        Else
            g.DrawImage(_uncheckedImage, p)
        End If
    End Sub

    ''' <summary>
    ''' Draws a small expand box. The horizontal stroke is always drawn and the vertical stroke only
    ''' when value is False, so False shows a plus and True a minus. When not enabled, only a light
    ''' gray box with a gray frame is drawn.
    ''' </summary>
    Public Shared Sub RenderNarrowChild(ByVal g As Graphics, ByVal rect As Rectangle, ByVal value As Boolean, ByVal enabled As Boolean)
        If enabled Then
            g.FillRectangle(Brushes.White, rect)
            g.DrawRectangle(Pens.Gray, rect)
            g.DrawLine(Pens.Black, New Point(rect.Left + 3, rect.Top + rect.Height / 2), New Point(rect.Right - 3, rect.Top + rect.Height / 2))
            If Not value Then
                g.DrawLine(Pens.Black, New Point(rect.Left + rect.Width / 2, rect.Top + 3), New Point(rect.Left + rect.Width / 2, rect.Top + rect.Height - 3))
            End If
        Else
            g.FillRectangle(Brushes.LightGray, rect)
            g.DrawRectangle(Pens.Gray, rect)
        End If
    End Sub

    ''' <summary>
    ''' Base side length of the toggle hit box; getToggleRect adds its w argument. At 0, the mouse
    ''' handler accepts a click anywhere in the field. It is shared and public, so a change affects
    ''' every provider.
    ''' </summary>
    Public Shared TOGGLERECT_SIZE As Integer = 10

    Protected Overridable Function getToggleRect(ByVal field As CField, ByVal rect As Rectangle, ByVal w As Integer) As Rectangle
        ' Square of side TOGGLERECT_SIZE + w, centred on rect. Example: size 10, w = 2 and rect
        ' (0, 0, 30, 20) give (9, 4, 12, 12).
        Dim s As Integer = TOGGLERECT_SIZE + w
        Return New Rectangle(rect.Left + rect.Width / 2 - s / 2, rect.Top + rect.Height / 2 - s / 2, s, s)
    End Function


    Protected Shared Sub renderButton(ByVal g As Graphics, ByVal down As Boolean, ByVal formattedValue As String, ByVal image As Image, ByVal disabledImage As Image, ByVal s As CDynamicSetting, ByVal rect As Rectangle)
        ' Too narrow for the 2-pixel inset on both sides, so nothing is drawn.
        If rect.Width <= 4 Then Exit Sub

        Dim font As Font = s.Font
        Dim f As StringFormat
        ' Default left edge of the text, kept when there is no image.
        Dim tx As Integer = rect.X + 2
        Dim imageX As Integer = 0
        Dim imageY As Integer = 0
        Dim iw As Integer = 0
        Dim ih As Integer = 0

        ' ʒuvZB
        If image Is Nothing Then
            ' Without an image the plain string format is used and iw and ih stay 0, so the image
            ' drawing steps below are skipped.
            f = s.GetStringFormat
        Else
            f = s.GetButtonStringFormat
            Dim rw As Integer = rect.Width - 4
            Dim rh As Integer = rect.Height - 4
            ' Measured with a practically unbounded layout width, giving the natural text width
            ' used to place the image beside the text.
            Dim tw As Integer = g.MeasureString(formattedValue, font, 1000000, f).Width
            If image IsNot Nothing Then
                iw = image.Width : ih = image.Height
                ' An image that does not fit the inset area is scaled by the smaller of the two
                ' ratios, keeping its aspect. Example: a 32x32 image in a 24x20 button gives rw 20
                ' and rh 16, ratios 0.625 and 0.5, so it is drawn 16x16.
                If iw > rw Or ih > rh Then
                    Dim wr As Single = rw / iw, hr As Single = rh / ih
                    If wr < hr Then iw *= wr : ih *= wr Else iw *= hr : ih *= hr
                End If
            End If

            ' ͈̈ʒu̐Aecψ͈͓ɂB
            Select Case s.HorizontalAlignment
                Case EHAlign.LEFT
                    ' Left: the image sits at the left inset and the text starts right after it.
                    imageX = rect.X + 2 : tx = rect.X + 2 + iw
                Case EHAlign.MIDDLE
                    ' Middle: the image and text are centred as one block, never closer than 2
                    ' pixels to the left edge. Example: width 100, iw 16 and tw 40 give imageX = X
                    ' + 22 and tx = X + 38.
                    imageX = rect.X + Math.Max((rect.Width - iw - tw) / 2, 2)
                    tx = rect.X + Math.Max((rect.Width - iw - tw) / 2 + iw, iw + 2)
                Case EHAlign.RIGHT
                    ' Right: the text ends 2 pixels from the right edge with the image just before
                    ' it. The image is kept at least 2 pixels in, and the text is kept past the
                    ' image.
                    imageX = rect.X + Math.Max(rect.Width - tw - iw - 2, 2)
                    tx = rect.X + Math.Max(rect.Width - tw - 2, iw + 2)
            End Select

            ' c̈ʒu
            Select Case s.VerticalAlignment
                Case EVAlign.TOP
                    imageY = rect.Y + 2

                Case EVAlign.MIDDLE
                    ' The image is centred vertically but never placed above the 2-pixel inset.
                    imageY = rect.Y + Math.Max((rect.Height - ih) / 2, 2)

                Case EVAlign.BOTTOM
                    imageY = rect.Y + Math.Max(rect.Height - ih - 2, 2)
            End Select
        End If

        ' Editable buttons show the pressed state. Non-editable ones are always drawn raised, with
        ' the disabled image and greyed text.
        If s.Editable = EAllow.ALLOW Then
            ' n
            Dim e As Integer = 0
            If down Then

                _renderButton_aux(g, rect, s, True)
                ' A pressed button moves its image and text 2 pixels down; the text rectangle
                ' keeps its height and only gains 2 in width.
                e = 2
            Else
                _renderButton_aux(g, rect, s, False)
            End If

            ' 摜\
            If image IsNot Nothing AndAlso iw > 0 And ih > 0 Then
                g.DrawImage(image, _
                    New Drawing.Rectangle(imageX, imageY + e, iw, ih), _
                    New Drawing.Rectangle(0, 0, image.Width, image.Height), GraphicsUnit.Pixel)
            End If

            ' eLXg\
            If Not String.IsNullOrEmpty(formattedValue) Then
                Dim value As String = ValueSanitize(formattedValue)
                Using b As New SolidBrush(s.ForeColor)
                    g.DrawString(value, font, b, _
                        New RectangleF(tx, rect.Y + 2 + e, rect.Right + e - tx, rect.Bottom + e - (rect.Y + 2 + e)), f)
                End Using
            End If
        Else
            _renderButton_aux(g, rect, s, False)

            ' 摜\
            If disabledImage IsNot Nothing AndAlso iw > 0 And ih > 0 Then
                g.DrawImage(disabledImage, _
                    New Drawing.Rectangle(imageX, imageY, iw, ih), _
                    New Drawing.Rectangle(0, 0, disabledImage.Width, disabledImage.Height), GraphicsUnit.Pixel)
            End If

            ' eLXg\
            If Not String.IsNullOrEmpty(formattedValue) Then
                Dim value As String = ValueSanitize(formattedValue)
                ' Disabled text uses ControlPaint's embossed style with White as the base colour
                ' and no pressed offset.
                ControlPaint.DrawStringDisabled(g, value, s.Font, Color.White, _
                    New RectangleF(tx, rect.Y + 2, rect.Right - tx, rect.Bottom - (rect.Y + 2)), f)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Draws the button face: a vertical gradient fill inset by 2, a frame 128 darker per channel,
    ''' and a 1-pixel bevel one pixel further in. Raised: the top and left are 64 lighter, the
    ''' bottom and right 64 darker. Pressed swaps the two, so the face looks sunk.
    ''' </summary>
    Private Shared Sub _renderButton_aux(ByVal g As Graphics, ByVal rect As Rectangle, ByVal s As CDynamicSetting, ByVal down As Boolean)
        Using b As New LinearGradientBrush(New RectangleF(rect.X, rect.Y, rect.Width, rect.Height), s.ButtonBackColor, GradientColor(s.ButtonBackColor, 32), LinearGradientMode.Vertical)
            g.FillRectangle(b, New Rectangle(rect.X + 2, rect.Y + 2, rect.Width - 3, rect.Height - 3))
        End Using
        Using p As New Pen(GradientColor(s.ButtonBackColor, -128))
            g.DrawRectangle(p, New Rectangle(rect.X + 2, rect.Y + 2, rect.Width - 4, rect.Height - 4))
        End Using
        If down Then
            Using p As New Pen(GradientColor(s.ButtonBackColor, 64))
                g.DrawLine(p, rect.Right - 3, rect.Y + 3, rect.Right - 3, rect.Bottom - 3)
                g.DrawLine(p, rect.X + 3, rect.Bottom - 3, rect.Right - 3, rect.Bottom - 3)
            End Using
            Using p As New Pen(GradientColor(s.ButtonBackColor, -64))
                g.DrawLine(p, rect.X + 3, rect.Y + 3, rect.Right - 3, rect.Y + 3)
                g.DrawLine(p, rect.X + 3, rect.Y + 3, rect.X + 3, rect.Bottom - 3)
            End Using
        Else
            Using p As New Pen(GradientColor(s.ButtonBackColor, -64))
                g.DrawLine(p, rect.Right - 3, rect.Y + 3, rect.Right - 3, rect.Bottom - 3)
                g.DrawLine(p, rect.X + 3, rect.Bottom - 3, rect.Right - 3, rect.Bottom - 3)
            End Using
            Using p As New Pen(GradientColor(s.ButtonBackColor, 64))
                g.DrawLine(p, rect.X + 3, rect.Y + 3, rect.Right - 3, rect.Y + 3)
                g.DrawLine(p, rect.X + 3, rect.Y + 3, rect.X + 3, rect.Bottom - 3)
            End Using
        End If
    End Sub


    ''' <summary>
    ''' Nothing becomes an empty string. Otherwise the value's text is returned with each occurrence
    ''' of the dash character in the one-character literal pattern replaced by an ASCII
    ''' hyphen-minus.
    ''' </summary>
    Public Shared Function ValueSanitize(ByVal v As Object) As String
        If v Is Nothing Then Return ""

        Return Regex.Replace(v.ToString, "‐", "-")
    End Function

    ''' <summary>
    ''' Adds d to each of R, G and B and clamps the result to 0..255. Alpha is not carried over, so
    ''' the result is opaque. Example: (200, 100, 10) with d = 64 gives (255, 164, 74).
    ''' </summary>
    Public Shared Function GradientColor(ByVal c As Color, ByVal d As Integer) As Color
        Dim r As Integer = c.R + d
        Dim g As Integer = c.G + d
        Dim b As Integer = c.B + d
        If r > 255 Then r = 255
        If r < 0 Then r = 0
        If g > 255 Then g = 255
        If g < 0 Then g = 0
        If b > 255 Then b = 255
        If b < 0 Then b = 0
        Return Color.FromArgb(r, g, b)
    End Function

    Public Overridable Sub SetBorder(ByVal field As CField, ByVal border As CBorder, ByVal merged As Boolean) Implements IFieldProvider.SetBorder
        ' Applies this provider's BorderLine mask, which defaults to all four sides and may be
        ' rewritten by FlatBorder, to the field's cells.
        SetFieldBorder(field, border, merged, BorderLine)
    End Sub

    Public Shared Sub SetFieldBorder(ByVal field As CField, ByVal border As CBorder, ByVal merged As Boolean, ByVal borderLine As Integer)
        ' A field without a layout has no cells to mark, so nothing is filled.
        If field.Desc.Layout Is Nothing Then Exit Sub
        Dim w As Integer = borderLine
        ' A merged field keeps only its top, left and right lines: the full four-side mask becomes
        ' TOP, LEFT and RIGHT, and any bit outside those three is dropped.
        If merged Then w = w And (EBorder.TOP Or EBorder.LEFT Or EBorder.RIGHT)
        border.Fill(field.Desc.Layout, CBorder.EBorderType.FIELD, w)
    End Sub

    Public Shared Sub SetCaptionBorder(ByVal field As CField, ByVal border As CBorder, ByVal merged As Boolean, ByVal borderLine As Integer)
        ' Same masking as SetFieldBorder, but the cells are filled as caption borders.
        If field.Desc.Layout Is Nothing Then Exit Sub
        Dim w As Integer = borderLine
        If merged Then w = w And (EBorder.TOP Or EBorder.LEFT Or EBorder.RIGHT)
        border.Fill(field.Desc.Layout, CBorder.EBorderType.CAPTION, w)
    End Sub

    Public Shared Sub FlatBorder(ByVal descs As Dictionary(Of Object, CFieldDesc), ByVal key1 As Object, ByVal key2 As Object)
        ' Both keys must be present in descs, or the Dictionary lookup throws; vr is the union of
        ' their two layouts.
        Dim vr As CGrid.CRegion = descs(key1).Layout.Union(descs(key2).Layout)
        For Each d As CFieldDesc In descs.Values
            ' A layout overlaps vr when both its row span and its column span intersect the
            ' region's spans; only descs whose provider is a CFieldProvider are touched.
            If TypeOf d.Provider Is CFieldProvider AndAlso d.Layout IsNot Nothing AndAlso _
                (d.Layout.Row < vr.Row + vr.Rows And d.Layout.Row + d.Layout.Rows > vr.Row And _
                d.Layout.Col < vr.Col + vr.Cols And d.Layout.Col + d.Layout.Cols > vr.Col) Then
                Dim dp As CFieldProvider = CType(d.Provider, CFieldProvider)
                ' The mask is rebuilt from zero, so inner edges lose their lines and only sides on
                ' vr's outer boundary keep one. Example: vr covers rows 0..1 and cols 0..1; a 1x1
                ' field at row 0, col 1 ends with TOP and RIGHT.
                dp.BorderLine = 0
                If d.Layout.Row = vr.Row Then dp.BorderLine = dp.BorderLine Or EBorder.TOP
                If d.Layout.Row + d.Layout.Rows = vr.Row + vr.Rows Then dp.BorderLine = dp.BorderLine Or EBorder.BOTTOM
                If d.Layout.Col = vr.Col Then dp.BorderLine = dp.BorderLine Or EBorder.LEFT
                If d.Layout.Col + d.Layout.Cols = vr.Col + vr.Cols Then dp.BorderLine = dp.BorderLine Or EBorder.RIGHT
            End If
        Next
    End Sub
#End Region

    ' ### pubN\b-toggle(editable)- ###
    Public Function SetToggle(ByVal field As CField) As CField
        ' The handlers are Shared and find the provider through field.Desc.Provider, so they act
        ' on whichever provider the field's desc holds when the event fires.
        AddHandler field.MouseDown, AddressOf _toggle_mousedown
        AddHandler field.KeyPress, AddressOf _toggle_keyPress
        ' Marks this provider so the space-key handler includes its fields when spreading a value
        ' across a selection.
        Toggle = True
        ' Returns the same field so the call can be chained.
        Return field
    End Function

    Private Shared Sub _toggle_mousedown(ByVal field As CField, ByVal location As System.Drawing.Point, ByVal e As System.Windows.Forms.MouseEventArgs)
        If TypeOf field.Desc.Provider Is CFieldProvider Then
            Dim p As CFieldProvider = CType(field.Desc.Provider, CFieldProvider)
            ' Only a left click on the field that already has the table's focus can toggle; the
            ' cached render rectangle is needed to hit-test the box.
            If e.Button = System.Windows.Forms.MouseButtons.Left AndAlso field.Table.FocusField Is field Then
                Dim c As CRenderCache.CField = field.Table.RenderCache.FindField(field)
                ' N(ݒ)
                If c IsNot Nothing AndAlso c.Field.Editable = EAllow.ALLOW Then
                    ' RȒl=tH[J̎
                    If TOGGLERECT_SIZE = 0 OrElse p.getToggleRect(c.Field, c.Rect, 2).Contains(e.Location) Then
                        ' A click counts when it lies inside the toggle box enlarged by 2, or
                        ' anywhere when TOGGLERECT_SIZE is 0. CBool(Nothing) is False, so an empty
                        ' value becomes True.
                        field.Desc.Provider.ToggleValue(field, Not CBool(field.Value))
                    End If
                End If
            End If
        End If
    End Sub

    Private Shared Sub _toggle_keyPress(ByVal field As CField, ByVal e As KeyPressEventArgs)
        If TypeOf field.Desc.Provider Is CFieldProvider Then
            ' The render block and, inside it, the edit block are held until the toggle and any
            ' spreading to the selection finish, then disposed in reverse order.
            Using field.Table.RenderBlock
                If e.KeyChar.Equals(" "c) AndAlso field.Editable = EAllow.ALLOW Then
                    Using field.Table.EditBlock

                        ' Flips the focused field first; its resulting Value is then copied, not
                        ' flipped, into the other fields.
                        field.Desc.Provider.ToggleValue(field, Not CBool(field.Value))

                        ' 󔒏oB
                        If field.Table.SelectRange IsNot Nothing AndAlso field.Table.Setting.RangeToggleValue Then
                            ' With RangeToggleValue set, each other editable toggle field in the
                            ' selection gets the focused field's new value, so mixed states become
                            ' uniform. If validation rejected the flip, the other fields receive
                            ' the unchanged value instead.
                            For Each l As List(Of CField) In field.Table.SelectRange.FieldMatrix
                                For Each f As CField In l
                                    ' Empty matrix slots, non-toggle providers and the focused
                                    ' field itself are skipped.
                                    If f IsNot Nothing AndAlso TypeOf f.Desc.Provider Is CFieldProvider AndAlso CType(f.Desc.Provider, CFieldProvider).Toggle AndAlso f IsNot field Then
                                        If f.Editable = EAllow.ALLOW Then
                                            f.Desc.Provider.ToggleValue(f, field.Value)
                                        End If
                                    End If
                                Next
                            Next
                        End If
                    End Using
                End If
            End Using
        End If
    End Sub


    Public Overridable Sub ToggleValue(ByVal field As CField, ByVal value As Object) Implements IFieldProvider.ToggleValue
        ' Stores the value through SetValueIfValidated, so a value the field's validation rejects
        ' is not applied.
        field.SetValueIfValidated(value)
    End Sub

    Public Overridable Property Clipboard(ByVal field As CField) As String Implements IFieldProvider.Clipboard
        Get
            ' Nothing copies out as an empty string.
            Return If(field.Value Is Nothing, "", field.Value.ToString)
        End Get
        Set(ByVal v As String)
            ' Pasted text is passed unconverted, as a string, to SetValueIfValidated.
            field.SetValueIfValidated(v)
        End Set
    End Property

    Public Overridable Function CreateModifyField(ByVal field As CField) As CFieldModify Implements IFieldProvider.CreateModifyField
        Return New CFieldModify(field)
    End Function
End Class
