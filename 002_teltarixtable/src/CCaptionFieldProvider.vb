Imports System.Drawing

''' <summary>
''' A caption cell: drawn in the caption colours and style, not focusable. With no value it shows
''' its Caption. A left press and release on a caption of the header sorts the content by the
''' caption's field when sorting is allowed (a press on a column border resizes instead and never
''' reaches the caption); a draggable caption drags its record.
''' </summary>
Public Class CCaptionFieldProvider
    Inherits CFieldProvider

    Public UserSortable As EAllow = EAllow.DEFAULT
    Private _Draggable As Boolean = False

    Public Sub New()
        Me.New(Nothing)
    End Sub

    Public Sub New(ByVal caption As String)
        Me.New(caption, False)
    End Sub

    Public Sub New(ByVal caption As String, ByVal draggable As Boolean)
        MyBase.New(caption)
        _Draggable = draggable
    End Sub

    Public Sub New(ByVal caption As String, ByVal userSortable As CGlobalSetting.ESortable, ByVal draggable As Boolean)
        Me.New(caption, draggable)
        Me.UserSortable = CType(userSortable, EAllow)
    End Sub

    ''' <summary>
    ''' The header caption for a field: the field provider's caption, sortable as the description
    ''' says.
    ''' </summary>
    Public Shared Function FromDesc(ByVal desc As CFieldDesc) As IFieldProvider
        Dim p As New CCaptionFieldProvider(desc.Provider.Caption)
        p.UserSortable = desc.UserSortable
        Return p
    End Function

    Public Overrides Function Focusable() As Boolean
        Return False
    End Function

    Public Overrides Function UndoEnabled() As Boolean
        Return False
    End Function

    Public Overrides Function Draggable() As Boolean
        Return _Draggable
    End Function

    Public Overrides Sub FieldInitialize(ByVal field As CField)
        AddHandler field.MouseUp, AddressOf _MouseUp
    End Sub

    Protected Function captionText(ByVal field As CField) As String
        If field.Value Is Nothing Then Return Me.Caption
        Return formatValue(field.Value)
    End Function

    Protected Overrides Sub renderBackground(ByVal g As Graphics, ByVal field As CField, ByVal s As CDynamicSetting, ByVal rect As Rectangle, ByVal alter As Boolean)
        RenderCaptionBackgroudRect(g, rect, CaptionBackColor(field, s, field.Record Is field.Table.DraggingRecord), s.CaptionStyle)
    End Sub

    Protected Overrides Sub renderForeground(ByVal g As Graphics, ByVal field As CField, ByVal s As CDynamicSetting, ByVal rect As Rectangle, ByVal alter As Boolean)
        Dim text As String = captionText(field)
        If String.IsNullOrEmpty(text) Then Return
        RenderCaptionValue(g, field, field.Table.SortState, CreateValueRect(rect, s, field.TopLevelContent.RenderingRect), text, _
            CaptionForeColor(field, s, field.Record Is field.Table.DraggingRecord), s.CaptionFont, s.GetStringFormat)
    End Sub

    Public Overrides Function GetAdjustSize(ByVal g As Graphics, ByVal field As CField, ByVal colFix As Boolean) As Size
        Dim s As CDynamicSetting = field.DynamicSetting
        Dim w As Integer = 100000
        If colFix Then w = field.GetRectangle.Width
        Dim sz As Size = g.MeasureString(captionText(field), s.CaptionFont, w, s.GetStringFormat).ToSize
        ' Room for the sort mark.
        Return New Size(sz.Width + 16, sz.Height + 4)
    End Function

    Public Overrides Sub SetBorder(ByVal field As CField, ByVal border As CBorder, ByVal merged As Boolean)
        SetCaptionBorder(field, border, merged, BorderLine)
    End Sub

    Public Overrides Property Clipboard(ByVal field As CField) As String
        Get
            Return If(captionText(field), "")
        End Get
        Set(ByVal v As String)
        End Set
    End Property

    ''' <summary>
    ''' Sortable is the provider's setting, else the description's, else the table's.
    ''' </summary>
    Public Function Sortable(ByVal field As CField) As Boolean
        Dim a As EAllow = Me.UserSortable
        If a = EAllow.DEFAULT AndAlso field.Desc IsNot Nothing Then a = field.Desc.UserSortable
        If a = EAllow.DEFAULT Then a = field.Table.Setting.UserSortable
        Return a = EAllow.ALLOW
    End Function

    ''' <summary>
    ''' Sorts ascending, or descending when the content is already sorted ascending by this
    ''' caption.
    ''' </summary>
    Private Sub _MouseUp(ByVal field As CField, ByVal location As Point, ByVal e As System.Windows.Forms.MouseEventArgs)
        If e.Button <> System.Windows.Forms.MouseButtons.Left OrElse location.X < 0 Then Return
        If field.Content IsNot field.Table.HeaderContent OrElse Not Sortable(field) Then Return
        If field.Table.Editor IsNot Nothing Then Return
        Dim t As UTable = field.Table
        Dim key As Object = UTable.InnerKey(field.Key)
        If t.Content.RecordProvider Is Nothing OrElse Not t.Content.RecordProvider.FieldDescs.ContainsKey(key) Then Return
        Dim order As CSortState.EOrder = CSortState.EOrder.ASCEND
        If t.SortState.Field Is field AndAlso t.SortState.Order = CSortState.EOrder.ASCEND Then order = CSortState.EOrder.DESCEND
        Using t.RenderBlock()
            t.Content.Sort(key, order)
            t.SortState.Field = field
            t.SortState.Order = order
        End Using
    End Sub
End Class
