' Handles scrolling for the UTable control: it sizes and places the vertical and horizontal scroll
' bars, sets their ranges from content and display sizes, reacts to wheel and value changes, and
' scrolls a field or rectangle into view. Every programmatic scroll position goes through
' setScrollValue, which clamps it to the bar's reachable range. A value change triggers Render
' unless _RenderBlock is set. ScrollTo(field) refreshes the layout before reading rectangles, and
' then VScrollTo and HScrollTo compare them against the visible area reported by contentRowSize
' and contentColSize.
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Drawing
#If PocketPC Then

#End If
Partial Public Class UTable
    Inherits Control

#Region "member"



#End Region

#Region "Event"
#End Region

#Region "Content"
#End Region

#Region "Setting"

#End Region

#Region "LayoutCache"
#End Region



#Region "ScrollB"


#End Region

    ''' <summary>
    ''' Descends into the child content of the last record while that child has a last record and
    ''' Setting.VScrollToEdgeLevel exceeds the current level. It returns the EntireRowsSize of the
    ''' deepest record reached, or 0 when the content has no last record. For example, with
    ''' VScrollToEdgeLevel 1 and a start at level 0, it descends at most one level.
    ''' </summary>
    Private Function getLastRowSize_aux(ByVal content As CContent, ByVal level As Integer)
        Dim r As CRecord = content.LayoutCache.LastRecord
        If r IsNot Nothing Then
            If r.Child IsNot Nothing AndAlso r.Child.LayoutCache.LastRecord IsNot Nothing _
            AndAlso Setting.VScrollToEdgeLevel > level Then
                Return getLastRowSize_aux(r.Child, level + 1)
            Else
                Return r.LayoutCache.EntireRowsSize
            End If
        Else
            Return 0
        End If
    End Function

    Private Sub UTable_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged

        Me.updateScrollBars(True)

    End Sub
    ''' <summary>
    ''' When both bars show, each is shortened by ScrollBarWidth so they don't overlap, and the
    ''' placeholder panel fills the corner square between them. Otherwise the panel is hidden and a
    ''' single bar spans its full edge.
    ''' </summary>
    Private Sub _updateScrollbars()

        If VScrollBar.Visible And HScrollBar.Visible Then

            Me.VScrollBar.Size = New System.Drawing.Size(ScrollBarWidth, Me.Height - ScrollBarWidth)
            Me.VScrollBar.Location = New System.Drawing.Point(Me.Width - ScrollBarWidth, 0)

            Me.HScrollBar.Size = New System.Drawing.Size(Me.Width - ScrollBarWidth, ScrollBarWidth)
            Me.HScrollBar.Location = New System.Drawing.Point(0, Me.Height - ScrollBarWidth)

            Me.scrollPlaceHolderPanel.Size = New System.Drawing.Size(ScrollBarWidth, ScrollBarWidth)
            Me.scrollPlaceHolderPanel.Location = New System.Drawing.Point(Me.Width - ScrollBarWidth, Me.Height - ScrollBarWidth)
            Me.scrollPlaceHolderPanel.Visible = True
            Me.scrollPlaceHolderPanel.BackColor = SystemColors.Control

        ElseIf VScrollBar.Visible Then

            VScrollBar.Size = New System.Drawing.Size(ScrollBarWidth, Me.Height)
            VScrollBar.Location = New System.Drawing.Point(Me.Width - ScrollBarWidth, 0)
            Me.scrollPlaceHolderPanel.Visible = False

        ElseIf HScrollBar.Visible Then

            HScrollBar.Size = New System.Drawing.Size(Me.Width, ScrollBarWidth)
            HScrollBar.Location = New System.Drawing.Point(0, Me.Height - ScrollBarWidth)
            Me.scrollPlaceHolderPanel.Visible = False

        Else
            Me.scrollPlaceHolderPanel.Visible = False
        End If

    End Sub
    ''' <summary>
    ''' The range is set only when the content exceeds a positive display size. LargeChange equals
    ''' displaySize so the thumb spans the visible fraction, and SmallChange is one default row. The
    ''' bar is shown if it is needed or always is set, unless hide is set. It is enabled only when
    ''' it is needed and no editor is open.
    ''' </summary>
    Private Sub showScrollBar(ByVal scrollBar As ScrollBar, ByVal entireSize As Integer, ByVal displaySize As Integer, ByVal always As Boolean, ByVal hide As Boolean)

        Dim show As Boolean = False

        If entireSize > displaySize And displaySize > 0 Then

            With scrollBar
                .Minimum = 0
                .Maximum = entireSize
                .LargeChange = displaySize
                .SmallChange = Me.DefaultGridSize.Row
                show = True
            End With

        Else
            scrollBar.Minimum = 0
            scrollBar.Maximum = 0
            'Must set Value after set to 0 because Maximum will be adjusted(bugfix).
            scrollBar.Value = scrollBar.Minimum

        End If

        scrollBar.Visible = ((always Or show)) And Not hide
        scrollBar.Enabled = show And Me.Editor() Is Nothing

    End Sub
    Private Sub VScrollBar_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles VScrollBar.ValueChanged

        ' Rendering is skipped while _RenderBlock is set, so a batch of value changes doesn't
        ' redraw once per change.
        If _RenderBlock Is Nothing Then
            Me.Render()
        End If

    End Sub
    Private Sub ScrollBar_MouseEnter(ByVal sender As Object, ByVal e As EventArgs) Handles VScrollBar.MouseEnter, HScrollBar.MouseEnter

        Me.Cursor = Cursors.Default
    End Sub

    Private Sub HScrollBar_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles HScrollBar.ValueChanged

        If _RenderBlock Is Nothing Then
            Me.Render()

        End If

    End Sub
    Private Sub UTable_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseWheel

        ' The wheel drives the vertical bar when it is enabled, and falls back to the horizontal
        ' bar otherwise.
        If VScrollBar.Enabled Then
            Me.wheelScroll(VScrollBar, e.Delta)
        ElseIf HScrollBar.Enabled Then
            Me.wheelScroll(HScrollBar, e.Delta)
        End If

    End Sub
    Private Sub wheelScroll(ByVal scrollBar As ScrollBar, ByVal delta As Integer)

        Dim scrollValue As Integer = scrollBar.Value
        ' Only the sign of delta is used. For example, with SmallChange 20 and
        ' MouseWheelScrollRows 3, each event moves 60 pixels whatever its magnitude.
        If delta > 0 Then
            scrollValue -= scrollBar.SmallChange * Setting.MouseWheelScrollRows
        Else
            scrollValue += scrollBar.SmallChange * Setting.MouseWheelScrollRows
        End If
        setScrollValue(scrollBar, scrollValue)
    End Sub
    Private Function contentRowSize() As Integer
        Dim scrollbarHeight As Integer = 0
        If HScrollBar.Visible Then
            scrollbarHeight = HScrollBar.Height
        End If
        ' This is the height left for body rows after the header, the footer and a visible
        ' horizontal bar.
        Return Me.Height - (HeaderContent.LayoutCache.RowsSize + FooterContent.LayoutCache.RowsSize) - scrollbarHeight
    End Function
    Private Function contentColSize() As Integer
        Dim vScrollbarWidth As Integer = 0
        If VScrollBar.Visible Then
            vScrollbarWidth = VScrollBar.Width
        End If
        Return Me.Width - vScrollbarWidth
    End Function
    Public Sub SetVScrollValue(ByVal scrollValue As Integer)
        setScrollValue(VScrollBar, scrollValue)
    End Sub
    Public Sub SetHScrollValue(ByVal scrollValue As Integer)
        setScrollValue(HScrollBar, scrollValue)
    End Sub

    Private Sub setScrollValue(ByVal scrollBar As ScrollBar, ByVal scrollValue As Integer)

        ' A disabled bar ignores the request. Maximum - LargeChange + 1 is the highest value
        ' reachable by dragging; for example, Maximum 1000 and LargeChange 300 cap the value at
        ' 701.
        If scrollBar.Enabled Then
            If scrollValue < scrollBar.Minimum Then
                scrollBar.Value = scrollBar.Minimum
            ElseIf scrollValue > scrollBar.Maximum - scrollBar.LargeChange + 1 Then
                scrollBar.Value = scrollBar.Maximum - scrollBar.LargeChange + 1
            Else
                scrollBar.Value = scrollValue
            End If
        End If
    End Sub
    Public Sub ScrollTo(ByVal field As CField)
        If field IsNot Nothing Then

            ' The layout is updated first so the rectangles read below are current.
            UpdateLayout()
            Dim rect As Rectangle = field.GetRectangle
            ' With RECORD units, the record's vertical extent replaces the field's so the whole
            ' record scrolls into view.
            If Me.Setting.ScrollUnit = EScrollUnit.RECORD Then
                Dim recordRect As Rectangle = field.Record.GetRectangle
                rect.Y = recordRect.Y
                rect.Height = recordRect.Height
            End If
            RaiseEvent DecideScrollRect(field, rect)

            ' Fields outside the main content scroll only horizontally.
            If field.TopLevelContent IsNot Me.Content Then
                Me.HScrollTo(rect)
            Else
                Me.ScrollTo(rect)
            End If

        End If

    End Sub
    Public Sub ScrollTo(ByVal rect As Rectangle)
        Me.VScrollTo(rect)
        Me.HScrollTo(rect)

    End Sub
    Public Sub HScrollTo(ByVal rect As Rectangle)

        If rect.Left < LayoutCache.FixedColsSize Then
            'The column partially or totaly hidden by the fixed columns.
            Exit Sub
        End If

        ' scrollValue1 puts the rect's left edge just past the fixed columns, and scrollValue2
        ' puts its right edge at the visible right edge.
        Dim scrollValue1 As Integer = rect.Left - LayoutCache.FixedColsSize
        Dim scrollValue2 As Integer = rect.Right - Me.contentColSize + 1
        If HScrollBar.Value > scrollValue1 Then
            setScrollValue(HScrollBar, scrollValue1)
        ElseIf HScrollBar.Value < scrollValue2 Then
            ' If the rect fits in the scrollable width it is right-aligned, otherwise it is
            ' left-aligned so its start stays visible. For example, with contentColSize 500, fixed
            ' width 100, value 0 and a rect from 600 to 700, scrollValue2 is 201 and 400 is at
            ' least 100, so the value becomes 201.
            If Me.contentColSize - LayoutCache.FixedColsSize >= rect.Width Then
                setScrollValue(HScrollBar, scrollValue2)
            Else
                setScrollValue(HScrollBar, scrollValue1)
            End If
        End If

    End Sub
    Public Sub VScrollTo(ByVal rect As Rectangle)

        ' The vertical logic mirrors the horizontal one but compares rect.Top directly, with no
        ' fixed-row offset. For example, with contentRowSize 300, value 0 and a rect from 400 to
        ' 450, the value becomes 151.
        Dim scrollValue As Integer = rect.Bottom - Me.contentRowSize + 1
        If VScrollBar.Value > rect.Top Then
            setScrollValue(VScrollBar, rect.Top)
        ElseIf VScrollBar.Value < scrollValue Then
            If contentRowSize >= rect.Height Then
                setScrollValue(VScrollBar, scrollValue)
            Else
                setScrollValue(VScrollBar, rect.Top)

            End If
        End If

    End Sub

End Class
