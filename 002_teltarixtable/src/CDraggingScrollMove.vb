' Converts a mouse position during a drag into per-tick scroll steps. Each axis gets 0 inside the
' body, ±1 just past an edge, and ±10 more than THRESHOLD pixels beyond it.
Imports System.Windows.Forms
Imports System.Drawing
Partial Public Class UTable

    Private Class CDraggingScrollMove
        Public dx As Integer = 0
        Public dy As Integer = 0
        Const THRESHOLD As Integer = 80
        Public Sub Update(ByVal table As UTable, ByVal location As Point)

            ' Example: X = -30 gives dx -1, while X = -100 (past -80) gives dx -10.
            If location.X < -CDraggingScrollMove.THRESHOLD Then
                Me.dx = -10
            ElseIf location.X < 0 Then
                Me.dx = -1
            ElseIf location.X > table.Width + CDraggingScrollMove.THRESHOLD Then
                Me.dx = 10
            ElseIf location.X > table.Width Then
                Me.dx = 1
            Else
                Me.dx = 0
            End If

            ' The top edge is the bottom of the header rows and the bottom edge is the top of the
            ' footer rows, so hovering over the header or footer already scrolls.
            If location.Y < table.HeaderContent.LayoutCache.RowsSize - CDraggingScrollMove.THRESHOLD Then
                dy = -10
            ElseIf location.Y < table.HeaderContent.LayoutCache.RowsSize Then
                Me.dy = -1
            ElseIf location.Y > table.Height - table.FooterContent.LayoutCache.RowsSize + CDraggingScrollMove.THRESHOLD Then
                Me.dy = 10
            ElseIf location.Y > table.Height - table.FooterContent.LayoutCache.RowsSize Then
                Me.dy = 1
            Else
                Me.dy = 0
            End If

        End Sub
    End Class


End Class
