''' <summary>
''' A cell showing a fixed value that no edit, paste or clear changes.
''' </summary>
Public Class CConstFieldProvider
    Inherits CFieldProvider

    Public ConstValue As Object

    Public Sub New(ByVal caption As String, ByVal value As Object)
        MyBase.New(caption)
        Me.ConstValue = value
    End Sub

    ''' <summary>
    ''' Fields of this provider are CConstField, whose value always comes from the provider.
    ''' </summary>
    Public Overrides Function CreateField() As CField
        Return New CConstField()
    End Function

    ''' <summary>
    ''' Undo is off because edits never change the value.
    ''' </summary>
    Public Overrides Function UndoEnabled() As Boolean
        Return False
    End Function

    Public Class CConstField
        Inherits UTable.CField

        Protected Overrides Property rawValue() As Object
            Get
                ' ConstValue is read from the provider on each get, so changing it changes every
                ' field. The empty setter drops any write.
                Return CType(Me.Desc.Provider, CConstFieldProvider).ConstValue
            End Get
            Set(ByVal value As Object)
            End Set
        End Property
    End Class
End Class
