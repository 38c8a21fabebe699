' A label that paints itself: it fills the background, draws an optional single or
' three-dimensional border, then draws its text wrapped or unwrapped and positioned by a
' ContentAlignment mapped onto a StringFormat. Each property setter stores its value and
' invalidates, so the next paint shows the change. Double buffering limits flicker, and
' ResizeRedraw repaints the whole label after a resize.
Imports System.Drawing
Imports System.Windows.Forms
Imports System.ComponentModel

Public Class ULabel
	Inherits Control
    Private _Text As String = Nothing
    Private _TextWrap As Boolean = True
    Private _TextAlign As ContentAlignment = ContentAlignment.MiddleLeft
    Private _BorderStyle As Windows.Forms.BorderStyle = Windows.Forms.BorderStyle.Fixed3D
    Private _BorderColor As Color = Color.Gray

    Sub New()
		DoubleBuffered = True
		ResizeRedraw = True
        BackColor = Color.White
	End Sub

    ''' <summary>
    ''' Shadows hides Control.Text, so code reading Text through a Control reference gets the base
    ''' value, not this field.
    ''' </summary>
    Shadows Property Text As String
        Get
            Return _Text
        End Get
        Set(value As String)
            _Text = value
            Invalidate()
        End Set
    End Property

	<DefaultValue(True)> Property TextWrap As Boolean
        Get
            Return _TextWrap
        End Get
        Set(value As Boolean)
            _TextWrap = value
            Invalidate()
        End Set
    End Property

    Property TextAlign As ContentAlignment
        Get
            Return _TextAlign
        End Get
        Set(value As ContentAlignment)
            _TextAlign = value
            Invalidate()
        End Set
    End Property

    Property BorderStyle As Windows.Forms.BorderStyle
        Get
            Return _BorderStyle
        End Get
        Set(value As Windows.Forms.BorderStyle)
            _BorderStyle = value
            Invalidate()
        End Set
    End Property

	Private Sub ULabel_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint
		' Shrinking by one pixel keeps lines drawn at w and h inside the client area; a 100x20
		' label draws its far edges at x = 99 and y = 19.
		Dim w As Integer = Me.Width - 1
		Dim h As Integer = Me.Height - 1
		Dim rect As New Rectangle(0, 0, w, h)
		Dim rectF As New RectangleF(0, 0, w, h)

		Using b As New SolidBrush(BackColor)
			e.Graphics.FillRectangle(b, rect)
		End Using

		' BorderStyle.None matches no case, so no border is drawn.
		Select Case BorderStyle
            Case Windows.Forms.BorderStyle.FixedSingle
                e.Graphics.DrawRectangle(Pens.Black, rect)
            Case Windows.Forms.BorderStyle.Fixed3D
                ' Gray on the top and left with white on the bottom and right gives a sunken look.
                e.Graphics.DrawLine(Pens.Gray, 0, 0, 0, h)
                e.Graphics.DrawLine(Pens.Gray, 0, 0, w, 0)

                e.Graphics.DrawLine(Pens.White, w, 0, w, h)
                e.Graphics.DrawLine(Pens.White, 0, h, w, h)
        End Select

		Using b As New SolidBrush(ForeColor)
			Dim format As New StringFormat()
			If Not Me.TextWrap Then
				format.FormatFlags = StringFormatFlags.NoWrap
			End If
			' The vertical part of each ContentAlignment maps to LineAlignment and the horizontal
			' part to Alignment, as Near, Center or Far. A value outside the nine cases keeps the
			' StringFormat defaults.
			Select Case TextAlign
				Case ContentAlignment.TopLeft
					format.Alignment = StringAlignment.Near
					format.LineAlignment = StringAlignment.Near
				Case ContentAlignment.TopCenter
					format.Alignment = StringAlignment.Center
					format.LineAlignment = StringAlignment.Near
				Case ContentAlignment.TopRight
					format.Alignment = StringAlignment.Far
					format.LineAlignment = StringAlignment.Near
				Case ContentAlignment.MiddleLeft
					format.Alignment = StringAlignment.Near
					format.LineAlignment = StringAlignment.Center
				Case ContentAlignment.MiddleCenter
					format.Alignment = StringAlignment.Center
					format.LineAlignment = StringAlignment.Center
				Case ContentAlignment.MiddleRight
					format.Alignment = StringAlignment.Far
					format.LineAlignment = StringAlignment.Center
				Case ContentAlignment.BottomLeft
					format.Alignment = StringAlignment.Near
					format.LineAlignment = StringAlignment.Far
				Case ContentAlignment.BottomCenter
					format.Alignment = StringAlignment.Center
					format.LineAlignment = StringAlignment.Far
				Case ContentAlignment.BottomRight
					format.Alignment = StringAlignment.Far
					format.LineAlignment = StringAlignment.Far
			End Select
			' Text is laid out in the same rectangle as the border, with no inner padding.
			e.Graphics.DrawString(Text, Font, b, rectF, format)
			format.Dispose()
		End Using
    End Sub
End Class
