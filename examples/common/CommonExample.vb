''' <summary>
''' A UForm with the library's input controls: text (digits only), number with commas, date with
''' its calendar, postal code, a combo over a small list, a check box and a read-only label that
''' follows the number. The form's validation shows its message in the title bar.
''' Run: mono CommonExample.exe [seconds]   (with seconds, the form closes itself after that time)
''' </summary>
Public Module CommonExample

    ''' <summary>The program hands the library its provider factory, as 001 does.</summary>
    Private Class Factory
        Implements IInputProviderFactory
        ''' <summary>
        ''' Maps each control type to its provider class; COMBO, NUMBER and TEXT each get a fresh
        ''' Tables as table provider, and any type not listed falls to CDefaultInputProvider.
        ''' </summary>
        Public Function [Get](schema As CInputSchema, controlType As MEnum.EControlType, Optional nested As Boolean = False) As IInputProvider Implements IInputProviderFactory.Get
            Select Case controlType
                Case MEnum.EControlType.CHECK : Return New CCheckInputProvider(schema, nested)
                Case MEnum.EControlType.COMBO : Return New CRichComboInputProvider(schema, Me, New Tables, nested)
                Case MEnum.EControlType.DATE : Return New CDateInputProvider(schema, nested)
                ' Passing Me lets the label ask this same factory for the provider of the schema's
                ' default control type, so the label formats its value the way that provider
                ' would.
                Case MEnum.EControlType.LABEL : Return New CLabelInputProvider(schema, Me, nested)
                Case MEnum.EControlType.NUMBER : Return New CNumberInputProvider(schema, New Tables, nested)
                Case MEnum.EControlType.POSTAL : Return New CPostalInputProvider(schema, nested)
                Case MEnum.EControlType.TEXT : Return New CTextInputProvider(schema, New Tables, nested)
                Case Else : Return New CDefaultInputProvider(schema, nested)
            End Select
        End Function
    End Class

    Private Class Tables
        Implements ITableProvider
        ''' <summary>
        ''' CreateTable hands out a new empty Table subclass, and CreateFieldProvider binds a
        ''' FieldProvider to the given schema.
        ''' </summary>
        Public Function CreateTable() As UInputTableBase Implements ITableProvider.CreateTable
            Return New Table
        End Function
        Public Function CreateFieldProvider(schema As CInputSchema) As CInputFieldProviderBase Implements ITableProvider.CreateFieldProvider
            Return New FieldProvider(schema)
        End Function
    End Class

    Private Class Table
        Inherits UInputTableBase
    End Class

    Private Class FieldProvider
        Inherits CInputFieldProviderBase
        Public Sub New(schema As CInputSchema)
            MyBase.New(schema)
        End Sub
        ''' <summary>
        ''' Field providers and inputs both return a new Factory, so every provider in the example
        ''' comes from the same mapping.
        ''' </summary>
        Public Overrides Function GetProviderFactory() As IInputProviderFactory
            Return New Factory
        End Function
    End Class

    Private Class Input
        Inherits UInputBase
        Public Overrides Function GetProviderFactory() As IInputProviderFactory
            Return New Factory
        End Function
    End Class

    Private Class Sizes
        Implements ISelectTableBuilder
        ''' <summary>
        ''' The "size" column matches the combo schema's FieldNameIs("size"), and "name" matches its
        ''' drop-down field; the three rows S, M and L are the whole list.
        ''' </summary>
        Public Function CreateSelectTable(schema As CInputSchema) As DataTable Implements ISelectTableBuilder.CreateSelectTable
            Dim t As New DataTable
            t.Columns.Add("size") : t.Columns.Add("name")
            t.Rows.Add("S", "Small") : t.Rows.Add("M", "Medium") : t.Rows.Add("L", "Large")
            Return t
        End Function
    End Class

    Private Class ExampleForm
        Inherits UForm
        ''' <summary>
        ''' A message with id "E1" and params {"a","b"} sets the title to "Input example: E1 a,b";
        ''' without params only the id follows the colon.
        ''' </summary>
        Public Overrides Sub ShowMessage(messageId As Object, Optional messageParams As List(Of String) = Nothing)
            Text = "Input example: " & CStr(messageId) & If(messageParams Is Nothing, "", " " & String.Join(",", messageParams))
        End Sub
        ''' <summary>
        ''' Restores the same title Main gives the form at creation.
        ''' </summary>
        Public Overrides Sub ClearMessage()
            Text = "Input example"
        End Sub
    End Class

    Public Sub Main(ByVal args() As String)
        MFramework.InitializeFramework()
        Dim form As New ExampleForm With {.Text = "Input example", .Width = 420, .Height = 330}
        Dim code As New Input, price As New Input, day As New Input, zip As New Input, size As New Input, done As New Input, shown As New Input
        ' The pattern accepts digits only but also matches the empty string, so the Required check
        ' in the SmartValidating handler below is what rejects a blank code.
        code.Schema = MSCM.String(6, , , "^[0-9]*$").KeyIs("code").CaptionIs("Code")
        price.Schema = MSCM.Number(8, 0, False, False, True).KeyIs("price").CaptionIs("Price")
        day.Schema = MSCM.Date().KeyIs("day").CaptionIs("Day")
        zip.Schema = MSCM.Postal().KeyIs("zip").CaptionIs("Postal code")
        size.Schema = MSCM.String(1).KeyIs("size").CaptionIs("Size").FieldNameIs("size").ControlTypeIs(MEnum.EControlType.COMBO) _
            .DropDownFieldsAre(MSCM.String(10).FieldNameIs("name")).SelectTableBuilderIs(New Sizes)
        done.Schema = MSCM.Bool("Done").KeyIs("done")
        ' Shown uses the same number schema as Price, with only the control type changed to LABEL,
        ' so it formats a copied value exactly as Price does.
        shown.Schema = MSCM.Number(8, 0, False, False, True).KeyIs("shown").CaptionIs("Shown").ControlTypeIs(MEnum.EControlType.LABEL)
        AddHandler code.SmartValidating, Sub(s, e) teltarix.common.Validation.MValidate.Required(code)
        ' Each validated change of price is copied into the read-only label.
        AddHandler price.SmartValidated, Sub(s) shown.Value = price.Value

        ' Rows are 34 pixels apart; each caption sits 4 pixels lower than its input so the text
        ' lines up with the box, and inputs start at x = 110, right of the 90-pixel captions.
        Dim y As Integer = 10
        For Each c As Control In New Control() {code, price, day, zip, size, done, shown}
            Dim caption As New Label With {.Text = CType(c, UInputBase).Schema.Caption, .Location = New Point(10, y + 4), .Width = 90}
            c.Location = New Point(110, y)
            form.Controls.Add(caption)
            form.Controls.Add(c)
            y += 34
        Next
        ' Initial values are set once the form has loaded; shown gets price's value here directly
        ' so both start equal.
        AddHandler form.SafeLoad, Sub(f)
                                      price.Value = 1234567
                                      day.Value = Today
                                      size.Value = "M"
                                      shown.Value = price.Value
                                  End Sub

        Dim seconds As Integer
        ' With an argument such as "5", the interval is 5000 ms and the first Tick closes the
        ' form; a non-numeric argument starts no timer.
        If args.Length > 0 AndAlso Integer.TryParse(args(0), seconds) Then
            Dim timer As New Timer With {.Interval = seconds * 1000}
            AddHandler timer.Tick, Sub() form.Close()
            timer.Start()
        End If
        ' Blocks until the form is closed.
        Application.Run(form)
    End Sub

End Module
