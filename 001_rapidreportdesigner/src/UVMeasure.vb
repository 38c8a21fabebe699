' Draws the vertical ruler for the designer page, in the same three scale units as the horizontal
' ruler. It repaints whenever the held UDesigner raises BufferUpdated, clears itself, and then
' picks a routine from Designer.GetScaleUnit. Each routine takes the paper height from
' PaperDesign, right-aligns numbered labels just left of the tick area, and draws ticks inward
' from the right edge. It turns unit values into pixel y positions through Designer.ToDisplayY2.
' Only the background is drawn until Designer and its PageBuffer are both set.
Imports jp.co.teltarix.report
Imports jp.co.teltarix.report.component
Imports System.Drawing

Public Class UVMeasure
    Inherits Control

    Public Sub New()
        MyBase.New()

        ' Each paint clears and redraws the whole ruler, so double buffering keeps that from
        ' flickering.
        Me.DoubleBuffered = True
    End Sub

    Public WithEvents Designer As UDesigner
    ''' <summary>
    ''' Any update of the designer's page buffer invalidates the ruler, so positions follow the
    ''' designer's current mapping.
    ''' </summary>
    Private Sub Designer_BufferUpdated() Handles Designer.BufferUpdated
        Me.Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As System.Windows.Forms.PaintEventArgs)
        If Me.Designer IsNot Nothing Then
            Dim g As Graphics = e.Graphics

            Using b As New SolidBrush(System.Drawing.SystemColors.Control)
                g.FillRectangle(b, 0, 0, Me.Width, Me.Height)
            End Using

            If Me.Designer.PageBuffer IsNot Nothing Then
                ' A scale unit other than these three leaves only the background.
                Select Case Me.Designer.GetScaleUnit()
                    Case Report.EScaleUnit.POINT
                        Me.drawMeasure_Point(g)
                    Case Report.EScaleUnit.MM
                        Me.drawMeasure_MM(g)
                    Case Report.EScaleUnit.INCH
                        Me.drawMeasure_Inch(g)
                End Select
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the page extent down the ruler in design units: Size.Height in portrait, Size.Width
    ''' when Landscape is set.
    ''' </summary>
    Private Function getHeight() As Single
        Dim design As PaperDesign = _
            Me.Designer.Controller.Env.ReportDesign.PaperDesign

        If Not design.Landscape Then
            Return design.Size.Height
        Else
            Return design.Size.Width
        End If
    End Function

    ''' <summary>
    ''' Point scale: labels every 100, ticks every 10, and every fifth tick (each multiple of 50)
    ''' long. For h = 842 this labels 0 to 800 and draws ticks 0 to 840.
    ''' </summary>
    Private Sub drawMeasure_Point(ByVal g As Graphics)
        Dim h As Single = Me.getHeight()

        Dim sf As New StringFormat()
        sf.Alignment = StringAlignment.Far
        sf.LineAlignment = StringAlignment.Center
        ' NoWrap keeps each number on one line inside the narrow label box.
        sf.FormatFlags = StringFormatFlags.NoWrap

        Dim f As New Font("Arial", 8)

        For n As Single = 0 To h Step 100
            Dim y2 As Single = Me.Designer.ToDisplayY2(n)

            ' Each label box ends 8 pixels short of the right edge, so the right-aligned text
            ' stops before the longest tick; it is 100 pixels tall and vertically centred on y2.
            g.DrawString(n, f, Brushes.Black, New RectangleF(0, y2 - 50, Me.Width - 8, 100), sf)
        Next
        f.Dispose()
        sf.Dispose()

        Dim x As Integer = 0
        Do
            ' Deriving n from the integer counter keeps tick positions free of accumulated
            ' rounding; the loop stops at the first tick past h.
            Dim n As Single = x * 10.0F
            If n > h Then
                Exit Do
            End If
            Dim y2 As Single = Me.Designer.ToDisplayY2(n)

            If x Mod 5 = 0 Then
                ' Long ticks reach 8 pixels in from the right edge, short ones 5.
                g.DrawLine(Pens.Black, Me.Width - 8, y2, Me.Width, y2)
            Else
                g.DrawLine(Pens.Black, Me.Width - 5, y2, Me.Width, y2)
            End If
            x += 1
        Loop
    End Sub
    ''' <summary>
    ''' Millimetre scale: labels every 50, ticks every 5, with even-numbered ticks (each multiple of
    ''' 10) long. For h = 297, labels run 0 to 250 and ticks 0 to 295.
    ''' </summary>
    Private Sub drawMeasure_MM(ByVal g As Graphics)
        Dim h As Single = Me.getHeight()

        Dim sf As New StringFormat()
        sf.Alignment = StringAlignment.Far
        sf.LineAlignment = StringAlignment.Center
        sf.FormatFlags = StringFormatFlags.NoWrap

        Dim f As New Font("Arial", 8)

        For n As Single = 0 To h Step 50
            Dim y2 As Single = Me.Designer.ToDisplayY2(n)

            g.DrawString(n, f, Brushes.Black, New RectangleF(0, y2 - 50, Me.Width - 8, 100), sf)
        Next
        f.Dispose()
        sf.Dispose()

        Dim x As Integer = 0
        Do
            Dim n As Single = x * 5.0F
            If n > h Then
                Exit Do
            End If
            Dim y2 As Single = Me.Designer.ToDisplayY2(n)

            If x Mod 2 = 0 Then
                g.DrawLine(Pens.Black, Me.Width - 8, y2, Me.Width, y2)
            Else
                g.DrawLine(Pens.Black, Me.Width - 5, y2, Me.Width, y2)
            End If
            x += 1
        Loop
    End Sub
    ''' <summary>
    ''' Inch scale: a label at each whole inch, ticks every 0.1, and every fifth tick (each half
    ''' inch) long. For h = 11.69, labels run 0 to 11 and ticks 0 to 11.6.
    ''' </summary>
    Private Sub drawMeasure_Inch(ByVal g As Graphics)
        Dim h As Single = Me.getHeight()

        Dim sf As New StringFormat()
        sf.Alignment = StringAlignment.Far
        sf.LineAlignment = StringAlignment.Center
        sf.FormatFlags = StringFormatFlags.NoWrap

        Dim f As New Font("Arial", 8)

        For n As Single = 0 To h
            Dim y2 As Single = Me.Designer.ToDisplayY2(n)

            g.DrawString(n, f, Brushes.Black, New RectangleF(0, y2 - 50, Me.Width - 8, 100), sf)
        Next
        f.Dispose()
        sf.Dispose()

        Dim x As Integer = 0
        Do
            ' Multiplying the counter by 0.1 each time, instead of summing 0.1 steps, stops small
            ' float errors from adding up across the page.
            Dim n As Single = x * 0.1F
            If n > h Then
                Exit Do
            End If
            Dim y2 As Single = Me.Designer.ToDisplayY2(n)

            If x Mod 5 = 0 Then
                g.DrawLine(Pens.Black, Me.Width - 8, y2, Me.Width, y2)
            Else
                g.DrawLine(Pens.Black, Me.Width - 5, y2, Me.Width, y2)
            End If
            x += 1
        Loop
    End Sub
End Class
