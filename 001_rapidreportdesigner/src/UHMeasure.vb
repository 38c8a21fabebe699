' Draws the horizontal ruler for the designer page in the report's scale unit. The control holds a
' UDesigner and repaints whenever it raises BufferUpdated. On paint it clears itself, then picks
' one of three drawing routines from Designer.GetScaleUnit. Each routine takes the paper width
' from the report's PaperDesign, puts numbered labels along the top and ticks on the bottom edge,
' and turns unit values into pixel x positions through Designer.ToDisplayX2. Only the background
' is drawn until Designer and its PageBuffer are both set.
Imports jp.co.teltarix.report
Imports jp.co.teltarix.report.component
Imports System.Drawing

Public Class UHMeasure
    Inherits Control

    Public Sub New()
        MyBase.New()

        ' Each paint clears the whole control and redraws every label and tick, so double
        ' buffering keeps that from flickering.
        Me.DoubleBuffered = True
    End Sub

    Public WithEvents Designer As UDesigner
    ''' <summary>
    ''' Any update of the designer's page buffer invalidates the ruler, so positions are recomputed
    ''' from the designer's current mapping.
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
    ''' Returns the page extent along the ruler in design units: Size.Width in portrait, Size.Height
    ''' when Landscape is set.
    ''' </summary>
    Private Function getWidth() As Single
        Dim design As PaperDesign = _
            Me.Designer.Controller.Env.ReportDesign.PaperDesign

        If Not design.Landscape Then
            Return design.Size.Width
        Else
            Return design.Size.Height
        End If
    End Function

    ''' <summary>
    ''' Point scale: labels every 100, ticks every 10, and every fifth tick (each multiple of 50)
    ''' long. For w = 595 this labels 0 to 500 and draws 60 ticks, 0 to 590.
    ''' </summary>
    Private Sub drawMeasure_Point(ByVal g As Graphics)
        Dim w As Single = Me.getWidth()

        Dim sf As New StringFormat()
        sf.Alignment = StringAlignment.Center
        sf.LineAlignment = StringAlignment.Near

        Dim f As New Font("Arial", 8)

        ' Each label is centred in a box 100 pixels wide around its x position and aligned to the
        ' top edge; n is shown in its string form.
        For n As Single = 0 To w Step 100
            Dim x2 As Single = Me.Designer.ToDisplayX2(n)

            g.DrawString(n, f, Brushes.Black, New RectangleF(x2 - 50, 0, 100, Me.Height), sf)
        Next
        f.Dispose()
        sf.Dispose()

        Dim x As Integer = 0
        Do
            ' Deriving n from the integer counter, rather than adding the step each pass, keeps
            ' positions free of accumulated rounding; the loop stops at the first tick past w.
            Dim n As Single = x * 10.0F
            If n > w Then
                Exit Do
            End If
            Dim x2 As Single = Me.Designer.ToDisplayX2(n)

            If x Mod 5 = 0 Then
                ' Long ticks rise 8 pixels from the bottom edge, short ones 5.
                g.DrawLine(Pens.Black, x2, Me.Height - 8, x2, Me.Height)
            Else
                g.DrawLine(Pens.Black, x2, Me.Height - 5, x2, Me.Height)
            End If
            x += 1
        Loop
    End Sub
    ''' <summary>
    ''' Millimetre scale: labels every 50, ticks every 5, with even-numbered ticks (each multiple of
    ''' 10) long. For w = 210, labels run 0 to 200 and 43 ticks run 0 to 210.
    ''' </summary>
    Private Sub drawMeasure_MM(ByVal g As Graphics)
        Dim w As Single = Me.getWidth()

        Dim sf As New StringFormat()
        sf.Alignment = StringAlignment.Center
        sf.LineAlignment = StringAlignment.Near

        Dim f As New Font("Arial", 8)

        For n As Single = 0 To w Step 50
            Dim x2 As Single = Me.Designer.ToDisplayX2(n)

            g.DrawString(n, f, Brushes.Black, New RectangleF(x2 - 50, 0, 100, Me.Height), sf)
        Next
        f.Dispose()
        sf.Dispose()

        Dim x As Integer = 0
        Do
            Dim n As Single = x * 5.0F
            If n > w Then
                Exit Do
            End If
            Dim x2 As Single = Me.Designer.ToDisplayX2(n)

            If x Mod 2 = 0 Then
                g.DrawLine(Pens.Black, x2, Me.Height - 8, x2, Me.Height)
            Else
                g.DrawLine(Pens.Black, x2, Me.Height - 5, x2, Me.Height)
            End If
            x += 1
        Loop
    End Sub
    ''' <summary>
    ''' Inch scale: a label at each whole inch, ticks every 0.1, and every fifth tick (each half
    ''' inch) long. For w = 8.27, labels run 0 to 8 and ticks 0 to 8.2.
    ''' </summary>
    Private Sub drawMeasure_Inch(ByVal g As Graphics)
        Dim w As Single = Me.getWidth()

        Dim sf As New StringFormat()
        sf.Alignment = StringAlignment.Center
        sf.LineAlignment = StringAlignment.Near

        Dim f As New Font("Arial", 8)

        For n As Single = 0 To w
            Dim x2 As Single = Me.Designer.ToDisplayX2(n)

            g.DrawString(n, f, Brushes.Black, New RectangleF(x2 - 50, 0, 100, Me.Height), sf)
        Next
        f.Dispose()
        sf.Dispose()

        Dim x As Integer = 0
        Do
            Dim n As Single = x * 0.1F
            If n > w Then
                Exit Do
            End If
            Dim x2 As Single = Me.Designer.ToDisplayX2(n)

            If x Mod 5 = 0 Then
                g.DrawLine(Pens.Black, x2, Me.Height - 8, x2, Me.Height)
            Else
                g.DrawLine(Pens.Black, x2, Me.Height - 5, x2, Me.Height)
            End If
            x += 1
        Loop
    End Sub
End Class
