' Draws a small button face with a downward arrow and raises DropDownClick when a left click is
' released over it. Mouse down marks the button pushed, moves focus to ParentControl and repaints.
' Mouse up clears the pushed state and raises the event only if ParentControl still has focus and
' the pointer is still inside the button. Painting goes through the public shared Render method,
' which can draw the same face without an instance. Render reads its colors from the
' "_dropdown_button" style entry and caches them in shared fields used by every instance.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports System.Linq
Public Class UDropDownButton
	Inherits Control

    Public Push As Boolean = False
    Public ParentControl As Control

#Region "DropDownClick"
    Event DropDownClick(ByVal sender As Object)

    Sub New(parentControl As Control)
        Me.ParentControl = parentControl
    End Sub
    Private Sub CDropDownButton_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
        If e.Button = Windows.Forms.MouseButtons.Left Then
            Me.Push = True
            ' Focus moves to the parent before the repaint, so the Focused check in MouseUp passes
            ' only if the parent accepted focus.
            Me.ParentControl.Select()
            Me.Refresh()
        End If
    End Sub
    Private Sub CDropDownButton_MouseUp(sender As Object, e As MouseEventArgs) Handles Me.MouseUp
        If e.Button = Windows.Forms.MouseButtons.Left Then
            Me.Push = False
            Me.Refresh()
            If Me.ParentControl.Focused Then
                ' Client coordinates: releasing after dragging off the button, e.g. at e.X = -3 or
                ' e.X = Width, cancels the click.
                If e.X >= 0 And e.Y >= 0 And e.X < Me.ClientRectangle.Width And e.Y < Me.ClientRectangle.Height Then
                    RaiseEvent DropDownClick(Me)
                End If
            End If
        End If
	End Sub
#End Region

#Region "paint"
	Private Sub CDropDownButton_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint
		Render(e.Graphics, Me.ClientRectangle, Push, ParentControl.Enabled)
	End Sub

    Private Shared _backColor As Color = Color.Empty
    Private Shared _foreColor As Color = Color.Empty
	Private Shared _disabledForeColor As Color = Color.Empty

    Public Shared Sub Render(g As Graphics, rect As Rectangle, push As Boolean, enabled As Boolean)
        ' Color.Empty marks the colors as not yet loaded, and only _backColor is tested, so all
        ' three colors are loaded together on the first call. Once _backColor holds a color, later
        ' style changes are not read again.
        If _backColor.Equals(Color.Empty) Then
            Dim entry As Hashtable = Style.MStyle.GetEntry("all", "_dropdown_button")
            If Style.MStyle.HasSetting(entry, "forecolor") Then
                _foreColor = Style.MStyle.ToColor(CStr(entry("forecolor")))
            Else
                _foreColor = SystemColors.ControlText
            End If
            If Style.MStyle.HasSetting(entry, "disabledforecolor") Then
                _disabledForeColor = Style.MStyle.ToColor(CStr(entry("disabledforecolor")))
			Else
				_disabledForeColor = SystemColors.ControlDark
			End If
            If Style.MStyle.HasSetting(entry, "backcolor") Then
                _backColor = Style.MStyle.ToColor(CStr(entry("backcolor")))
			Else
				_backColor = SystemColors.Control
			End If
        End If

		' The arrow is offset by -1 when the button is raised and +1 when pressed, so it drops two
		' pixels on press.
		Dim pushInt As Integer = -1
		If Not push Then
			' The raised face is a vertical gradient from the back color to GradientColor shifted
			' by 32. It has edge lines from offset -64 along the bottom and right and from offset
			' +64 along the top and left.
			Using b2 = New LinearGradientBrush(rect, _backColor, GradientColor(_backColor, 32), LinearGradientMode.Vertical)
				g.FillRectangle(b2, rect)
			End Using
			Using p = New Pen(GradientColor(_backColor, -64))
				g.DrawLine(p, New Point(rect.Left + 1, rect.Bottom - 2), New Point(rect.Right - 1, rect.Bottom - 2))
				g.DrawLine(p, New Point(rect.Right - 2, rect.Top + 1), New Point(rect.Right - 2, rect.Bottom - 1))
			End Using
			Using p = New Pen(GradientColor(_backColor, 64))
				g.DrawLine(p, New Point(rect.Left + 1, rect.Top + 1), New Point(rect.Right - 1, rect.Top + 1))
				g.DrawLine(p, New Point(rect.Left + 1, rect.Top + 1), New Point(rect.Left + 1, rect.Bottom - 1))
			End Using
		Else
			Using b2 = New SolidBrush(_backColor)
				g.FillRectangle(b2, rect)
			End Using
			Using p = New Pen(GradientColor(_backColor, -64))
				g.DrawRectangle(p, New Rectangle(rect.Left + 1, rect.Top + 1, rect.Width - 3, rect.Height - 3))
			End Using
			pushInt = 1
		End If

		Dim foreColor As Color = _foreColor
		If enabled Then
			foreColor = _foreColor
		Else
			foreColor = _disabledForeColor
		End If
		Using p As New Pen(foreColor)
			Dim r = rect
			' Worked example for a 24x24 rect: height = 4 and y starts at 10 + pushInt. The loop
			' draws five rows; at i = 4 it spans x 7..16 and at i = 0 it spans 11..12, narrowing
			' downward into an arrow.
			Dim width As Integer = Math.Min(r.Width, r.Height)
			Dim height As Integer = CInt(Math.Max(width / 6, 3))
			Dim y As Integer = CInt(r.Top + (r.Height - height) / 2 + pushInt)
			For i As Integer = height To 0 Step -1
				Dim x = CInt(r.Left + r.Width / 2 - i)
				g.DrawLine(p, x - 1, y, x + i * 2, y)
				y += 1
			Next
			width = CInt(width / 2)
		End Using

        ' The outer border is drawn last so it covers the face edges. Width - 1 and Height - 1
        ' keep the one-pixel pen inside rect.
        Using p = New Pen(GradientColor(_backColor, -128))
            g.DrawRectangle(p, New Rectangle(rect.Left, rect.Top, rect.Width - 1, rect.Height - 1))
        End Using

    End Sub
#End Region
End Class
