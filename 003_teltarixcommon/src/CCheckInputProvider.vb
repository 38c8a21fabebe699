' Check-box input provider. It draws a field's Boolean value as a toggle box instead of text, so
' it has no text formatting and no editor, and user interaction goes through `_innerCheck`. The
' clipboard exchanges the value as "1" or "0". The provider is not searchable and reports itself
' as a toggle.
Imports teltarix.table
Imports System.Drawing

Public Class CCheckInputProvider
    Inherits CInputProvider

    Public Sub New(schema As CInputSchema, nested As Boolean)
        MyBase.New(schema, Nothing, nested)

    End Sub


    Public Overrides Function HAlign() As MEnum.EHAlign
        Return Me.getHAlign(MEnum.EHAlign.MIDDLE)
    End Function

    ''' <summary>
    ''' The width is the toggle box plus 8 pixels of padding, and the height is a fixed 24 whatever
    ''' the font.
    ''' </summary>
    Public Overrides Function DisplaySize(font As Font) As Size
        Return New Size(CFieldProvider.TOGGLERECT_SIZE + 8, 24)
    End Function


    ''' <summary>
    ''' The adjusted size is a square of the toggle box plus 8, ignoring the graphics, field, table
    ''' and colFix arguments.
    ''' </summary>
    Public Overrides Function GetAdjustSize(g As Graphics, field As CInputField, selectTable As DataTable, colFix As Boolean) As Size
        Return New Size(CFieldProvider.TOGGLERECT_SIZE + 8, CFieldProvider.TOGGLERECT_SIZE + 8)
    End Function

    ''' <summary>
    ''' Nothing is returned because the cell shows a drawn box, not text.
    ''' </summary>
    Public Overrides Function FormatValue(value As Object, selectTable As DataTable) As String
        Return Nothing
    End Function

    Public Overrides Sub RenderValue(field As CInputField, s As UTable.CDynamicSetting,
       provider As CInputFieldProviderBase, g As Graphics, rect As Rectangle, alter As Boolean)
        ' `CBool` turns a Nothing value into False, so a field with no value is drawn unchecked.
        CFieldProvider.RenderCheckBox(g, rect, CBool(field.Value))
    End Sub

    Public Overrides Function GetEditor() As IInputEditor
        Return Nothing
    End Function


    Public Overrides Function GetInnerControl() As IInnerControl
        Return New _innerCheck(Me)
    End Function

    Default Public Overrides Property Clipboard(field As UTable.CField) As String
        Get
            If CBool(field.Value) Then
                Return "1"
            Else
                Return "0"
            End If
        End Get
        Set(value As String)
            ' On paste, a successful `CBool` conversion marks the field edited and changed and
            ' then validates it; if any step throws, the exception is swallowed, and a failed
            ' conversion leaves the value and flags as they were.
            Try
                field.Value = CBool(value)
                With CType(field, CInputField)
                    .IsEdited = True
                    .IsChanged = True
                    .RaiseValidate(False)
                End With
            Catch ex As Exception

            End Try
        End Set
    End Property

    Public Overrides Function SearchEnable() As Boolean
        Return False
    End Function

    Public Overrides Function StyleClass() As String
        Return "input_check"
    End Function

    Public Overrides Function Toggle() As Boolean
        Return True
    End Function

End Class
