''' <summary>
''' コンボボックスの項目 (表示名と値)
''' </summary>
Public Class ComboItem
    ''' <summary>表示名</summary>
    Public Property Caption As String
    ''' <summary>値</summary>
    Public Property Value As Object

    Public Sub New(ByVal caption As String, ByVal value As Object)
        Me.Caption = caption
        Me.Value = value
    End Sub

    ''' <summary>
    ''' Returns Caption, so a list control holding ComboItem objects shows the caption while Value
    ''' stays with the item.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Me.Caption
    End Function
End Class
