' Editable grid in which each row is one filter condition: an enabled flag, a column picked from
' ConditionCols, a method, up to four parameters and an AND/OR join toggle. Validating the column
' cell rebuilds the method combo from that column's type and drops any parameters, and validating
' the method cell rebuilds the parameter cells and resets the join to AND. Validating the last row
' appends a new blank row, so there is always an empty row to type into. LoadInitialConditions
' fills rows by setting values and raising validation, so the same handlers build the cells.
' GetConditions reads rows back into a Conditions collection. Two button providers at the end open
' dialogs that edit a format string or sort keys on a property table and write the result back.
Imports System.ComponentModel
Imports teltarix.table
Imports teltarix.common
Imports teltarix.common.SCM
Imports teltarix.common.Style

Public Class UConditionTable
    Inherits UInputTable

    Private Const FLD_ENABLED As String = "_enabled"
    Private Const FLD_COND_COLNAME As String = "_cond_colname"
    Private Const FLD_COND_METHOD As String = "_cond_method"
    ''' <summary>
    ''' Prefix only; the index 0 to 3 is appended, as in "_cond_param_0". The bare key is also the
    ''' caption key for the whole parameter area.
    ''' </summary>
    Private Const FLD_COND_PARAM As String = "_cond_param_"
    ''' <summary>
    ''' Prefix with an index appended; only indexes 1 to 3 exist, one separator between each pair of
    ''' parameters.
    ''' </summary>
    Private Const FLD_COND_SEPARATOR As String = "_cond_separator_"
    Private Const FLD_COND_JOIN As String = "_cond_join"
    Private Const FLD_COND_JOIN_BTN As String = "_cond_join_btn"

    ''' <summary>
    ''' Sets the grid width: four parameter cells plus three separators fill columns 3 to 9, and the
    ''' join button falls in column 10 when all four are shown.
    ''' </summary>
    Private Const PARAMS_COUNT As Integer = 4

    ''' <summary>
    ''' Must be filled before Setup and Load, because both build the column pick-list from it. Map
    ''' resolves a row's stored field name back to its entry.
    ''' </summary>
    Public ConditionCols As New ConditionCols

    ''' <summary>
    ''' Set only while LoadInitialConditions runs, so that raising validation on a loaded row does
    ''' not append extra blank rows; that method adds its single trailing row itself.
    ''' </summary>
    Private _Loading As Boolean = False

    ''' <summary>
    ''' A column change also clears the parameter and join cells, because _CreateMethodField calls
    ''' _ClearParamField. Example: with 2 records, validating record index 1 (Count - 1) appends a
    ''' third record.
    ''' </summary>
    Private Sub UConditionInputTable_FieldSmartValidating(field As UTable.CField, e As CancelEventArgs) Handles MyBase.FieldSmartValidating
        Select Case field.Key
            Case FLD_COND_COLNAME
                _CreateMethodField(field.Record, True)
            Case FLD_COND_METHOD
                _CreateParamFields(field.Record)
        End Select
        If Not _Loading AndAlso field.Record.Index = field.Content.Records.Count - 1 Then
            AddBlankRecord()
        End If
    End Sub

    ''' <summary>
    ''' Combo source: the hidden value is "field_name", matching the combo's FieldNameIs, and only
    ''' "caption" is shown in the dropdown.
    ''' </summary>
    Private Function _CreateConditionFieldSelectTable() As DataTable
        Dim t As New DataTable
        t.Columns.Add("field_name", GetType(String))
        t.Columns.Add("caption", GetType(String))
        For Each c In Me.ConditionCols
            t.Rows.Add(c.FetchCol.Name, c.FetchCol.Caption)
        Next
        Return t
    End Function

    ''' <summary>
    ''' STRING offers 4 methods, NUMBER 5 and DATE 10, and every type, including one matching no
    ''' case, then gets ISNULL and NOTNULL. For example, a NUMBER column lists 7 entries.
    ''' </summary>
    Private Function _CreateConditionMethodSelectTable(c As ConditionCols.Col) As DataTable
        Dim t As New DataTable
        t.Columns.Add("method", GetType(Conditions.EMethod))
        t.Columns.Add("caption", GetType(String))

        Select Case c.FetchCol.Type
            Case Fetch.EType.STRING
                _AddMethod(t, Conditions.EMethod.EQ)
                _AddMethod(t, Conditions.EMethod.NOTEQ)
                _AddMethod(t, Conditions.EMethod.LIKE)
                _AddMethod(t, Conditions.EMethod.NOTLIKE)
            Case Fetch.EType.NUMBER
                _AddMethod(t, Conditions.EMethod.EQ)
                _AddMethod(t, Conditions.EMethod.NOTEQ)
                _AddMethod(t, Conditions.EMethod.BETWEEN)
                _AddMethod(t, Conditions.EMethod.LARGER_EQ)
                _AddMethod(t, Conditions.EMethod.LESS_EQ)
            Case Fetch.EType.DATE
                _AddMethod(t, Conditions.EMethod.EQ)
                _AddMethod(t, Conditions.EMethod.NOTEQ)
                _AddMethod(t, Conditions.EMethod.BETWEEN)
                _AddMethod(t, Conditions.EMethod.LARGER_EQ)
                _AddMethod(t, Conditions.EMethod.LESS_EQ)
                _AddMethod(t, Conditions.EMethod.EQ_TIME)
                _AddMethod(t, Conditions.EMethod.NOTEQ_TIME)
                _AddMethod(t, Conditions.EMethod.BETWEEN_TIME)
                _AddMethod(t, Conditions.EMethod.LARGER_EQ_TIME)
                _AddMethod(t, Conditions.EMethod.LESS_EQ_TIME)
        End Select
        _AddMethod(t, Conditions.EMethod.ISNULL)
        _AddMethod(t, Conditions.EMethod.NOTNULL)

        Return t
    End Function

    ''' <summary>
    ''' A method without a case here is still added, with an empty caption.
    ''' </summary>
    Private Sub _AddMethod(t As DataTable, method As Conditions.EMethod)
        Dim caption As String = ""
        Select Case method
            Case Conditions.EMethod.EQ : caption = "一致"
            Case Conditions.EMethod.NOTEQ : caption = "以外"
            Case Conditions.EMethod.BETWEEN : caption = "範囲"
            Case Conditions.EMethod.LIKE : caption = "含む"
            Case Conditions.EMethod.NOTLIKE : caption = "含まない"
            Case Conditions.EMethod.LARGER_EQ : caption = "以上"
            Case Conditions.EMethod.LESS_EQ : caption = "以下"
            Case Conditions.EMethod.ISNULL : caption = "空のみ"
            Case Conditions.EMethod.NOTNULL : caption = "空以外"
            Case Conditions.EMethod.EQ_TIME : caption = "一致(時刻)"
            Case Conditions.EMethod.NOTEQ_TIME : caption = "以外(時刻)"
            Case Conditions.EMethod.BETWEEN_TIME : caption = "範囲(時刻)"
            Case Conditions.EMethod.LARGER_EQ_TIME : caption = "以上(時刻)"
            Case Conditions.EMethod.LESS_EQ_TIME : caption = "以下(時刻)"
        End Select
        t.Rows.Add(method, caption)
    End Sub

    ''' <summary>
    ''' Defines only the fixed cells of a record: the enabled checkbox in column 0 and the column
    ''' combo in column 1. Method, parameter and join cells are added per record later, as values
    ''' change.
    ''' </summary>
    Public Sub Setup()
        Using [UsingBlock] = Me.RenderBlock

            MyBase.ResetAll()

            Dim c As InputRecordProvider = New InputRecordProvider

            Dim l As New CLayoutBuilder
            With c.AddField(MSCM.Bool.KeyIs(FLD_ENABLED), l.Next)
                .Setting.TabStop = UTable.ETabStop.Normal
            End With
            ' Column combo: it stores field_name and displays only the caption, without the value.
            c.AddField(MSCM.String(50, ImeMode.Disable).KeyIs(FLD_COND_COLNAME).FieldNameIs("field_name").ControlTypeIs(MEnum.EControlType.COMBOBOX).DropDownFieldsAre(MSCM.String(50, ImeMode.Disable).FieldNameIs("caption")).DropDownWithValueIs(False).ComboDisplayWithValueIs(False), l.Next).InputProvider.SelectTable = _CreateConditionFieldSelectTable
            l = Nothing

            MyBase.Content.SetRecordProvider(c)

            Dim r As UTable.CRecord = MyBase.CaptionRecord
            Dim l2 As New CLayoutBuilder
            r.AddField(UTable.CaptionKey(FLD_ENABLED), New CCaptionFieldProvider("有効"), l2.Next).Setting.HorizontalAlignment = UTable.EHAlign.Center
            r.AddField(UTable.CaptionKey(FLD_COND_COLNAME), New CCaptionFieldProvider("項目名"), l2.Next)
            r.AddField(UTable.CaptionKey(FLD_COND_METHOD), New CCaptionFieldProvider("抽出条件"), l2.Next)
            ' Spanning 8 columns covers columns 3 to 10: the parameters, separators and join
            ' button.
            r.AddField(UTable.CaptionKey(FLD_COND_PARAM), New CCaptionFieldProvider("パラメータ"), l2.Next(, 8))
            l2 = Nothing

            ' Widths of columns 0 to 2 are set here; the loop sets parameter columns 3, 5, 7 and 9
            ' to 150.
            MyBase.CreateCols(11)
            MyBase.Cols.SetSize(50, 150, 90)
            For i As Integer = 0 To PARAMS_COUNT - 1
                MyBase.Cols(3 + i * 2).Size = 150
                ' Only three separators sit between four parameters, so columns 4, 6 and 8 get
                ' separator widths, but not a fourth.
                If i < 3 Then MyBase.Cols(3 + i * 2 + 1).Size = 50
            Next
            Cols(10).Size = 50
        End Using
    End Sub

    ''' <summary>
    ''' The form loads its tables after SafeInit, and loading clears a pick-list that has no
    ''' builder, so the column list set in Setup is given again here.
    ''' </summary>
    Public Overrides Sub Load()
        MyBase.Load()
        CType(MyBase.Content.RecordProvider.FieldDescs(FLD_COND_COLNAME).Provider, CInputFieldProviderBase).SelectTable = _CreateConditionFieldSelectTable()
    End Sub

    ''' <summary>
    ''' Each condition is replayed as if typed: the column is validated first, which creates the
    ''' method combo, then the method, which creates the parameter cells. Parameters beyond the
    ''' cells that the method creates are dropped by the ContainsKey check. The Finally block resets
    ''' _Loading even if a row throws.
    ''' </summary>
    Public Sub LoadInitialConditions(initialConditions As Conditions)
        Try
            _Loading = True

            Using Me.RenderBlock

                For Each c As Conditions.Col In initialConditions
                    Dim r As UTable.CRecord = Me.AddBlankRecord()
                    r.Fields(FLD_ENABLED).Value = c.Enabled

                    Dim f1 As CInputField = CType(r.Fields(FLD_COND_COLNAME), CInputField)
                    ' Must come before the method is set: until the column validates, the method
                    ' cell is only the blank placeholder from AddBlankRecord.
                    f1.Value = c.FetchCol.Name : f1.RaiseValidate()
                    Dim f2 As CInputField = CType(r.Fields(FLD_COND_METHOD), CInputField)
                    f2.Value = c.Method : f2.RaiseValidate()

                    ' Example: a BETWEEN condition with 2 params fills _cond_param_0 and
                    ' _cond_param_1; a third value would find no cell and be skipped.
                    For i2 As Integer = 0 To c.Params.Count - 1
                        Dim k As String = FLD_COND_PARAM & i2
                        If r.Fields.ContainsKey(k) Then
                            r.Fields(k).Value = c.Params(i2)
                        End If
                    Next

                    ' Applied last because validating the method ran _CreateParamFields, which
                    ' resets the join to AND.
                    Me._SetCondJoin(r, c.JoinType)
                Next

                ' Trailing empty row, which the validation handler would normally add but skips
                ' while loading.
                Me.AddBlankRecord()
            End Using
        Finally
            _Loading = False
        End Try
    End Sub


    ''' <summary>
    ''' New rows start enabled, with a placeholder method cell, because the column value is still
    ''' empty.
    ''' </summary>
    Public Function AddBlankRecord() As UTable.CRecord
        Using [UsingBlock] = Me.RenderBlock
            Dim r As UTable.CRecord = MyBase.Content.AddRecord
            r.Fields(FLD_ENABLED).Value = True
            _CreateMethodField(r, True)
            Return r
        End Using
    End Function


    Private Sub _ClearMethodField(r As UTable.CRecord)
        If r.Fields.ContainsKey(FLD_COND_METHOD) Then r.RemoveField(FLD_COND_METHOD)
    End Sub

    ''' <summary>
    ''' Removes every parameter-area cell that _CreateParamFields may have added, so that calling it
    ''' on a row with fewer cells is harmless.
    ''' </summary>
    Private Sub _ClearParamField(r As UTable.CRecord)
        For i As Integer = 0 To PARAMS_COUNT - 1
            ' No separator is ever created before parameter 0.
            If i > 0 AndAlso r.Fields.ContainsKey(FLD_COND_SEPARATOR & i) Then
                r.RemoveField(FLD_COND_SEPARATOR & i)
            End If
            If r.Fields.ContainsKey(FLD_COND_PARAM & i) Then
                r.RemoveField(FLD_COND_PARAM & i)
            End If
        Next
        If r.Fields.ContainsKey(FLD_COND_PARAM) Then r.RemoveField(FLD_COND_PARAM)
        ' The button is removed along with the join field because _CreateParamFields always adds
        ' the two together.
        If r.Fields.ContainsKey(FLD_COND_JOIN) Then
            r.RemoveField(FLD_COND_JOIN)
            r.RemoveField(FLD_COND_JOIN_BTN)
        End If
    End Sub

    ''' <summary>
    ''' Wipes the method and parameter cells and rebuilds the method cell. With no column chosen, it
    ''' is a plain placeholder in column 2; otherwise it is a combo listing the methods for that
    ''' column's type. Every caller passes invokeClear = True, so a method picked for a previous
    ''' column is not carried over.
    ''' </summary>
    Private Sub _CreateMethodField(r As UTable.CRecord, invokeClear As Boolean)

        Using [UsingBlock] = Me.RenderBlock

            _ClearMethodField(r)
            _ClearParamField(r)

            If r.Fields(FLD_COND_COLNAME).Value Is Nothing Then
                Dim l As New CLayoutBuilder
                ' Placeholder so the record still has a FLD_COND_METHOD key before a column is
                ' chosen.
                r.AddField(FLD_COND_METHOD, New CFieldProvider, l.Skip(2).Next)
            Else

                Dim c As CField = r.AddField(FLD_COND_METHOD, _
                     New CInputFieldProvider( _
                        MSCM.Id(, False).FieldNameIs("method").ControlTypeIs(MEnum.EControlType.COMBOBOX).DropDownFieldsAre(MSCM.String(50, ImeMode.Disable).FieldNameIs("caption")) _
                        .ComboAllowNullIs(False).DropDownWithValueIs(False).ComboDisplayWithValueIs(False)), New UTable.CGrid.CRegion(, 2))

                With CType(c.Desc.Provider, CInputFieldProvider)
                    .SelectTable = _CreateConditionMethodSelectTable(Me.ConditionCols.Map(r.Fields(FLD_COND_COLNAME).Value))
                End With

                ' Clearing leaves the method empty, so parameter cells are only built once the
                ' user, or LoadInitialConditions, picks a method.
                If invokeClear Then c.Clear()
            End If

        End Using


    End Sub

    ''' <summary>
    ''' Lays out cells left to right from column 3, so the join button lands in the cell right after
    ''' the last parameter. For example, BETWEEN uses columns 3 to 5 and puts the button in column
    ''' 6, and a single-value method puts it in column 4. ISNULL and NOTNULL match no case and get
    ''' only the join button and field.
    ''' </summary>
    Private Sub _CreateParamFields(r As UTable.CRecord)

        Using [UsingBlock] = Me.RenderBlock

            _ClearParamField(r)

            Dim l As New CLayoutBuilder : l.Skip(3)
            Dim col As ConditionCols.Col = Me.ConditionCols.Map(r.Fields(FLD_COND_COLNAME).Value)
            Select Case CType(r.Fields(FLD_COND_METHOD).Value, Conditions.EMethod)
                ' Multi-value match: up to four values, with separators showing the same caption
                ' that _SetCondJoin uses for OR.
                Case Conditions.EMethod.EQ, Conditions.EMethod.LIKE
                    For i3 As Integer = 0 To PARAMS_COUNT - 1
                        If i3 > 0 Then
                            With r.AddField( _
                                FLD_COND_SEPARATOR & i3, _
                                New CCaptionFieldProvider, l.Next)
                                .Value = "または"
                                .Setting = MStyle.GetTableSetting("_condjoin")
                            End With
                        End If
                        r.AddField( _
                            FLD_COND_PARAM & i3, New CInputFieldProvider(col.GetSchema), l.Next)
                    Next

                ' Negated methods use the AND caption between values instead.
                Case Conditions.EMethod.NOTEQ, Conditions.EMethod.NOTLIKE
                    For i3 As Integer = 0 To PARAMS_COUNT - 1
                        If i3 > 0 Then
                            With r.AddField( _
                                FLD_COND_SEPARATOR & i3, _
                                New CCaptionFieldProvider, l.Next)
                                .Value = "かつ"
                                .Setting = MStyle.GetTableSetting("_condjoin")
                            End With
                        End If
                        r.AddField( _
                            FLD_COND_PARAM & i3, New CInputFieldProvider(col.GetSchema), l.Next)
                    Next

                ' The literal keys equal FLD_COND_PARAM & 0 and 1 and FLD_COND_SEPARATOR & 1.
                ' _ClearParamField and GetConditions find them by prefix and index, so they must
                ' stay in step with those constants.
                Case Conditions.EMethod.BETWEEN
                    r.AddField( _
                        "_cond_param_0", New CInputFieldProvider(col.GetSchema), l.Next)
                    With r.AddField( _
                        "_cond_separator_1", New CCaptionFieldProvider, l.Next)
                        .Value = "～"
                        .Setting = MStyle.GetTableSetting("_condjoin")
                    End With
                    r.AddField( _
                        "_cond_param_1", New CInputFieldProvider(col.GetSchema), l.Next)

                Case Conditions.EMethod.LARGER_EQ, Conditions.EMethod.LESS_EQ
                    r.AddField( _
                        "_cond_param_0", New CInputFieldProvider(col.GetSchema), l.Next)

                ' The time variants mirror the date methods above but build their inputs from
                ' GetTimeSchema instead of GetSchema.
                Case Conditions.EMethod.EQ_TIME
                    For i3 As Integer = 0 To PARAMS_COUNT - 1
                        If i3 > 0 Then
                            With r.AddField( _
                                FLD_COND_SEPARATOR & i3, _
                                New CCaptionFieldProvider, l.Next)
                                .Value = "または"
                                .Setting = MStyle.GetTableSetting("_condjoin")
                            End With
                        End If
                        r.AddField( _
                            FLD_COND_PARAM & i3, New CInputFieldProvider(col.GetTimeSchema), l.Next)
                    Next

                Case Conditions.EMethod.NOTEQ_TIME
                    For i3 As Integer = 0 To PARAMS_COUNT - 1
                        If i3 > 0 Then
                            With r.AddField( _
                                FLD_COND_SEPARATOR & i3, _
                                New CCaptionFieldProvider, l.Next)
                                .Value = "かつ"
                                .Setting = MStyle.GetTableSetting("_condjoin")
                            End With
                        End If
                        r.AddField( _
                            FLD_COND_PARAM & i3, New CInputFieldProvider(col.GetTimeSchema), l.Next)
                    Next

                Case Conditions.EMethod.BETWEEN_TIME
                    r.AddField( _
                        "_cond_param_0", New CInputFieldProvider(col.GetTimeSchema), l.Next)
                    With r.AddField( _
                        "_cond_separator_1", New CCaptionFieldProvider, l.Next)
                        .Value = "～"
                        .Setting = MStyle.GetTableSetting("_condjoin")
                    End With
                    r.AddField( _
                        "_cond_param_1", New CInputFieldProvider(col.GetTimeSchema), l.Next)

                Case Conditions.EMethod.LARGER_EQ_TIME
                    r.AddField( _
                        "_cond_param_0", New CInputFieldProvider(col.GetTimeSchema), l.Next)

                Case Conditions.EMethod.LESS_EQ_TIME
                    r.AddField( _
                        "_cond_param_0", New CInputFieldProvider(col.GetTimeSchema), l.Next)
            End Select

            ' The join field is added without a layout position; it holds the EJoinType value, and
            ' the button shows its caption.
            r.AddField(FLD_COND_JOIN_BTN, New CButtonFieldProvider, l.Next)
            r.AddField(FLD_COND_JOIN, New CFieldProvider)
            ' Every rebuild of the parameters resets the join to AND.
            _SetCondJoin(r, Conditions.EJoinType.AND)
        End Using

    End Sub


    ''' <summary>
    ''' Toggles between AND and OR; any other stored join value leaves the row unchanged.
    ''' </summary>
    Private Sub UConditionTable_FieldButtonClick(field As UTable.CField) Handles MyBase.FieldButtonClick
        If field.Key = FLD_COND_JOIN_BTN Then
            With field.Record
                Select Case CType(.Fields(FLD_COND_JOIN).Value, Conditions.EJoinType)
                    Case Conditions.EJoinType.AND
                        _SetCondJoin(field.Record, Conditions.EJoinType.OR)
                    Case Conditions.EJoinType.OR
                        _SetCondJoin(field.Record, Conditions.EJoinType.AND)
                End Select
            End With
        End If
    End Sub

    ''' <summary>
    ''' Keeps the stored enum and the button caption in step; a join type other than AND or OR
    ''' updates only the stored value.
    ''' </summary>
    Private Sub _SetCondJoin(r As UTable.CRecord, joinType As Conditions.EJoinType)
        r.Fields(FLD_COND_JOIN).Value = joinType
        Select Case joinType
            Case Conditions.EJoinType.AND
                r.Fields(FLD_COND_JOIN_BTN).Value = "かつ"
            Case Conditions.EJoinType.OR
                r.Fields(FLD_COND_JOIN_BTN).Value = "または"
        End Select
    End Sub

    ''' <summary>
    ''' One Conditions.Col per row that has a column chosen, so the trailing blank row is skipped.
    ''' Disabled rows are still returned, carrying their Enabled flag.
    ''' </summary>
    Public Function GetConditions() As Conditions
        Dim result As New Conditions

        For Each r As UTable.CRecord In MyBase.Content.Records

            If CType(r.Fields(FLD_COND_COLNAME), IInput).IsNull(Nothing) Then Continue For

            Dim col As ConditionCols.Col = Me.ConditionCols.Map(r.Fields(FLD_COND_COLNAME).Value)

            Dim column As New Conditions.Col( _
                        r.Fields(FLD_ENABLED).Value, col.Alias, col.ColName, col.FetchCol, _
                        r.Fields(FLD_COND_METHOD).Value, r.Fields(FLD_COND_JOIN).Value)

            ' Parameters are read in index order and only where a cell exists. EQ therefore yields
            ' 4 values, empty ones included, BETWEEN yields 2 and ISNULL yields none.
            For i2 As Integer = 0 To PARAMS_COUNT - 1
                Dim k As String = FLD_COND_PARAM & i2
                If r.Fields.ContainsKey(k) Then
                    column.Params.Add(r.Fields(k).Value)
                End If
            Next

            result.Add(column)

        Next

        Return result
    End Function

End Class


''' <summary>
''' Button that opens FmEditFormat on the value of a sibling cell in the same record. When the
''' dialog returns a result, its Format is written back and validation is raised on that cell. The
''' table must be a UPropertyTable, because of the cast.
''' </summary>
Public Class FormatButtonFieldProvider
    Inherits CButtonFieldProvider

    Public FormatFieldKey As String

    Public Sub New(key As String)
        MyBase.New(, "設定...")
        FormatFieldKey = key
    End Sub

    Public Overrides Sub FieldInitialize(field As UTable.CField)
        ' Registered per field, so each button cell created by this provider routes clicks here.
        AddHandler field.ButtonClick, AddressOf _FormatButtonClick
        MyBase.FieldInitialize(field)
    End Sub

    Private Sub _FormatButtonClick(sender As Object)
        Dim f As UTable.CField = CType(sender, UTable.CField)
        Dim t As UPropertyTable = CType(f.Table, UPropertyTable)

        ' The sibling key is read from the clicked field's own provider, so each button uses the
        ' key it was built with.
        Dim v As CInputField = CType(f.Record.Fields(CType(f.Desc.Provider, FormatButtonFieldProvider).FormatFieldKey), CInputField)

        Using t.Controller.DialogBlock
            Dim dlg As New FmEditFormat(v.Value)
            dlg.ShowDialog()
            If dlg.Result IsNot Nothing Then
                v.Value = dlg.Result.Format
                v.RaiseValidate()
            End If
            ' A form shown with ShowDialog is not disposed on close, hence the explicit Dispose.
            dlg.Dispose()
        End Using

    End Sub

End Class


''' <summary>
''' Button that opens FrmEditSortKeys on the ArrayList stored under GroupKeysFieldKey in the sibling
''' cell's Properties. It passes along FieldCaption and the EditContext, and when the dialog returns
''' a result, it stores the new keys and raises validation.
''' </summary>
Public Class SortKeysButtonFieldProvider
    Inherits CButtonFieldProvider

    Public GroupKeysFieldKey As String
    Public FieldCaption As String
    Public Context As EditContext

    Public Sub New(key As String, caption As String, sortContext As EditContext)
        MyBase.New(, "設定...")
        GroupKeysFieldKey = key
        FieldCaption = caption
        Me.Context = sortContext
    End Sub

    Public Overrides Sub FieldInitialize(field As UTable.CField)
        AddHandler field.ButtonClick, AddressOf _ButtonClick
        MyBase.FieldInitialize(field)
    End Sub

    Private Sub _ButtonClick(sender As Object)
        Dim f As UTable.CField = CType(sender, UTable.CField)
        Dim t As UPropertyTable = CType(f.Table, UPropertyTable)

        Dim v As CInputField = CType(f.Record.Fields(GroupKeysFieldKey), CInputField)
        Dim p As Properties = MPropertyUtil.GetProperties(v)

        Using t.Controller.DialogBlock
            ' DirectCast requires the stored item to be an ArrayList (or Nothing).
            Dim dlg As New FrmEditSortKeys(DirectCast(p.Item(GroupKeysFieldKey), ArrayList), FieldCaption, Context)
            dlg.ShowDialog()
            If dlg.Result IsNot Nothing Then
                ' The result is stored in the Properties object rather than in the cell's Value,
                ' and RaiseValidate then validates the cell.
                p.Item(GroupKeysFieldKey) = dlg.Result.Keys
                v.RaiseValidate()
            End If
        End Using
    End Sub

End Class
