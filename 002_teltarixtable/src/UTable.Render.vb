Imports System.Drawing.Drawing2D

Partial Public Class UTable
    Inherits Control

#Region "render block"
    ''' <summary>
    ''' Holds off rendering while open. Only the outermost call gets a block; nested calls get
    ''' Nothing, so they fold into it. Disposing the block renders once.
    ''' </summary>
    Public Function RenderBlock() As CRenderBlock
        If _RenderBlock Is Nothing Then
            _RenderBlock = New CRenderBlock(Me)
            Return _RenderBlock
        End If
        Return Nothing
    End Function

    Public Class CRenderBlock
        Implements IDisposable
        Public Table As UTable
        Public Sub New(ByVal table As UTable)
            Me.Table = table
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            If Me.Table._RenderBlock Is Me Then
                Me.Table._RenderBlock = Nothing
                Me.Table.Render()
            End If
        End Sub
    End Class
#End Region

#Region "render cache"
    ''' <summary>
    ''' What the last Render drew: each field with its rectangle on the control (Rect) and the part
    ''' of it left visible (ClipRect), and each column's span.
    ''' </summary>
    Public Class CRenderCache
        Public Class CField
            Public Field As UTable.CField
            Public Rect As Rectangle
            Public ClipRect As Rectangle
            Public Sub New(ByVal field As UTable.CField, ByVal rect As Rectangle, ByVal clipRect As Rectangle)
                Me.Field = field
                Me.Rect = rect
                Me.ClipRect = clipRect
            End Sub
        End Class

        Public Class CCol
            Public Appeared As Boolean = False
            Public From As Integer = 0
            Public [To] As Integer = 0
        End Class

        Public Fields As New List(Of CField)()
        Public Cols As New List(Of CCol)()
        Public FocusField As CField = Nothing

        Public Sub Add(ByVal field As UTable.CField, ByVal rect As Rectangle, ByVal clipRect As Rectangle)
            If clipRect.Width > 0 AndAlso clipRect.Height > 0 Then
                Me.Fields.Add(New CField(field, rect, clipRect))
            End If
        End Sub

        ''' <summary>
        ''' The field drawn last (so on top) at location, or Nothing.
        ''' </summary>
        Public Function FindField(ByVal location As Point) As CField
            For i As Integer = Me.Fields.Count - 1 To 0 Step -1
                If Me.Fields(i).ClipRect.Contains(location) Then Return Me.Fields(i)
            Next
            Return Nothing
        End Function

        Public Function FindField(ByVal field As UTable.CField) As CField
            For i As Integer = Me.Fields.Count - 1 To 0 Step -1
                If Me.Fields(i).Field Is field Then Return Me.Fields(i)
            Next
            Return Nothing
        End Function

        Public Sub Clear()
            Me.Fields.Clear()
            Me.Cols.Clear()
            Me.FocusField = Nothing
        End Sub
    End Class
#End Region

#Region "layout"
    ''' <summary>
    ''' Brings the column metrics and the contents' layout up to date where they were marked
    ''' invalid, then the scroll bars. LayoutUpdating is raised first, while the flags still show
    ''' what changed.
    ''' </summary>
    Public Sub UpdateLayout()
        ensureBackBuffer()
        RaiseEvent LayoutUpdating(Me)
        If LayoutCacheInvalid OrElse LayoutCache.SelectableCols Is Nothing Then
            updateLayoutCache()
            LayoutCacheInvalid = False
        End If
        For Each c As CContent In New CContent() {HeaderContent, Content, FooterContent}
            If c.LayoutCacheInvalid OrElse c.LayoutCache.SelectableRows Is Nothing Then
                c.updateLayoutCache()
                c.LayoutCacheInvalid = False
            End If
        Next
        updateScrollBars(False)
    End Sub

    ''' <summary>
    ''' Shows a bar only while its content does not fit; showing one bar narrows the room of the
    ''' other, so the sizes are worked out twice.
    ''' </summary>
    Private Sub updateScrollBars(ByVal always As Boolean)
        If HeaderContent Is Nothing OrElse LayoutCache.SelectableCols Is Nothing Then Return
        Using RenderBlock()
            For i As Integer = 0 To 1
                showScrollBar(VScrollBar, Content.LayoutCache.RowsSize, contentRowSize(), False, False)
                showScrollBar(HScrollBar, LayoutCache.ColsSize - LayoutCache.FixedColsSize, contentColSize() - LayoutCache.FixedColsSize, False, False)
            Next
            _updateScrollbars()
        End Using
    End Sub
#End Region

#Region "render"
    ''' <summary>
    ''' Draws header, content and footer into the back buffer, each area clipped, the scrolled
    ''' columns first and the fixed columns over them, and records what was drawn in RenderCache.
    ''' Nothing is drawn while a render block is open.
    ''' </summary>
    Public Sub Render()
        If _RenderBlock IsNot Nothing OrElse render_flg OrElse HeaderContent Is Nothing Then Return
        render_flg = True
        Try
            UpdateLayout()
            Dim g As Graphics = BackBuffer.Graphics
            g.ResetClip()
            g.Clear(Me.BackColor)
            RenderCache.Clear()

            Dim hh As Integer = HeaderContent.LayoutCache.RowsSize
            Dim fh As Integer = FooterContent.LayoutCache.RowsSize
            Dim cw As Integer = contentColSize()
            Dim ch As Integer = Math.Max(contentRowSize(), 0)
            renderContent(g, Content, New Rectangle(0, hh, cw, ch), hh - VScrollBar.Value, Setting.ContentBackColor)
            renderContent(g, HeaderContent, New Rectangle(0, 0, cw, hh), 0, Setting.HeaderContentBackColor)
            renderContent(g, FooterContent, New Rectangle(0, hh + ch, cw, fh), hh + ch, Setting.FooterContentBackColor)

            For i As Integer = 0 To Cols.Count - 1
                Dim c As New CRenderCache.CCol()
                If Cols(i).Visible Then
                    Dim x As Integer = Cols.GetLocation(i)
                    If i >= FixedCols Then x -= HScrollBar.Value
                    c.From = x
                    c.To = x + Cols(i).Size
                    c.Appeared = c.To > 0 AndAlso c.From < cw AndAlso (i < FixedCols OrElse c.To > LayoutCache.FixedColsSize)
                End If
                RenderCache.Cols.Add(c)
            Next
            If FocusField IsNot Nothing Then
                RenderCache.FocusField = RenderCache.FindField(FocusField)
            End If
        Finally
            render_flg = False
        End Try
        Me.Invalidate()
        RenderFin()
    End Sub

    Private Sub renderContent(ByVal g As Graphics, ByVal c As CContent, ByVal area As Rectangle, ByVal top_row As Integer, ByVal backColor As Color)
        If area.Width <= 0 OrElse area.Height <= 0 Then Return
        Dim fixedSize As Integer = Math.Min(LayoutCache.FixedColsSize, area.Width)
        c.RenderingRect = New Rectangle(area.X + fixedSize, area.Y, area.Width - fixedSize, area.Height)
        g.SetClip(area)
        Using b As New SolidBrush(If(backColor.IsEmpty, Me.BackColor, backColor))
            g.FillRectangle(b, area)
        End Using
        If c.Visible Then
            g.SetClip(c.RenderingRect)
            c.render(g, top_row, -HScrollBar.Value, area.Bottom, False)
            If FixedCols > 0 AndAlso fixedSize > 0 Then
                g.SetClip(New Rectangle(area.X, area.Y, fixedSize, area.Height))
                c.render(g, top_row, 0, area.Bottom, True)
                g.SetClip(area)
                Using p As Pen = CBorder.createPen(Setting.FixedColBorderColor, Setting.FixedColBorderStyle)
                    If p IsNot Nothing Then g.DrawLine(p, fixedSize - 1, area.Top, fixedSize - 1, area.Bottom)
                End Using
            End If
        End If
        g.ResetClip()
    End Sub

    ''' <summary>
    ''' The back buffer is also what field sizes are measured with, so one exists before the
    ''' control has a window: then it draws into a bitmap, until the window is made or resized.
    ''' </summary>
    Private Sub ensureBackBuffer()
        If BackBuffer IsNot Nothing Then Return
        If IsHandleCreated AndAlso Width > 0 AndAlso Height > 0 Then
            BackBuffer = BufferedGraphicsManager.Current.Allocate(Me.CreateGraphics(), Me.ClientRectangle)
        Else
            BackBuffer = BufferedGraphicsManager.Current.Allocate(Graphics.FromImage(New Bitmap(1, 1)), New Rectangle(0, 0, Math.Max(Width, 1), Math.Max(Height, 1)))
        End If
    End Sub

    Protected Overrides Sub OnHandleCreated(ByVal e As EventArgs)
        MyBase.OnHandleCreated(e)
        If Width > 0 AndAlso Height > 0 Then
            BackBuffer = BufferedGraphicsManager.Current.Allocate(Me.CreateGraphics(), Me.ClientRectangle)
        End If
    End Sub

    ''' <summary>
    ''' Called after each finished Render, for subclasses.
    ''' </summary>
    Protected Overridable Sub RenderFin()
    End Sub

    Protected Overrides Sub OnPaintBackground(ByVal pevent As PaintEventArgs)
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        If BackBuffer Is Nothing Then Render()
        If BackBuffer IsNot Nothing Then BackBuffer.Render(e.Graphics)
        MyBase.OnPaint(e)
    End Sub
#End Region

    Partial Public Class CBorder
        ''' <summary>
        ''' Nothing for an unset or transparent colour or an unset style, so that line is not drawn.
        ''' </summary>
        Friend Shared Function createPen(ByVal color As Color, ByVal style As EBorderStyle) As Pen
            If color.IsEmpty OrElse color.A = 0 OrElse style = EBorderStyle.NONE Then Return Nothing
            Dim p As New Pen(color)
            Select Case style
                Case EBorderStyle.DOT
                    p.DashStyle = DashStyle.Dot
                Case EBorderStyle.DASH
                    p.DashStyle = DashStyle.Dash
                Case EBorderStyle.DASHDOT
                    p.DashStyle = DashStyle.DashDot
                Case EBorderStyle.DASHDOTDOT
                    p.DashStyle = DashStyle.DashDotDot
                Case EBorderStyle.BOLD
                    p.Width = 2
            End Select
            Return p
        End Function
    End Class

End Class

''' <summary>
''' The table's scroll bars; they never take the focus from the table.
''' </summary>
Public Class CVScrollBar
    Inherits System.Windows.Forms.VScrollBar
    Public Sub New()
        SetStyle(ControlStyles.Selectable, False)
    End Sub
End Class

Public Class CHScrollBar
    Inherits System.Windows.Forms.HScrollBar
    Public Sub New()
        SetStyle(ControlStyles.Selectable, False)
    End Sub
End Class

''' <summary>
''' Marks the focused field with a frame inside its cell.
''' </summary>
Public Class CFocusDecorator
    Implements IFieldDecorator

    Public Color As Color = Color.Black

    Public Sub RenderBackground(ByVal g As Graphics, ByVal field As CField, ByVal rect As Rectangle) Implements IFieldDecorator.RenderBackground
    End Sub

    Public Sub RenderForeground(ByVal g As Graphics, ByVal field As CField, ByVal rect As Rectangle) Implements IFieldDecorator.RenderForeground
        If rect.Width < 4 OrElse rect.Height < 4 Then Return
        Using p As New Pen(Me.Color, 2)
            g.DrawRectangle(p, rect.X + 1, rect.Y + 1, rect.Width - 3, rect.Height - 3)
        End Using
    End Sub
End Class
