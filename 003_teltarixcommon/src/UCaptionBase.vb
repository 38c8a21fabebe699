' A Windows Forms label that styles itself from "caption" style entries and can paint a gradient
' background and shrink its font to fit. ApplyStyle sets _BaseFont and ShrinkToFit and then Theme,
' and the Theme setter calls updateTheme. Resizing also calls updateTheme, which redraws the
' gradient bitmap for the new size, restores _BaseFont and steps the font down in 0.25-point steps
' until the text fits. Setting ShrinkToFit or Image on its own redraws nothing; the change shows
' at the next resize or Theme assignment.
Imports teltarix.table
Imports teltarix.common.Style
Imports System.Drawing
Imports System.Drawing.Drawing2D

Public Class UCaptionBase
    Inherits Label
    Implements IDynamicStyle
    ''' <summary>
    ''' Shrinking stops once the size is no longer above this, so a base size like 8.6 can end at
    ''' 5.85, one step below.
    ''' </summary>
    Public Shared SHRINKFONTSIZE_MIN As Single = 6.0F
    ''' <summary>
    ''' Zero means the plain designer font; any other value is a point size used only at design
    ''' time.
    ''' </summary>
    Private _DesignFontSize As Decimal = 0D
    Private _StyleClass As String = Nothing
    ''' <summary>
    ''' The unshrunk font. Every updateTheme call starts again from it, so repeated resizes do not
    ''' shrink cumulatively.
    ''' </summary>
    Private _BaseFont As Font
    ''' <summary>
    ''' Last font made by the shrink step, and last gradient bitmap made by themeGrad.
    ''' </summary>
    Private _ShrunkFont As Font = Nothing
    Private _GradBitmap As Bitmap = Nothing
    ''' <summary>
    ''' Hides Label.Image. When set, updateTheme shows it through MyBase.Image in place of any
    ''' gradient.
    ''' </summary>
    Public Property Image As Image = Nothing
    Public Property ShrinkToFit As EShrinkToFit = EShrinkToFit.NONE

    Public Property StyleClass() As String
        Get
            Return _StyleClass
        End Get
        Set(ByVal value As String)
            _StyleClass = value
            If TypeOf (Me.TopLevelControl) Is UForm _
                AndAlso DirectCast(Me.TopLevelControl, UForm).IsInitialized Then
                ApplyStyle()
            End If
        End Set
    End Property
    Public Sub New()

        MyBase.New()
        ' A high TabIndex puts captions after the other controls in tab order.
        Me.TabIndex = 999
        AutoSize = False
        Margin = New Padding(3, 3, 3, 3)
        If Not MFramework.RunTimeMode Then
            Font = DesignerFont()
        End If
        ' Captures the constructor font so a resize before ApplyStyle has a base to restore.
        _BaseFont = Me.Font
    End Sub
    Public Sub ApplyStyle() Implements IDynamicStyle.ApplyStyle
        _applyStyle_aux(MStyle.GetEntry("all", "caption", StyleClass))
    End Sub
    Private Sub _applyStyle_aux(ByVal entry As Hashtable)
        If MStyle.HasSetting(entry, "forecolor") Then
            Me.ForeColor = MStyle.ToColor(entry("forecolor"))
        Else
            Me.ForeColor = SystemColors.ControlText
        End If
        If MStyle.HasSetting(entry, "backcolor") Then
            Me.BackColor = MStyle.ToColor(entry("backcolor"))
        Else
            Me.BackColor = SystemColors.Control
        End If
        If MStyle.HasSetting(entry, "borderstyle") Then
            Select Case entry("borderstyle")
                Case "3d"
                    Me.BorderStyle = BorderStyle.Fixed3D
                Case "flat"
                    Me.BorderStyle = BorderStyle.FixedSingle
                Case "none"
                    Me.BorderStyle = BorderStyle.None
            End Select
        Else
            Me.BorderStyle = BorderStyle.None
        End If
        If MStyle.HasSetting(entry, "align") Then
            Select Case entry("align")
                Case "left"
                    Me.TextAlign = ContentAlignment.MiddleLeft
                Case "right"
                    Me.TextAlign = ContentAlignment.MiddleRight
                Case "middle"
                    Me.TextAlign = ContentAlignment.MiddleCenter
            End Select
        Else
            Me.TextAlign = ContentAlignment.MiddleLeft
        End If
        If entry.ContainsKey("font") Then
            ' _BaseFont and ShrinkToFit are set before Theme below, because the Theme setter runs
            ' updateTheme, which reads both.
            _BaseFont = MStyle.ToFont(entry("font"))
        Else
            _BaseFont = MStyle.CONTROL_FONT
        End If
        If entry.ContainsKey("shrinktofit") Then
            Select Case entry("shrinktofit")
                Case "none"
                    Me.ShrinkToFit = EShrinkToFit.NONE
                Case "width"
                    Me.ShrinkToFit = EShrinkToFit.WIDTH
                Case "height"
                    Me.ShrinkToFit = EShrinkToFit.HEIGHT
                Case "both"
                    Me.ShrinkToFit = EShrinkToFit.BOTH
            End Select
        Else
            Me.ShrinkToFit = EShrinkToFit.NONE
        End If
        Me.Font = _BaseFont
        If entry.ContainsKey("theme") Then
            Select Case entry("theme")
                ' "3d" and "grad" both select the gradient. Any other value, or no key, turns the
                ' theme off.
                Case "3d", "grad"
                    Me.Theme = ETheme.GRAD
                Case Else
                    Me.Theme = ETheme.NONE
            End Select
        Else
            Me.Theme = ETheme.NONE
        End If
    End Sub
    Public Enum EShrinkToFit
        NONE = 0
        WIDTH = 1
        HEIGHT = 2
        BOTH = 3
    End Enum
    Private Sub UCaptionBase_Click( _
        ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Click

        If TypeOf (Me.TopLevelControl) Is UForm Then
            ' A click on a caption is passed to the form as an exterior click.
            DirectCast(Me.TopLevelControl, UForm).InvokeExteriorClicked()
        End If
    End Sub
    Private Sub UCaptionBase_Resize(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles Me.Resize

        ' The gradient bitmap is sized to the client area, and the fit depends on the size, so
        ' both are redone here.
        updateTheme()
    End Sub
    Private Sub updateTheme()
        If Image IsNot Nothing Then
            MyBase.Image = Image
        Else
            Select Case Theme
                Case ETheme.GRAD
                    themeGrad()
                Case Else
                    MyBase.Image = Nothing
            End Select
        End If
        ' Font goes back to _BaseFont before the old shrunk font is disposed, so the label never
        ' keeps a disposed font.
        Me.Font = _BaseFont
        If _ShrunkFont IsNot Nothing Then
            _ShrunkFont.Dispose()
            _ShrunkFont = Nothing
        End If
        ' With AutoSize on, the label grows to its text, so no shrinking is done.
        If ShrinkToFit <> EShrinkToFit.NONE And Not AutoSize Then
            ' The 1×1 bitmap only supplies a Graphics object for MeasureString.
            Using t As New Bitmap(1, 1)
                Using g As Graphics = Graphics.FromImage(t)
                    Select Case ShrinkToFit
                        Case EShrinkToFit.WIDTH, EShrinkToFit.BOTH
                            ' The width pass runs first. For BOTH, the height pass then continues
                            ' from whatever font the width pass left. Example: if 10-point text is
                            ' too wide until 9 points, the height check starts at 9.
                            While Me.Font.Size > SHRINKFONTSIZE_MIN
                                Dim s As SizeF = g.MeasureString(Me.Text, Me.Font)
                                ' The comparison is >=, so text exactly as wide as the label still
                                ' shrinks.
                                If s.Width >= Me.Width Then
                                    shrinkStep()
                                Else
                                    Exit While
                                End If
                            End While
                    End Select
                    Select Case ShrinkToFit
                        Case EShrinkToFit.HEIGHT, EShrinkToFit.BOTH
                            While Me.Font.Size > SHRINKFONTSIZE_MIN
                                Dim s As SizeF = g.MeasureString(Me.Text, Me.Font)
                                If s.Height >= Me.Height Then
                                    shrinkStep()
                                Else
                                    Exit While
                                End If
                            End While
                    End Select
                End Using
            End Using
        End If
    End Sub
    Private Sub shrinkStep()
        ' Each step builds a font 0.25 points smaller with the same family and style.
        Dim f As New Font(Me.Font.FontFamily, Me.Font.Size - 0.25F, Me.Font.Style)
        Me.Font = f
        ' Only the previous shrunk font is disposed. On the first step _ShrunkFont is Nothing, so
        ' _BaseFont is never disposed here.
        If _ShrunkFont IsNot Nothing Then
            _ShrunkFont.Dispose()
        End If
        _ShrunkFont = f
    End Sub
    Private Sub themeGrad()
        ' Bitmap needs a positive width and height, so a collapsed label keeps its old image.
        If Me.ClientRectangle.Width > 0 And Me.ClientRectangle.Height > 0 Then
            Dim bmp As New Bitmap(Me.ClientRectangle.Width, Me.ClientRectangle.Height)
            Using g As Graphics = Graphics.FromImage(bmp)
                ' The fill runs diagonally from BackColor to GradientColor(BackColor, 64). The
                ' outer border uses the -64 offset, and the top and left inner lines use +64.
                Using b As New LinearGradientBrush( _
                    Me.ClientRectangle, Me.BackColor, GradientColor(Me.BackColor, 64), _
                    LinearGradientMode.ForwardDiagonal)
                    g.FillRectangle(b, Me.ClientRectangle)
                End Using
                Using p As New Pen(GradientColor(Me.BackColor, -64))
                    ' Width - 1 and Height - 1 keep the outline inside the bitmap, since
                    ' DrawRectangle covers one pixel beyond the given size.
                    g.DrawRectangle(p, _
                        New Rectangle( _
                            0, 0, Me.ClientRectangle.Width - 1, Me.ClientRectangle.Height - 1))
                End Using
                Using p As New Pen(GradientColor(Me.BackColor, 64))
                    g.DrawLine(p, 1, 1, Me.ClientRectangle.Width - 2, 1)
                    g.DrawLine(p, 1, 1, 1, Me.ClientRectangle.Height - 2)
                End Using
            End Using
            ' The new bitmap is assigned before the old one is disposed, so the label never holds
            ' a disposed image.
            MyBase.Image = bmp
            If _GradBitmap IsNot Nothing Then
                _GradBitmap.Dispose()
            End If
            _GradBitmap = bmp
        End If
    End Sub
#Region "design time font"
    ''' <summary>
    ''' Overridable so derived captions can use a different design-time font.
    ''' </summary>
    Protected Overridable Function DesignerFont() As Font
        Return MStyle.CONTROL_FONT
    End Function
    <System.ComponentModel.DefaultValue(GetType(Decimal), "0")> _
    Public Property DesignFontSize() As Decimal
        Get
            Return _DesignFontSize
        End Get
        Set(ByVal value As Decimal)
            _DesignFontSize = value
            If Not MFramework.RunTimeMode Then
                If Me.DesignFontSize = 0 Then
                    Me.Font = DesignerFont()
                Else
                    ' Example: DesignFontSize 12 gives a 12-point font in the DesignerFont family.
                    ' At run time the value is stored but not applied.
                    Me.Font = New Font(DesignerFont.Name, Me.DesignFontSize)
                End If
            End If
        End Set
    End Property
#End Region
#Region "theme property"
    Public Enum ETheme
        GRAD
        NONE
    End Enum
    ''' <summary>
    ''' Hidden from the designer and not serialized; the theme is set only from style entries or
    ''' code.
    ''' </summary>
    <System.ComponentModel.Browsable(False), _
        System.ComponentModel.DesignerSerializationVisibility( _
           System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Property Theme() As ETheme
        Get
            Return _Theme
        End Get
        Set(ByVal value As ETheme)
            _Theme = value
            ' Changing the theme rebuilds the image and re-runs the fit, then Invalidate repaints.
            updateTheme()
            Invalidate()
        End Set
    End Property
    Public _Theme As ETheme = ETheme.NONE
#End Region
End Class
