' Base for search-button handlers: subclasses implement Search, then report the chosen value in
' one of two ways. They either raise Decided, or use Decide to write it into the owner or into a
' field registered by key.
Imports teltarix.table

''' <summary>サーチボタンに対応するオブジェクト</summary>
Public MustInherit Class CSearchHandlerBase
    Public Owner As IInput

    Public Fields As New Dictionary(Of String, IValue)

    Public MustOverride Sub Search(sender As IInput)

    Public Sub AddField(key As String, value As IValue)
        Me.Fields.Add(key, value)
    End Sub

    Public Sub AddField(input As IInput)
        Me.AddField(input.Schema.FieldName, input)
    End Sub

    Public Event Decided(handler As CSearchHandlerBase, value As Object)

    Public Sub New(owner As IInput)
        Me.Owner = owner
    End Sub

    Public Sub RaiseDecided(value As Object)
        ' Nothing is raised unless CommonModule.IsValidValue accepts the owner.
        If CommonModule.IsValidValue(Me.Owner) Then RaiseEvent Decided(Me, value)
    End Sub

    Public Sub Decide(value As Object)
        Me._decide(Me.Owner, value)
    End Sub

    ''' <summary>
    ''' Throws KeyNotFoundException for a key that was not added through AddField.
    ''' </summary>
    Public Sub Decide(key As String, value As Object)
        Me._decide(Me.Fields(key), value)
    End Sub


    ''' <summary>
    ''' The value is written only if IsValidValue accepts the target, and IInput targets are then
    ''' validated so their own handlers react to the new value. Decide never raises Decided.
    ''' </summary>
    Private Sub _decide(target As IValue, value As Object)
        If CommonModule.IsValidValue(target) Then
            target.Value(Nothing) = value
            If TypeOf target Is IInput Then
                CType(target, IInput).RaiseValidate(False)
            End If
        End If
    End Sub
End Class
