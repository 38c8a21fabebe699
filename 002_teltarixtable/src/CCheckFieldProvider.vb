Imports System.Drawing

''' <summary>
''' A check box cell holding a Boolean; a click on the focused cell or the space key toggles it.
''' </summary>
Public Class CCheckFieldProvider
    Inherits CFieldProvider

    Public Sub New()
        Me.New(Nothing)
    End Sub

    Public Sub New(ByVal caption As String)
        MyBase.New(caption)
    End Sub

    Public Overrides Sub FieldInitialize(ByVal field As CField)
        SetToggle(field)
    End Sub

    Protected Overrides Sub renderForeground(ByVal g As Graphics, ByVal field As CField, ByVal s As CDynamicSetting, ByVal rect As Rectangle, ByVal alter As Boolean)
        RenderCheckBox(g, rect, toBoolean(field.Value))
    End Sub

    Public Overrides Function GetAdjustSize(ByVal g As Graphics, ByVal field As CField, ByVal colFix As Boolean) As Size
        Return New Size(TOGGLERECT_SIZE + 12, TOGGLERECT_SIZE + 8)
    End Function

    ''' <summary>
    ''' Nothing and text that is no Boolean count as False.
    ''' </summary>
    Private Shared Function toBoolean(ByVal v As Object) As Boolean
        If v Is Nothing Then Return False
        If TypeOf v Is Boolean Then Return CBool(v)
        Dim b As Boolean
        If Boolean.TryParse(v.ToString, b) Then Return b
        Return v.ToString = "1"
    End Function

    Public Overrides Property Clipboard(ByVal field As CField) As String
        Get
            Return toBoolean(field.Value).ToString
        End Get
        Set(ByVal v As String)
            field.SetValueIfValidated(toBoolean(v))
        End Set
    End Property
End Class
