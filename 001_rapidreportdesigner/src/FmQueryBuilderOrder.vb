' Lets the user edit the sort columns of a query held by a QueryBuilder setup, using two tables
' side by side. The left table lists the base query's columns and each joined table's columns; the
' right table lists the chosen sort columns, each with an ascending/descending combo. Selecting a
' column copies it to the right as ascending and hides it on the left; deleting it, after
' confirmation, removes it from the right and shows it again on the left. The setup starts as
' cancelled, and only the OK button rewrites Setup.OrderCols and marks it committed.
Imports teltarix.common
Imports teltarix.common.MEnum
Imports teltarix.table
Imports teltarix.table.UTable


Public Class FmQueryBuilderOrder
    Inherits UForm

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub New(setup As QueryBuilder.SetupOrder)
        InitializeComponent()
        Me.Setup = setup
        ' Any way of closing other than OK (close button, window frame) leaves this value, so the
        ' caller sees a cancellation and Setup.OrderCols stays as it was.
        Me.Setup.Step = QueryBuilder.SetupOrder.EStep.CANCEL
    End Sub

    ''' <summary>
    ''' Shared with the caller: its QueryBuilder is read during load, and its OrderCols are read to
    ''' hide columns and replaced on OK.
    ''' </summary>
    Public Setup As QueryBuilder.SetupOrder

    Private Sub FmSqlBuilderOrder_Resize(sender As Object, e As EventArgs) Handles Me.Resize, Me.Shown
        ' The width minus a 90 px margin is split in two, then 30 px moves from the left table to
        ' the right. For example, a width of 890 gives 400: the base table is 370 wide at x=10,
        ' and the order table is 430 wide at x=432. Handling Shown as well as Resize applies this
        ' layout on first display too.
        Dim table_horizontal_width As Integer = (Me.Width - 90) / 2
        Dim table_vertical_height As Integer = Me.Height - 130

        Me.TblBaseCols.Location = New Point(10, 50)
        Me.TblBaseCols.Size = New Size(table_horizontal_width - 30, table_vertical_height)
        Me.TblOrderCols.Location = New Point(32 + table_horizontal_width, 50)
        Me.TblOrderCols.Size = New Size(table_horizontal_width + 30, table_vertical_height)

        Me.LblArrow.Location = New Point(table_horizontal_width - 12, 80)
        Me.LblOrderCols.Location = New Point(32 + table_horizontal_width, 18)
    End Sub

    Private Sub FmSqlBuilderOrder_SafeInit(ByVal sender As UForm, ByRef cancel As Boolean) Handles MyBase.SafeInit
        ' TblBaseCols
        Dim builder = New UInputTable.InputRecordProvider()
        Dim layout = New CLayoutBuilder()
        builder.AddField("display", New CCaptionFieldProvider("列名"), layout.Next())
        builder.AddField("btn_select", New CButtonFieldProvider("選択", "選択"), layout.Next()).Setting.HorizontalAlignment = UTable.EHAlign.CENTER
        ' The alias and col_name fields get no layout position; they carry each record's column
        ' identity for the select, delete and OK handlers.
        builder.AddField("alias", New CFieldProvider())
        builder.AddField("col_name", New CFieldProvider())
        Me.TblBaseCols.Content.SetRecordProvider(builder)
        Me.TblBaseCols.CreateCaption()
        Me.TblBaseCols.Cols.SetSize(255, 45)
        Me.TblBaseCols.HeaderContent.Setting = Style.GetTableSetting("_table_header")
        Me.TblBaseCols.HeaderContent.BorderSetting = Style.GetTableBorderSetting("_table_header_border")
        Me.TblBaseCols.Content.Setting = Style.GetTableSetting("_sqlbuilder_list")

        ' TblOrderCols
        Dim builder2 = New UInputTable.InputRecordProvider()
        Dim layout2 = New CLayoutBuilder()
        builder2.AddField("btn_delete", New CButtonFieldProvider("削除", "削除"), layout2.Next()).Setting.HorizontalAlignment = UTable.EHAlign.CENTER
        builder2.AddField("display", New CCaptionFieldProvider("列名", True), layout2.Next())
        ' The combo stores the "value" column ("asc"/"desc") and shows the "display" column. It
        ' refuses null, so every order record keeps a direction that BtnOk_Click can compare.
        builder2.AddField(SCM.String(10) _
                          .KeyIs("cmb_direction") _
                          .FieldNameIs("value") _
                          .CaptionIs("昇順/降順") _
                          .ControlTypeIs(EControlType.COMBO) _
                          .DropDownFieldsAre({SCM.String(10).FieldNameIs("display")}) _
                          .ComboAllowNullIs(False) _
                          .ComboDisplayWithValueIs(False) _
                          .DropDownWithValueIs(False) _
                          .SelectTableBuilderIs(New _SelectTableBuilder), layout2.Next())
        builder2.AddField("alias", New CFieldProvider())
        builder2.AddField("col_name", New CFieldProvider())
        Me.TblOrderCols.Content.SetRecordProvider(builder2)
        ' The "index" auto-number numbers the rows, and their order is the sort priority written
        ' on OK.
        Me.TblOrderCols.SetAutoNumber("index")
        Me.TblOrderCols.CreateCaption()
        Me.TblOrderCols.Cols.SetSize(45, 250, 65)
        Me.TblOrderCols.HeaderContent.Setting = Style.GetTableSetting("_table_header")
        Me.TblOrderCols.HeaderContent.BorderSetting = Style.GetTableBorderSetting("_table_header_border")
        Me.TblOrderCols.Content.Setting = Style.GetTableSetting("_sqlbuilder_list")
    End Sub

    ''' <summary>
    ''' Supplies the fixed option table for the direction combo; its "value" strings are the ones
    ''' set in SafeLoad and the select handler and tested in BtnOk_Click.
    ''' </summary>
    Private Class _SelectTableBuilder
        Implements ISelectTableBuilder

        Public Function CreateSelectTable(schema As CInputSchema) As DataTable Implements ISelectTableBuilder.CreateSelectTable
            Dim table As New DataTable()
            table.Columns.Add("value", GetType(String))
            table.Columns.Add("display", GetType(String))
            table.Rows.Add("asc", "△昇順")
            table.Rows.Add("desc", "▽降順")
            Return table
        End Function

    End Class

    Private Sub FmSqlBuilderOrder_SafeLoad(sender As UForm) Handles MyBase.SafeLoad
        Using Me.TblBaseCols.RenderBlock()
            ' Base-query columns use a Nothing alias, so _Display shows the bare name and the
            ' delete handler matches them through IsAliasEq.
            For Each col_name In Me.Setup.QueryBuilder.Query().ColNames
                Dim record = Me.TblBaseCols.Content.AddRecord()
                record.Fields("display").Value = Me._Display(Nothing, col_name)
                record.Fields("alias").Value = Nothing
                record.Fields("col_name").Value = col_name
                ' Columns already in Setup.OrderCols start hidden, so one column cannot be added
                ' twice.
                record.Visible = Not Me._IsOrderCol(Nothing, col_name)
            Next
            For Each join As Query.JoinTable In Me.Setup.QueryBuilder.Query().JoinTables
                For Each col_name In join.ColNames
                    Dim record = Me.TblBaseCols.Content.AddRecord()
                    record.Fields("display").Value = Me._Display(join.Alias, col_name)
                    record.Fields("alias").Value = join.Alias
                    record.Fields("col_name").Value = col_name
                    record.Visible = Not Me._IsOrderCol(join.Alias, col_name)
                Next
            Next
        End Using
        Using Me.TblOrderCols.RenderBlock()
            ' The right table is filled from the query's current OrderCols, while the hiding above
            ' checks Setup.OrderCols.
            For Each col In Me.Setup.QueryBuilder.Query().OrderCols
                Dim record = Me.TblOrderCols.Content.AddRecord()
                record.Fields("display").Value = Me._Display(col.Alias, col.ColName)
                record.Fields("cmb_direction").Value = IIf(col.Desc, "desc", "asc")
                record.Fields("alias").Value = col.Alias
                record.Fields("col_name").Value = col.ColName
            Next
        End Using
    End Sub

    ''' <summary>
    ''' For example, alias "t1" and column "id" give "t1_id"; a Nothing alias gives "id".
    ''' </summary>
    Private Function _Display([alias] As String, colName As String) As String
        Return IIf([alias] Is Nothing, colName, [alias] + "_" + colName)
    End Function

    Private Function _IsOrderCol([alias] As String, colName As String) As Boolean
        ' A linear scan where aliases are compared through IsAliasEq and column names with a
        ' case-sensitive Equals.
        For Each col In Me.Setup.OrderCols
            If QueryBuilder.IsAliasEq([alias], col.Alias) AndAlso colName.Equals(col.ColName) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' The source record is only hidden, not removed, so the delete handler can show it again.
    ''' </summary>
    Private Sub TblBaseCols_FieldButtonClick(field As CField) Handles TblBaseCols.FieldButtonClick
        If field.Key = "btn_select" Then
            Dim record = field.Record
            Using Me.TblOrderCols.RenderBlock()
                Dim newRecord = Me.TblOrderCols.Content.AddRecord()
                newRecord.Fields("display").Value = Me._Display(record.Fields("alias").Value, record.Fields("col_name").Value)
                newRecord.Fields("cmb_direction").Value = "asc"
                newRecord.Fields("alias").Value = record.Fields("alias").Value
                newRecord.Fields("col_name").Value = record.Fields("col_name").Value
            End Using
            Using Me.TblBaseCols.RenderBlock()
                record.Visible = False
            End Using
        End If
    End Sub

    Private Sub TblOrderCols_FieldButtonClick(field As CField) Handles TblOrderCols.FieldButtonClick
        If field.Key = "btn_delete" Then
            Dim record = field.Record
            ' The default button is No (Button2), so pressing Enter does not delete.
            If (MessageBox.Show("この列をソート条件から削除します。よろしいですか？", "確認", MessageBoxButtons.YesNo, MessageBoxIcon.None, MessageBoxDefaultButton.Button2) = DialogResult.Yes) Then
                Using Me.TblBaseCols.RenderBlock()
                    ' Exit For stops at the first matching base record, the one hidden when the
                    ' column was selected.
                    For Each rec In Me.TblBaseCols.Content.Records
                        If QueryBuilder.IsAliasEq(rec.Fields("alias").Value, record.Fields("alias").Value) AndAlso rec.Fields("col_name").Value.Equals(record.Fields("col_name").Value) Then
                            rec.Visible = True
                            Exit For
                        End If
                    Next
                End Using
                Using Me.TblOrderCols.RenderBlock()
                    record.Content.RemoveRecord(record)
                End Using
            End If
        End If
    End Sub

    Private Sub BtnClose_Click(sender As Object, e As EventArgs) Handles BtnClose.Click
        Me.Close()
    End Sub

    Private Sub BtnOk_Click(sender As Object, e As EventArgs) Handles BtnOk.Click
        ' The list is rebuilt in the right table's row order, so that order becomes the sort
        ' priority. Any text other than "desc" in the combo yields ascending.
        Me.Setup.OrderCols = New List(Of Query.OrderCol)
        For Each rec In Me.TblOrderCols.Content.Records
            Me.Setup.OrderCols.Add(New Query.OrderCol(rec.Fields("alias").Value, rec.Fields("col_name").Value, rec.Fields("cmb_direction").Value.Equals("desc")))
        Next
        Me.Setup.Step = QueryBuilder.SetupOrder.EStep.COMMIT
        Me.Close()
    End Sub

End Class
