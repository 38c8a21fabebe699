' Hands out grid regions by moving a row and column cursor through a stack of nested layers. A COL
' layer steps across columns and breaks to the next row, while a ROW layer steps down rows and
' breaks to the next column. Ascend pushes a child layer that starts at the parent's cursor, and
' Descend pops it and moves the parent past where the child ended. Every cursor call acts only on
' the top layer.
Imports UTable

Public Class CLayoutBuilder
    Private layers As Stack(Of CLayer)

    Public Sub New()
        Me.New(EOrientation.COL)
    End Sub
    Public Sub New(ByVal orientation As EOrientation)
        Me.layers = New Stack(Of CLayer)()
        Me.layers.Push(New CLayer(orientation))
    End Sub

    Public Function Ascend() As CLayoutBuilder
        Return Me.Ascend(EOrientation.COL)
    End Function
    Public Function Ascend(ByVal orientation As EOrientation) As CLayoutBuilder
        Me.layers.Push(New CLayer(orientation, Me.layers.Peek()))
        Return Me
    End Function

    Public Function Descend() As CLayoutBuilder
        ' Example: a COL parent at (0,0) ascends into a ROW child, which hands out two 2-row
        ' regions and ends at row 4, column 0. Descending then sets the parent's column to 1 and
        ' leaves its row at 0.
        Dim pop As CLayer = Me.layers.Pop()
        Dim top As CLayer = Me.layers.Peek()
        Select Case top.Orientation
            Case EOrientation.COL
                top.Col = pop.Col + 1
            Case EOrientation.ROW
                ' This is one past the child's row cursor, so rows the child broke onto are
                ' not reused.
                top.Row = pop.Row + 1
        End Select
        Return Me
    End Function

    Public Function [Set](ByVal row As Integer, ByVal col As Integer) As CLayoutBuilder
        Dim top As CLayer = Me.layers.Peek()
        top.Row = row
        top.Col = col
        Return Me
    End Function
    Public Function [Next]() As CGrid.CRegion
        Return Me.Next(1, 1)
    End Function
    Public Function [Next](Optional ByVal rows As Integer = 1, Optional ByVal cols As Integer = 1) As CGrid.CRegion
        Dim region As CGrid.CRegion
        Dim top As CLayer

        top = Me.layers.Peek()
        ' Example in a COL layer at row 1, column 2: Next(2, 3) builds the region from those
        ' coordinates and the 2 by 3 size, then moves the cursor to column 5.
        region = New CGrid.CRegion(top.Row, top.Col, rows, cols)
        Select Case top.Orientation
            Case EOrientation.COL
                Me.Skip(cols)
            Case EOrientation.ROW
                Me.Skip(rows)
        End Select
        Return region
    End Function
    Public Function Skip() As CLayoutBuilder
        Return Me.Skip(1)
    End Function
    Public Function Skip(ByVal [step] As Integer) As CLayoutBuilder
        Dim top As CLayer = Me.layers.Peek()
        Select Case top.Orientation
            Case EOrientation.COL
                top.Col += [step]
            Case EOrientation.ROW
                top.Row += [step]
        End Select
        Return Me
    End Function
    Public Function Break() As CLayoutBuilder
        Return Me.Break(1)
    End Function
    Public Function Break(ByVal [step] As Integer) As CLayoutBuilder
        Dim top As CLayer = Me.layers.Peek()
        Select Case top.Orientation
            Case EOrientation.COL
                ' Break resets to 0, not to the column the layer started at when it was ascended.
                top.Col = 0
                top.Row += [step]
            Case EOrientation.ROW
                top.Row = 0
                top.Col += [step]
        End Select
        Return Me
    End Function

    Public Class CLayer
        Public Orientation As EOrientation
        Public Row As Integer = 0
        Public Col As Integer = 0

        Public Sub New(ByVal orientation As EOrientation)
            Me.Orientation = orientation
        End Sub
        Public Sub New(ByVal orientation As EOrientation, ByVal layer As CLayer)
            Me.New(orientation)
            Me.Row = layer.Row
            Me.Col = layer.Col
        End Sub
    End Class

    Public Enum EOrientation
        COL = 0
        ROW = 1
    End Enum

End Class
