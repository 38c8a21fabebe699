' Base for handlers that react when their owner input validates. Subclasses implement Validating,
' may set e.Cancel, and reach other values by key through Fields.
Imports teltarix.table
Imports System.ComponentModel

Public MustInherit Class CValidateHandler
    Public Owner As IInput

    Public Sub New(owner As IInput)
        Me.Owner = owner
    End Sub

    Public MustOverride Sub Validating(sender As IInput, ByRef e As System.ComponentModel.CancelEventArgs)

    ''' <summary>
    ''' Inputs are keyed by their schema field name, and Dictionary.Add throws on a duplicate key.
    ''' </summary>
    Public Fields As New Dictionary(Of String, IValue)

    Public Sub AddField(key As String, value As IValue)
        Me.Fields.Add(key, value)
    End Sub

    Public Sub AddField(input As IInput)
        Me.AddField(input.Schema.FieldName, input)
    End Sub

End Class
