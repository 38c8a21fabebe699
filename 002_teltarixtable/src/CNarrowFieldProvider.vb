' Provides three column kinds for the table: a toggle cell that shows or hides a record's child
' rows, a tree cell that draws dotted hierarchy lines around that same toggle, and a text-input
' cell. The toggle's value is read from and written to Record.Child.Visible through
' CNarrowChildField, so changing the value changes child visibility rather than stored data. The
' tree provider reuses the child provider's field and initialization. It overrides drawing, toggle
' placement and sizing by splitting the cell into one column per nesting level, counted by walking
' the ChildRecordProvider chain.
Imports System
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

'
'   子があることを示すアイコン
'
Public Class CNarrowChildFieldProvider
    Inherits CFieldProvider

    Public Sub New()
        MyClass.New(Nothing)
    End Sub

    Public Sub New(ByVal caption As String)
        MyBase.New(caption)
    End Sub

    Public Overrides Function CreateField() As UTable.CField
        Return New CNarrowChildField()
    End Function

    Public Overrides Sub FieldInitialize(ByVal field As UTable.CField)
        SetToggle(field)
    End Sub

    Protected Overrides Sub renderForeground(ByVal g As Graphics, ByVal field As UTable.CField, ByVal s As UTable.CDynamicSetting, ByVal rect As System.Drawing.Rectangle, ByVal alter As Boolean)
        ' The first flag is the expanded state from rawValue; the second tells RenderNarrowChild
        ' whether any child rows exist at all.
        RenderNarrowChild(g, getToggleRect(field, rect, 0), CBool(field.Value), field.Record.Child IsNot Nothing AndAlso field.Record.Child.Records.Count > 0)
    End Sub

    Public Overrides Function GetAdjustSize(ByVal g As Graphics, ByVal field As UTable.CField, ByVal colFix As Boolean) As Size
        ' A fixed square of the toggle size plus 8 pixels of padding, independent of the field's
        ' content.
        Return New Size(TOGGLERECT_SIZE + 8, TOGGLERECT_SIZE + 8)
    End Function

    ''' <summary>
    ''' The value is child visibility rather than data, so it is kept out of undo; the clipboard
    ''' likewise yields an empty string and ignores pastes.
    ''' </summary>
    Public Overrides Function UndoEnabled() As Boolean
        Return False
    End Function

    Public Overrides Property Clipboard(ByVal field As UTable.CField) As String
        Get
            Return ""
        End Get
        Set(ByVal value As String)
        End Set
    End Property

    Public Class CNarrowChildField
        Inherits UTable.CField

        Protected Overrides Property rawValue() As Object
            Get
                ' Reads as expanded only when a child with at least one record exists, so an empty
                ' child reads False even if its Visible is True.
                If Record.Child IsNot Nothing AndAlso Record.Child.Records.Count > 0 Then
                    Return Record.Child.Visible
                Else
                    Return False
                End If
            End Get
            Set(ByVal value As Object)
                ' Writes still reach an empty child, which then reads back False until records are
                ' added.
                If Record.Child IsNot Nothing Then
                    Record.Child.Visible = CBool(value)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Left empty so clearing the cell never expands or collapses children.
        ''' </summary>
        Public Overrides Sub Clear()
        End Sub
    End Class
End Class

'
'   階層構造を示すアイコン
'
Public Class CNarrowTreeFieldProvider
    Inherits CNarrowChildFieldProvider

    Public Sub New()
        MyClass.New(Nothing)
    End Sub

    Public Sub New(ByVal caption As String)
        MyBase.New(caption)
    End Sub

    Public Overrides Sub SetBorder(ByVal field As UTable.CField, ByVal border As UTable.CBorder, ByVal merged As Boolean)
        ' Only the LEFT and RIGHT bits of BorderLine are passed on; any other border flags are
        ' dropped for this column.
        SetFieldBorder(field, border, merged, BorderLine And (EBorder.LEFT Or EBorder.RIGHT))
    End Sub

    Protected Overrides Sub renderForeground(ByVal g As Graphics, ByVal field As UTable.CField, ByVal s As UTable.CDynamicSetting, ByVal rect As System.Drawing.Rectangle, ByVal alter As Boolean)
        Dim levelMax As Integer = getLevelMax(field)
        Dim level As Integer = field.Content().Level()
        Dim cell_width As Integer = CInt(rect.Width / levelMax)

        ' 子のあることを示す Toggle
        If level < levelMax - 1 Then
            ' The toggle is drawn only when a deeper provider level exists below this record's
            ' level.
            RenderNarrowChild(g, getToggleRect(field, rect, 0), CBool(field.Value), field.Record.Child IsNot Nothing AndAlso field.Record.Child.Records.Count > 0)
        End If

        ' Visits every column boundary but the last: i below level-1 continues ancestor lines, i =
        ' level-1 draws this row's elbow, and i = level runs a line right from the toggle.
        For i As Integer = 0 To levelMax - 1 - 1
            If i < level - 1 Then

                ' An ancestor's line continues only while the ancestor at level i+1 still has
                ' later siblings.
                If Not isLastRecord(field, i) Then
                    Dim x As Integer = rect.Left + cell_width * (i + 1)
                    Using pen As New Pen(Color.Gray)
                        pen.DashStyle = DashStyle.Dot
                        g.DrawLine(pen, x, rect.Top, x, rect.Bottom)
                    End Using
                End If

            ElseIf i = level - 1 Then

                Dim x As Integer = rect.Left + cell_width * (i + 1)
                ' Stops half a toggle short of the next boundary, which is the left edge of this
                ' row's toggle.
                Dim x2 As Integer = CInt(x + cell_width - TOGGLERECT_SIZE / 2)
                Dim y As Integer = CInt(rect.Top + rect.Height / 2)
                Using pen As New Pen(Color.Gray)
                    pen.DashStyle = DashStyle.Dot
                    g.DrawLine(pen, x, y, x2, y)

                    ' The last sibling gets an L-shaped elbow ending at mid-height; other siblings
                    ' get a full-height line that reaches the next sibling.
                    If Not isLastRecord(field, i) Then
                        g.DrawLine(pen, x, rect.Top, x, rect.Bottom)
                    Else
                        g.DrawLine(pen, x, rect.Top, x, y)
                    End If
                End Using

            ElseIf i = level Then

                Using penNormal As New Pen(Color.Gray)
                    penNormal.DashStyle = DashStyle.Dot
                    Dim y As Integer = CInt(rect.Top + rect.Height / 2)
                    Dim x1 As Integer = CInt(rect.Left + cell_width * (i + 1) + TOGGLERECT_SIZE / 2)
                    Dim x2 As Integer = rect.Right - 4
                    g.DrawLine(penNormal, x1, y, x2, y)
                    ' When expanded, a line drops from below the toggle to the bottom edge, on the
                    ' same x as the first child's elbow.
                    If CBool(field.Value) Then
                        Dim x3 As Integer = rect.Left + cell_width * (i + 1)
                        Dim y3 As Integer = CInt(rect.Top + rect.Height / 2 + TOGGLERECT_SIZE / 2)
                        Dim y4 As Integer = rect.Bottom
                        g.DrawLine(penNormal, x3, y3, x3, y4)
                    End If
                End Using
            End If
        Next i
    End Sub

    Protected Overrides Function getToggleRect(ByVal field As UTable.CField, ByVal rect As Rectangle, ByVal w As Integer) As Rectangle
        Dim levelMax As Integer = getLevelMax(field)
        Dim level As Integer = field.Content().Level()
        If levelMax > level Then
            ' Example: Width 60, levelMax 3, level 1 gives 60/3*2 = 40, so the toggle is centred
            ' 40 pixels in, on the boundary between the second and third columns.
            Dim cell_width As Integer = CInt(rect.Width / levelMax * (level + 1))
            Dim size As Integer = TOGGLERECT_SIZE + w
            Return New Rectangle(CInt(rect.Left + cell_width - size / 2), CInt(rect.Top + rect.Height / 2 - size / 2), size, size)
        Else
            ' Returns an empty rectangle when the record sits at or beyond the deepest provider
            ' level.
            Return New Rectangle(0, 0, 0, 0)
        End If
    End Function

    Private Shared Function getLevelMax(ByVal field As UTable.CField) As Integer
        ' Without a record provider the cell counts as one level, which keeps levelMax at least 1
        ' for the divisions by it.
        If field.TopLevelContent().RecordProvider Is Nothing Then
            Return 1
        End If
        Dim levelMax As Integer = 0
        Dim rp As UTable.CRecordProvider = field.TopLevelContent().RecordProvider
        ' Counts providers from the top down, so top, child and grandchild providers give 3.
        Do While rp IsNot Nothing
            levelMax += 1
            rp = rp.ChildRecordProvider
        Loop
        Return levelMax
    End Function

    Private Shared Function isLastRecord(ByVal field As UTable.CField, ByVal l As Integer) As Boolean
        Dim r As UTable.CRecord = field.Record
        Dim level As Integer = r.Content.Level()
        ' Climbs parents until it reaches the record whose content is at level l+1, the ancestor
        ' that owns column l's line; when l = level-1, no climb happens.
        While l + 1 < level
            level -= 1
            r = r.Content.ParentRecord
        End While

        ' The record is last when its index is the final position in its own content's record
        ' list.
        Return r.Index() = r.Content.Records.Count - 1
    End Function

    Public Overrides Function GetAdjustSize(ByVal g As Graphics, ByVal field As UTable.CField, ByVal colFix As Boolean) As Size
        Dim levelMax As Integer = getLevelMax(field)
        ' The width grows by one toggle per nesting level.
        Return New Size(TOGGLERECT_SIZE * levelMax + 8, TOGGLERECT_SIZE + 8)
    End Function
End Class

'
'   入力フィールド
'
Public Class CTextFieldProvider
    Inherits CFieldProvider

    Private _imeMode As System.Windows.Forms.ImeMode

    Public Sub New()
        MyClass.New(Nothing)
    End Sub

    Public Sub New(ByVal caption As String)
        ' Defaults to NoControl, leaving the IME state unchanged.
        MyClass.New(caption, System.Windows.Forms.ImeMode.NoControl)
    End Sub

    Public Sub New(ByVal caption As String, ByVal imeMode As System.Windows.Forms.ImeMode)
        MyBase.New(caption)
        _imeMode = imeMode
    End Sub

    Public Overrides Function CreateEditor() As teltarix.table.IEditor
        Return New CTextBoxEditor()
    End Function

    Public Overrides Function ImeMode() As System.Windows.Forms.ImeMode
        Return _imeMode
    End Function
End Class
