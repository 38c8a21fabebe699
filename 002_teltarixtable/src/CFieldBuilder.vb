''' <summary>
''' Keeps a Row/Col cursor on a layout grid and hands out CRegion rectangles for placing fields,
''' along with shorthand factories for field providers. Next returns a region at the cursor and
''' advances the cursor along the orientation. Skip advances without producing a region, and Break
''' starts a new line. Skip and Break return the builder itself so calls can be chained.
''' </summary>
Public Class CFieldBuilder
    Public Enum EOrientation
        COL
        ROW
    End Enum

    Public Orientation As EOrientation
    Public Row As Integer = 0
    Public Col As Integer = 0

    Sub New(Optional ByVal orientation As EOrientation = EOrientation.COL)
        Me.Orientation = orientation
    End Sub

    ''' <summary>
    ''' In COL orientation, step is the width and dig is the height. At Row 0, Col 2, Next(3)
    ''' returns rows 1, cols 3 starting at (0,2) and leaves Col at 5. ROW swaps these roles.
    ''' </summary>
    Function [Next](Optional ByVal [step] As Integer = 1, Optional ByVal dig As Integer = 1) As UTable.CGrid.CRegion
        Dim ret As UTable.CGrid.CRegion = Nothing
        Select Case Orientation
            Case EOrientation.COL
                ret = New UTable.CGrid.CRegion(Row, Col, dig, [step])
            Case EOrientation.ROW
                ret = New UTable.CGrid.CRegion(Row, Col, [step], dig)
        End Select
        Skip([step])
        Return ret
    End Function

    Function Skip(Optional ByVal [step] As Integer = 1) As CFieldBuilder
        Select Case Orientation
            Case EOrientation.COL
                Col += [step]
            Case EOrientation.ROW
                Row += [step]
        End Select
        Return Me
    End Function

    ''' <summary>
    ''' In COL orientation this resets Col to 0 and moves down exactly one row, even if an earlier
    ''' Next used a dig greater than 1.
    ''' </summary>
    Function [Break]() As CFieldBuilder
        Select Case Orientation
            Case EOrientation.COL
                Col = 0
                Row += 1
            Case EOrientation.ROW
                Row = 0
                Col += 1
        End Select
        Return Me
    End Function

    ''' <summary>
    ''' Neither reads nor moves the cursor; the region comes only from the arguments.
    ''' </summary>
    Function Region(Optional ByVal row As Integer = 0, Optional ByVal col As Integer = 0, Optional ByVal rows As Integer = 1, Optional ByVal cols As Integer = 1)
        Return New UTable.CGrid.CRegion(row, col, rows, cols)
    End Function

    ''' <summary>
    ''' Each call constructs a new provider, and these factory methods do not touch the cursor.
    ''' </summary>
    Function Field(Optional ByVal caption As String = Nothing) As IFieldProvider
        Return New CFieldProvider(caption)
    End Function

    Function [Const](Optional ByVal caption As String = Nothing, Optional ByVal value As String = Nothing) As IFieldProvider
        Return New CConstFieldProvider(caption, value)
    End Function

    Function Text(Optional ByVal caption As String = Nothing) As IFieldProvider
        Return New CTextFieldProvider(caption)
    End Function

    Function Check(Optional ByVal caption As String = Nothing) As IFieldProvider
        Return New CCheckFieldProvider(caption)
    End Function

    Function NarrowChild(Optional ByVal caption As String = Nothing) As IFieldProvider
        Return New CNarrowChildFieldProvider(caption)
    End Function

    Function Caption(Optional ByVal _caption As String = Nothing, _
                     Optional ByVal userSortable As UTable.CGlobalSetting.ESortable = UTable.CGlobalSetting.ESortable.DEFAULT, _
                     Optional ByVal draggable As Boolean = False) As IFieldProvider
        Return New CCaptionFieldProvider(_caption, userSortable, draggable)
    End Function

    Function Button(Optional ByVal caption As String = Nothing, Optional ByVal defaultValue As String = Nothing) As IFieldProvider
        Return New CButtonFieldProvider(caption, defaultValue)
    End Function
End Class
