Imports teltarix.table
Imports teltarix.table.UTable

''' <summary>
''' The UTable grid in a form: a caption row, a fixed row-number column, text, check and button
''' fields, a few records, sorting by caption click, editing with F2 or typing.
''' Run: mono TableExample.exe [seconds]   (with seconds, the form closes itself after that time)
''' </summary>
Public Module TableExample
    Public Sub Main(ByVal args() As String)
        Application.EnableVisualStyles()
        Dim form As New Form With {.Text = "UTable example", .Width = 560, .Height = 300}
        Dim table As New UTable With {.Dock = DockStyle.Fill}
        form.Controls.Add(table)

        ' Each field is registered under a key; those keys are what r.Fields(...) uses below, and
        ' layout.Next() is called once per field in the order they are added.
        Dim provider As New CRecordProvider()
        Dim layout As New CLayoutBuilder()
        provider.AddField("no", New CCaptionFieldProvider("No"), layout.Next())
        provider.AddField("name", New CTextFieldProvider("Name"), layout.Next())
        provider.AddField("city", New CTextFieldProvider("City"), layout.Next())
        ' AddField returns the field's descriptor, so the age column alone is right aligned
        ' through its Setting.
        provider.AddField("age", New CTextFieldProvider("Age"), layout.Next()).Setting.HorizontalAlignment = EHAlign.RIGHT
        provider.AddField("member", New CCheckFieldProvider("Member"), layout.Next())
        provider.AddField("show", New CButtonFieldProvider("Action", "Show"), layout.Next())

        Using table.RenderBlock()
            table.Content.SetRecordProvider(provider)
            table.CreateCaption()
            ' Six widths, one for each of the six fields in the order they were added, so "no" is
            ' 40 and "show" is 80.
            table.Cols.SetSize(40, 140, 120, 60, 70, 80)
            ' The first column, the row numbers, stays fixed.
            table.FixedCols = 1
            table.UndoBufferEnabled = True
            Dim people As String(,) = {{"Sato", "Tokyo", "34"}, {"Suzuki", "Osaka", "28"}, {"Takahashi", "Nagoya", "45"},
                                       {"Tanaka", "Sapporo", "39"}, {"Ito", "Fukuoka", "23"}}
            ' GetLength(0) is the row count, 5, so "no" runs 1 to 5 and member is True for i = 0,
            ' 2 and 4.
            For i As Integer = 0 To people.GetLength(0) - 1
                Dim r As CRecord = table.Content.AddRecord()
                r.Fields("no").Value = i + 1
                r.Fields("name").Value = people(i, 0)
                r.Fields("city").Value = people(i, 1)
                r.Fields("age").Value = people(i, 2)
                r.Fields("member").Value = (i Mod 2 = 0)
            Next
            ' The undo buffer is cleared after loading, so the five initial records are not
            ' themselves undoable edits.
            table.ClearUndoBuffer()
        End Using
        ' The caption shows the name from the record whose button was clicked.
        AddHandler table.FieldButtonClick, Sub(f) form.Text = "Clicked: " & CStr(f.Record.Fields("name").Value)
        ' Records(1) is the second record, so the name field of the second row takes focus once
        ' the form is on screen.
        AddHandler form.Shown, Sub() table.Content.Records(1).Fields("name").Focus()

        Dim seconds As Integer
        If args.Length > 0 AndAlso Integer.TryParse(args(0), seconds) Then
            Dim timer As New Timer With {.Interval = seconds * 1000}
            AddHandler timer.Tick, Sub() form.Close()
            timer.Start()
        End If
        Application.Run(form)
    End Sub
End Module
