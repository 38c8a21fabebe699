Imports teltarix.table
Imports teltarix.table.UTable

''' <summary>
''' Base of the input providers. It holds the schema and the table provider, and gives the
''' behaviour shared by the concrete providers: text formatting, size, drawing in a table cell,
''' the field setting, the clipboard text and the alignment.
''' </summary>
Public MustInherit Class CInputProvider
    Implements IInputProvider

    Protected _Schema As CInputSchema
    Protected _TableProvider As ITableProvider
    ''' <summary>
    ''' True when the provider is made for another provider (display of a label or of a combo
    ''' column, or a read-only table view), not for an input of its own.
    ''' </summary>
    Public Nested As Boolean

    Public Sub New(schema As CInputSchema, tableProvider As ITableProvider, nested As Boolean)
        Me._Schema = schema
        Me._TableProvider = tableProvider
        Me.Nested = nested
    End Sub

    Public Function Schema() As CInputSchema Implements IInputProvider.Schema
        Return Me._Schema
    End Function

    Public Function TableProvider() As ITableProvider Implements IInputProvider.TableProvider
        Return Me._TableProvider
    End Function

    ''' <summary>
    ''' The schema's alignment wins; DEFAULT falls back to the provider's own default.
    ''' </summary>
    Protected Function getHAlign(defaultAlign As MEnum.EHAlign) As MEnum.EHAlign
        If Me.Schema.Relation.HAlign <> MEnum.EHAlign.DEFAULT Then Return Me.Schema.Relation.HAlign
        Return defaultAlign
    End Function

    Public Overridable Function HAlign() As MEnum.EHAlign Implements IInputProvider.HAlign
        Return Me.getHAlign(MEnum.EHAlign.LEFT)
    End Function

    Public Overridable Function FormatValue(value As Object, selectTable As DataTable) As String Implements IInputProvider.FormatValue
        If value Is Nothing Then Return Nothing
        Return value.ToString
    End Function

    ''' <summary>
    ''' Number of single-byte characters the value needs on screen.
    ''' </summary>
    Protected Overridable Function displayLength() As Integer
        Return Me.Schema.Relation.Length
    End Function

    ''' <summary>
    ''' Width follows the length (one single-byte character is ControlSizeCoefficient of the font
    ''' size in points); without LengthDisplaySize every input gets the same width.
    ''' </summary>
    Public Overridable Function DisplaySize(font As Font) As Size Implements IInputProvider.DisplaySize
        Dim len As Integer = If(FrameworkSettings.MFrameworkSettings.LengthDisplaySize, Math.Max(Me.displayLength(), 1), 12)
        Return New Size(CInt(Math.Ceiling(font.SizeInPoints * FrameworkSettings.MFrameworkSettings.ControlSizeCoefficient * len)), font.Height + 8)
    End Function

    Public Overridable Sub InitField(field As CInputField) Implements IInputProvider.InitField
    End Sub

    Public Overridable Sub RenderValue(field As CInputField, s As CDynamicSetting, provider As CInputFieldProviderBase,
                                       g As Graphics, rect As Rectangle, alter As Boolean) Implements IInputProvider.RenderValue
        Dim valueRect As Rectangle = rect
        If field.DropDownButtonEnabled Then
            ' The button takes the right end of the cell, and the value is drawn left of it.
            Dim b As Rectangle = field.DropDownButtonRect(rect)
            ControlPaint.DrawComboButton(g, b, If(field.DropDownButtonPush, ButtonState.Pushed, ButtonState.Normal))
            valueRect = New Rectangle(rect.Left, rect.Top, Math.Max(b.Left - rect.Left, 0), rect.Height)
        End If
        CFieldProvider.RenderValue(g, CFieldProvider.CreateValueRect(valueRect, s, field.TopLevelContent.RenderingRect),
            Me.FormatValue(field.Value, provider.SelectTable), CFieldProvider.ForeColor(field, s, alter), s.Font,
            provider.GetBoundedStringFormat(g, field, s, valueRect))
    End Sub

    ''' <summary>
    ''' The table setting of the provider's style class, with the provider's alignment unless the
    ''' style sets one and the schema does not.
    ''' </summary>
    Public Overridable Function GetFieldSetting() As CSetting Implements IInputProvider.GetFieldSetting
        Dim s As CSetting = Nothing
        If Style.MStyle.Style IsNot Nothing Then s = Style.MStyle.GetTableSetting(Me.StyleClass)
        If s Is Nothing Then s = New CSetting
        If Me.Schema.Relation.HAlign <> MEnum.EHAlign.DEFAULT OrElse s.HorizontalAlignment = UTable.EHAlign.NONE Then
            Select Case Me.HAlign
                Case MEnum.EHAlign.LEFT
                    s.HorizontalAlignment = UTable.EHAlign.LEFT
                Case MEnum.EHAlign.MIDDLE
                    s.HorizontalAlignment = UTable.EHAlign.MIDDLE
                Case MEnum.EHAlign.RIGHT
                    s.HorizontalAlignment = UTable.EHAlign.RIGHT
            End Select
        End If
        Return s
    End Function

    Public Overridable Function GetAdjustSize(g As Graphics, field As CInputField, selectTable As DataTable, colFix As Boolean) As Size Implements IInputProvider.GetAdjustSize
        Dim s As CDynamicSetting = field.DynamicSetting
        Dim w As Integer = 100000
        If colFix Then w = field.GetRectangle.Width
        Dim sz As Size = g.MeasureString(Me.FormatValue(field.Value, selectTable), s.Font, w, s.GetStringFormat).ToSize
        If Me.HasDropDown(selectTable) Then sz.Width += FrameworkSettings.MFrameworkSettings.DropDownButtonWidth
        Return sz
    End Function

    Public Overridable Function CreateField() As CField Implements IInputProvider.CreateField
        Return New CInputField
    End Function

    Public MustOverride Function GetEditor() As IInputEditor Implements IInputProvider.GetEditor

    Public MustOverride Function GetInnerControl() As IInnerControl Implements IInputProvider.GetInnerControl

    Public Overridable Function HasDropDown(selectTable As DataTable) As Boolean Implements IInputProvider.HasDropDown
        Return False
    End Function

    Public Overridable Function SearchEnable() As Boolean Implements IInputProvider.SearchEnable
        Return True
    End Function

    Public Overridable Function Toggle() As Boolean Implements IInputProvider.Toggle
        Return False
    End Function

    Public Overridable Function StyleClass() As String Implements IInputProvider.StyleClass
        Return "input_text"
    End Function

    ''' <summary>
    ''' Copies the displayed text; a paste goes through the field's own validation.
    ''' </summary>
    Default Public Overridable Property Clipboard(field As UTable.CField) As String Implements IInputProvider.Clipboard
        Get
            Dim p As CInputFieldProviderBase = CType(field.Desc.Provider, CInputFieldProviderBase)
            Return If(Me.FormatValue(field.Value, p.SelectTable), "")
        End Get
        Set(value As String)
            With CType(field, CInputField)
                Dim bk As Boolean = .IsChanged
                .IsChanged = True
                .IsEdited = True
                If Not field.SetValueIfValidated(If(value = "", Nothing, value)) Then .IsChanged = bk
            End With
        End Set
    End Property

End Class
