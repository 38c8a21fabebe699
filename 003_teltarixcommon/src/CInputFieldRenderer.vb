' Supplies an input field renderer whose background and foreground hooks draw nothing and never
' set handled, so the flag keeps whatever value the caller passed in.
Imports System.Drawing

Public Class CInputFieldRenderer
    Implements IInputFieldRenderer

    Public Sub New()
        ' 処理無し
    End Sub

    ''' <summary>
    ''' Leaves g untouched; whether default drawing follows depends only on the caller's initial
    ''' handled value.
    ''' </summary>
    Sub RenderBackground(ByVal g As Graphics, ByVal field As CInputField, ByVal s As teltarix.table.UTable.CDynamicSetting, ByVal rect As Rectangle, ByVal alter As Boolean, ByRef handled As Boolean) Implements IInputFieldRenderer.RenderBackground
        ' 処理無し
    End Sub

    Sub RenderForeground(ByVal g As Graphics, ByVal field As CInputField, ByVal s As teltarix.table.UTable.CDynamicSetting, ByVal rect As Rectangle, ByVal alter As Boolean, ByRef handled As Boolean) Implements IInputFieldRenderer.RenderForeground
        ' 処理無し
    End Sub

End Class
