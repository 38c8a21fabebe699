' Builds table fields from an existing input field provider's schema. The constructor obtains a
' CInputProvider from that provider's factory for the schema's default control type, then keeps
' its field setting and the schema caption. Cell text is formatted by the input provider. Boolean
' schemas are drawn as check boxes, and every other value type uses the base rendering.
Imports teltarix.table.UTable
Imports System.Windows.Forms
Imports teltarix.table

Public Class CLightField
    Inherits CField
End Class

Public Class CLightFieldProvider
    Inherits CFieldProvider

    Public Schema As CInputSchema
    Public Provider As CInputProvider
    Private _Setting As CSetting

    Public Sub New(inputFieldProvider As CInputFieldProviderBase)
        MyBase.New()
        Schema = inputFieldProvider.Schema

        Provider = CType(CType(inputFieldProvider.GetProviderFactory.Get(Schema, Schema.Relation.DefaultControlType, True), CInputProvider), CInputProvider)
        ' Fetched once here; Setting() returns this same object on every call.
        _Setting = Provider.GetFieldSetting
        MyBase.Caption = Schema.Caption
    End Sub

    Public Overrides Function CreateField() As CField
        Return New CLightField
    End Function

    Public Overrides Function Setting() As CSetting
        Return _Setting
    End Function

    Protected Overrides Function formatValue(ByVal v As Object) As String
        Return Provider.FormatValue(v, Nothing)
    End Function

    Protected Overrides Sub renderBackground(ByVal g As System.Drawing.Graphics, ByVal field As UTable.CField, ByVal s As UTable.CDynamicSetting, ByVal rect As System.Drawing.Rectangle, ByVal alter As Boolean)
        MyBase.renderBackground(g, field, s, rect, alter)
    End Sub

    Protected Overrides Sub renderForeground(ByVal g As System.Drawing.Graphics, ByVal field As UTable.CField, ByVal s As UTable.CDynamicSetting, ByVal rect As System.Drawing.Rectangle, ByVal alter As Boolean)
        ' The choice depends on the schema's value type, not the cell's value. A Nothing value
        ' converts to False, so an empty boolean cell draws unchecked.
        If Schema.ValueType = MEnum.EValueType.BOOL Then
            CFieldProvider.RenderCheckBox(g, rect, CType(field.Value, Boolean))
            Return
        End If

        MyBase.renderForeground(g, field, s, rect, alter)
    End Sub

End Class
