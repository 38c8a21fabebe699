Imports teltarix.table

''' <summary>
''' Combo box input over the select table. The text of a row is made of the display fields the
''' schema asks for (ComboDisplayFields, else DropDownFields, by ComboDisplayRule, with the value
''' first when ComboDisplayWithValue), each formatted by the provider of its own type.
''' </summary>
Public Class CComboInputProvider
    Inherits CInputProvider

    Public DisplayFields As List(Of String)
    Public DisplayProviders As Dictionary(Of String, IInputProvider)
    Protected factory As IInputProviderFactory

    Public Sub New(schema As CInputSchema, factory As IInputProviderFactory, tableProvider As ITableProvider, nested As Boolean)
        MyBase.New(schema, tableProvider, nested)
        Me.factory = factory
        Me.DisplayFields = New List(Of String)
        Me.DisplayProviders = New Dictionary(Of String, IInputProvider)

        With schema.Relation
            Dim fields As List(Of CInputSchema) = If(.ComboDisplayFields, .DropDownFields)
            If .ComboDisplayWithValue AndAlso .ComboDisplayRule <> MEnum.EComboDisplayRule.SELECT_ONLY Then
                Me.addDisplay(schema)
            End If
            If fields IsNot Nothing AndAlso fields.Count > 0 Then
                Select Case .ComboDisplayRule
                    Case MEnum.EComboDisplayRule.UNI, MEnum.EComboDisplayRule.SELECT_ONLY
                        Me.addDisplay(fields(0))
                    Case MEnum.EComboDisplayRule.ALL
                        For Each f As CInputSchema In fields
                            Me.addDisplay(f)
                        Next
                End Select
            End If
            ' With nothing else to show, the value itself is shown.
            If Me.DisplayFields.Count = 0 Then Me.addDisplay(schema)
        End With
    End Sub

    Private Sub addDisplay(s As CInputSchema)
        Dim name As String = s.Relation.FieldName
        If Me.DisplayFields.Contains(name) Then Return
        Me.DisplayFields.Add(name)
        If Me.factory IsNot Nothing Then
            Dim p As IInputProvider = Me.factory.Get(s, s.Relation.DefaultControlType, True)
            If p IsNot Nothing Then Me.DisplayProviders(name) = p
        End If
    End Sub

    ''' <summary>
    ''' A value of the select table as the field holds it (converted to the schema's type, as
    ''' CInputFieldProviderBase.ValueRegularize does), so the two compare equal.
    ''' </summary>
    Private Function regularizeValue(v As Object) As Object
        Return Me.Schema.Regularize(CValue.Regularize(Cast.MCast.NullToNothing(v), Me.Schema.ValueType))
    End Function

    ''' <summary>
    ''' The text of the select table row whose value field equals the value; without such a row the
    ''' value itself.
    ''' </summary>
    Public Overrides Function FormatValue(value As Object, selectTable As DataTable) As String
        If value Is Nothing Then Return Nothing
        If selectTable IsNot Nothing Then
            For Each r As DataRow In selectTable.Rows
                If value.Equals(Me.regularizeValue(r(Me.Schema.Relation.FieldName))) Then
                    Return URichComboBox.DisplayString(r, Me.DisplayFields, Me.DisplayProviders, Me.Schema.Relation.ComboSplitString)
                End If
            Next
        End If
        Return MyBase.FormatValue(value, selectTable)
    End Function

    ''' <summary>
    ''' The list for a combo box: _VALUE holds the value field, _DISP the text of the row. An
    ''' empty item comes first when the schema allows and shows a null item.
    ''' </summary>
    Public Function GetDataTable(selectTable As DataTable) As DataTable
        Dim t As New DataTable
        t.Columns.Add("_VALUE", GetType(Object))
        t.Columns.Add("_DISP", GetType(String))
        If Me.Schema.Relation.ComboAllowNull AndAlso Me.Schema.Relation.ComboNullItem Then t.Rows.Add(DBNull.Value, "")
        For Each r As DataRow In selectTable.Rows
            t.Rows.Add(If(Me.regularizeValue(r(Me.Schema.Relation.FieldName)), DBNull.Value), URichComboBox.DisplayString(r, Me.DisplayFields, Me.DisplayProviders, Me.Schema.Relation.ComboSplitString))
        Next
        Return t
    End Function

    Protected Overrides Function displayLength() As Integer
        Dim n As Integer = 0
        For Each name As String In Me.DisplayFields
            If n > 0 Then n += Len(Me.Schema.Relation.ComboSplitString)
            If Me.DisplayProviders.ContainsKey(name) Then
                n += Me.DisplayProviders(name).Schema.Relation.Length
            Else
                n += Me.Schema.Relation.Length
            End If
        Next
        Return n
    End Function

    Public Overrides Function GetEditor() As IInputEditor
        Return New _innerCombo(Me, True)
    End Function

    Public Overrides Function GetInnerControl() As IInnerControl
        Return New _innerCombo(Me, False)
    End Function

    Public Overrides Function HasDropDown(selectTable As DataTable) As Boolean
        Return True
    End Function

    Public Overrides Function StyleClass() As String
        Return "input_combo"
    End Function

End Class

''' <summary>
''' Combo input whose list is a table (CDropDown) with the drop-down fields as columns, and whose
''' box shows the display fields of the chosen row.
''' </summary>
Public Class CRichComboInputProvider
    Inherits CComboInputProvider

    Public Sub New(schema As CInputSchema, factory As IInputProviderFactory, tableProvider As ITableProvider, nested As Boolean)
        MyBase.New(schema, factory, tableProvider, nested)
    End Sub

    Public Overrides Function GetEditor() As IInputEditor
        Return New _innerRichCombo(Me, Me.TableProvider, True)
    End Function

    Public Overrides Function GetInnerControl() As IInnerControl
        Return New _innerRichCombo(Me, Me.TableProvider, False)
    End Function

End Class
