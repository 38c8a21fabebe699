' Represents one grid line of the table. A grid built with a table is a column, whose Index comes
' from Table.Cols. A grid built with a record is a row, whose Index comes from Record.Rows. Size
' is clamped by SizeMin and SizeMax, and a size of 0 means the table default. Changing Size or
' Visible invalidates the layout cache of the table or of the top-level content. CRegion marks a
' rectangular block of cells, and GetRectangle turns a region into pixel bounds.
Imports System.Drawing

Partial Public Class UTable
    Partial Public Class CGrid
        Public Table As UTable = Nothing
        Public Record As CRecord = Nothing
        Public Content As CContent = Nothing

        ''' <summary>
        ''' 0 means no limit. See Regularize.
        ''' </summary>
        Public SizeMax As Integer = 0
        Public SizeMin As Integer = 0
        Public UserResizable As EAllow = EAllow.DEFAULT
        Public UserAdjustable As EAllow = EAllow.DEFAULT

        Public Sub New()
        End Sub

        Public Sub New(ByVal table As UTable)
            Me.Table = table
            Me.Record = Nothing
            Me.Content = Nothing
        End Sub

        Public Sub New(ByVal record As CRecord)
            Me.Table = Nothing
            Me.Record = record
            Me.Content = record.TopLevelContent()
        End Sub

        ''' <summary>
        ''' Builds a row for a new record using an existing row as a template. Assigning Size goes
        ''' through the property, so an unset template size is stored as its resolved default value.
        ''' </summary>
        Public Sub New(ByVal grid As CGrid, ByVal record As CRecord)
            Me.Table = Nothing
            Me.Record = record
            Me.Content = record.TopLevelContent()
            Me.SizeMin = grid.SizeMin
            Me.SizeMax = grid.SizeMax
            Me.UserResizable = grid.UserResizable
            Me.UserAdjustable = grid.UserAdjustable
            Me.Visible = grid.Visible
            Me.Size = grid.Size
        End Sub

        Public Class CPoint
            Public Row, Col As Integer
            Public Sub New()
                Me.New(0, 0)
            End Sub

            Public Sub New(ByVal row As Integer, ByVal col As Integer)
                Me.Row = row
                Me.Col = col
            End Sub

        End Class

        Public Class CSize
            Public Row, Col As Integer
            Public Sub New()
                Me.New(0, 0)
            End Sub

            Public Sub New(ByVal row As Integer, ByVal col As Integer)
                Me.Row = row
                Me.Col = col
            End Sub

        End Class


        Partial Public Class CRegion
            Public Row, Col As Integer
            Public Rows, Cols As Integer
            Public Sub New()
                Me.New(0, 0)
            End Sub

            ''' <summary>
            ''' A region created with only a position always covers exactly one cell (1 row by 1
            ''' column).
            ''' </summary>
            Public Sub New(Optional ByVal row As Integer = 0, Optional ByVal col As Integer = 0)
                Me.New(row, col, 1, 1)
            End Sub

            Public Function Clone() As CRegion
                Return New CRegion() With {.Row = Me.Row, .Col = Me.Col, .Rows = Me.Rows, .Cols = Me.Cols}
            End Function

            Public Sub New(ByVal row As Integer, ByVal col As Integer, ByVal rows As Integer, ByVal cols As Integer)
                Me.Row = row
                Me.Col = col
                Me.Rows = rows
                Me.Cols = cols
            End Sub

            ''' <summary>
            ''' Both bounds are inclusive, using BottomRow and RightCol.
            ''' </summary>
            Public Function Contains(ByVal point As CPoint) As Boolean
                Return point.Row >= Me.Row And point.Row <= Me.BottomRow() _
                    And point.Col >= Me.Col And point.Col <= Me.RightCol()
            End Function

            Public Function Point() As CPoint
                Return New CPoint(Me.Row, Me.Col)
            End Function

        End Class

        ''' <summary>
        ''' Returns an empty Rectangle when the region spans zero height or zero width, for example
        ''' over hidden grids. Otherwise the origin is offset by top_row and top_col, which are the
        ''' scroll or drawing offsets.
        ''' </summary>
        Public Shared Function GetRectangle(ByVal cols As CGrids, ByVal rows As CGrids _
            , ByVal region As CGrid.CRegion, ByVal top_row As Integer, ByVal top_col As Integer) As Rectangle
            Dim SizeV As Integer = rows.GetSize(region.Row, region.Rows)
            If SizeV = 0 Then
                Return New Rectangle()
            End If

            Dim SizeH As Integer = cols.GetSize(region.Col, region.Cols)
            If SizeH = 0 Then
                Return New Rectangle()
            End If
            Dim r As Integer = top_row + rows.GetLocation(region.Row)
            Dim c As Integer = top_col + cols.GetLocation(region.Col)
            Return New Rectangle(c, r, SizeH, SizeV)
        End Function

        '#Size@CGrid
        Private _Size As Integer = 0

        ''' <summary>
        ''' A column with no explicit size falls back to DefaultGridSize.Col and a row falls back to
        ''' DefaultGridSize.Row. A grid attached to neither reports 0.
        ''' </summary>
        Public Property Size() As Integer
            Get
                'Size = 0 ならデフォルトサイズを返す
                If Me._Size = 0 Then
                    If Me.Table IsNot Nothing Then
                        Return Me.Table.DefaultGridSize.Col
                    Else
                        If Me.Content IsNot Nothing Then
                            Return Me.Content.Table.DefaultGridSize.Row
                        Else
                            Return 0
                        End If
                    End If
                Else
                    Return Me._Size
                End If
            End Get
            Set(ByVal value As Integer)
                ' Clamped values of 0 or less are ignored, so a stored size can never go back to
                ' "default" through this setter.
                Dim v As Integer = Me.Regularize(value)
                If v > 0 Then
                    Me._Size = v
                    Me.update()
                End If
            End Set
        End Property

        Private _Visible As Boolean = True
        Public Property Visible() As Boolean
            Get
                Return _Visible
            End Get
            Set(ByVal value As Boolean)
                Me._Visible = value
                Me.update()
            End Set
        End Property

        ''' <summary>
        ''' Example: with SizeMin 20 and SizeMax 100, 10 becomes 20, 150 becomes 100, and 50 stays
        ''' 50. A bound of 0 is not applied.
        ''' </summary>
        Public Function Regularize(ByVal size As Integer) As Integer
            If Me.SizeMin > 0 Then
                If size < Me.SizeMin Then
                    Return Me.SizeMin
                End If
            End If

            If Me.SizeMax > 0 Then
                If size > Me.SizeMax Then
                    Return Me.SizeMax
                End If
            End If

            Return size
        End Function

        ''' <summary>
        ''' Marks the layout as invalid inside a render block. For a row it invalidates the
        ''' top-level content's cache, because row sizes shift every record below.
        ''' </summary>
        Private Sub update()
            If Me.Table IsNot Nothing Then
                Using Me.Table.RenderBlock()
                    Me.Table.LayoutCacheInvalid = True
                End Using
            Else
                If Me.Content IsNot Nothing Then
                    Using Me.Content.Table.RenderBlock()
                        Me.Content.TopLevelContent().LayoutCacheInvalid = True
                    End Using
                End If
            End If

        End Sub

        Public Function Index() As Integer
            If Me.Table IsNot Nothing Then
                Return Me.Table.Cols.IndexOf(Me)
            Else
                Return Me.Record.Rows.IndexOf(Me)
            End If
        End Function

    End Class


End Class
