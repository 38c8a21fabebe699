''' <summary>
''' Column-selection step of a report-creation wizard: it lists the wizard's data columns in an
''' editable table where the user picks which to show and sets each one's caption, format, alignment
''' and, for list reports, a sum flag. The constructor sets the form title and guide text, SafeInit
''' builds the table layout, and SafeLoad fills one row per column from either defaults or the
''' wizard's saved selection. Back and Execute write the rows back to the wizard as a hashtable and
''' set the wizard's Step, which the caller reads after the form closes.
''' </summary>
Public Class FmWizardSelect
    Inherits teltarix.common.UForm

    Public Wizard As rapidreport.designer.Wizard

    Public Sub New()

        ' デザイナー サポートに必要な呼び出しです。
        InitializeComponent()

    End Sub

    Public Sub New(ByVal wizard As Wizard)

        ' この呼び出しは、W フォーム デザイナで必要です。
        InitializeComponent()

        Me.Wizard = wizard
        ' Starts as CANCEL so that closing the form any way other than Back or Execute reports a
        ' cancelled step.
        Me.Wizard.Step = rapidreport.designer.Wizard.EStep.CANCEL

        Select Case Me.Wizard.TemplateType
            Case rapidreport.designer.Wizard.ETemplateType.SINGLE
                Me.Text = "新しい帳票 単票形式(" & Me.Wizard.PaperType.ToUpper() & IIf(Me.Wizard.Landscape, "横", "") & ")" & "：" & Me.Wizard.Title
                Me.LblGuide.Text = My.Resources.wizard_guide_gen_select
            Case rapidreport.designer.Wizard.ETemplateType.MULTI
                Me.Text = "新しい帳票 一覧表形式(" & Me.Wizard.PaperType.ToUpper() & IIf(Me.Wizard.Landscape, "横", "") & ")" & "：" & Me.Wizard.Title
                Me.LblGuide.Text = My.Resources.wizard_guide_gen_select
        End Select

    End Sub

    Private Sub FmWizardSelect_SafeInit(sender As teltarix.common.UForm, ByRef cancel As Boolean) Handles Me.SafeInit

        Dim record As New UInputTable.InputRecordProvider
        Dim cb As New teltarix.table.CLayoutBuilder
        record _
                .AddField("no", New teltarix.table.CCaptionFieldProvider("No"), cb.Next()) _
                .Setting.HorizontalAlignment = teltarix.table.UTable.EHAlign.CENTER
        record _
                .AddField("col_name", New teltarix.table.CCaptionFieldProvider("列名"), cb.Next())
        record _
                .AddField("show", New teltarix.table.CCheckFieldProvider("表示"), cb.Next()) _
                .Setting.HorizontalAlignment = teltarix.table.UTable.EHAlign.CENTER
        ' Caption input allows up to 1000 characters and turns the IME on for Japanese entry.
        record _
            .AddField(teltarix.common.SCM.MSCM.String(1000).ImeModeIs(Windows.Forms.ImeMode.[On]).KeyIs("caption").CaptionIs("見出し"), cb.Next())
        cb = Nothing
        Me.TblCols.Content.SetRecordProvider(record)
        Me.TblCols.CreateCaption()
        cb = New teltarix.table.CLayoutBuilder()
        Dim captionRecord As teltarix.table.UTable.CRecord = Me.TblCols.CaptionRecord
        ' The caption row continues at column 4; format takes a span of 2 so it sits over both the
        ' format text and its button.
        cb.Set(0, 4)
        captionRecord.AddField(teltarix.table.UTable.CaptionKey("format"), New teltarix.table.CCaptionFieldProvider("書式"), cb.Next(1, 2))
        captionRecord.AddField(teltarix.table.UTable.CaptionKey("align"), New teltarix.table.CCaptionFieldProvider("水平揃え"), cb.Next())
        Select Case Me.Wizard.TemplateType
            Case Wizard.ETemplateType.MULTI
                ' The sum column exists only for list reports outside Excel sheet mode; SafeLoad
                ' adds the matching row field under the same conditions.
                If Me.Wizard.ExcelSheetMode = False Then
                    captionRecord.AddField(teltarix.table.UTable.CaptionKey("sum"), New teltarix.table.CCaptionFieldProvider("集計"), cb.Next())
                End If
        End Select
        cb = Nothing

        If Me.Wizard.TemplateType = Wizard.ETemplateType.MULTI Then
            ' Widths in order are No, name, show, caption, format, format button, align and, for
            ' list reports, sum.
            Me.TblCols.Cols.SetSize({30, 150, 40, 150, 110, 40, 80, 40})
        Else
            Me.TblCols.Cols.SetSize({30, 150, 40, 150, 110, 40, 80})
        End If
        Me.TblCols.SetAutoNumber("no")
        Me.TblCols.HeaderContent.Setting = teltarix.common.Style.MStyle.GetTableSetting("_table_header")
        Me.TblCols.HeaderContent.BorderSetting = teltarix.common.Style.MStyle.GetTableBorderSetting("_table_header_border")

    End Sub

    Private Sub FmWizardSelect_SafeLoad(sender As teltarix.common.UForm) Handles Me.SafeLoad

        ' Counts the rows ticked as shown so that no more than the layout's capacity start out
        ' checked.
        Dim counter As Integer = 0
        Dim maxColCount As Integer = _GetMaxColsCount()
        Using Me.TblCols.RenderBlock()
            ' Column names come from the wizard data, nested under data, [root] and cols.
            Dim cols As ArrayList = Me.Wizard.Data.Item("data")("[root]")("cols")
            For Each col_name As String In cols

                Dim rc As teltarix.table.UTable.CRecord = Me.TblCols.Content.AddRecord()
                rc.Fields("col_name").Value = col_name
                Dim col As Fetch.Col = Me.Wizard.Runner.Instance.Cols.GetByName(col_name)
                Dim rcb As New teltarix.table.CLayoutBuilder()
                rcb.Set(0, 4)
                ' Every row gets a format value, even an empty one, so the format button and
                ' _CreateSelectSetting can always cast it to ResultClass.
                rc.AddField("format", New teltarix.table.CCaptionFieldProvider(), rcb.Next()).Value = New FmEditFormat.ResultClass()
                rc.AddField("btn_format", New teltarix.table.CButtonFieldProvider("設定"), rcb.Next())
                With rc.AddField("align", _GetAlignFieldProvider(), rcb.Next())
                    Select Case col.Type
                        Case Fetch.EType.NUMBER
                            ' Number columns default to right alignment; other types keep the
                            ' combo's initial value unless saved settings override it.
                            .Value = "right"
                    End Select
                End With
                Select Case Me.Wizard.TemplateType
                    Case Wizard.ETemplateType.MULTI
                        If Me.Wizard.ExcelSheetMode = False Then
                            Select Case col.Type
                                Case Fetch.EType.UNKNOWN, Fetch.EType.NUMBER
                                    rc.AddField("sum", New CInputFieldProvider(teltarix.common.SCM.MSCM.Bool()), rcb.Next())
                                ' Non-summable columns get a plain field under a different key, so
                                ' _CreateSelectSetting saves no sum for them.
                                Case Else
                                    rc.AddField("_sum", New teltarix.table.CFieldProvider, rcb.Next())
                            End Select
                        End If
                End Select
                rcb = Nothing

                ' On first entry the first columns up to the limit are ticked; for example a
                ' single layout of 2 columns by 3 rows ticks the first six, and each row takes its
                ' caption from the column definition.
                If Me.Wizard.SelectSetting Is Nothing Then
                    If counter < maxColCount Then
                        rc.Fields("show").Value = True
                        counter += 1
                    End If
                    rc.Fields("caption").Value = Me.Wizard.Runner.Instance.Cols.GetByName(col_name).Caption
                Else
                    ' A column missing from the saved selection keeps the defaults set above, with
                    ' show left unticked and no caption.
                    If Me.Wizard.SelectSetting.Contains(col_name) Then
                        Dim sc As Hashtable = Me.Wizard.SelectSetting.Item(col_name)
                        rc.Fields("caption").Value = sc.Item("caption")
                        rc.Fields("format").Value = New FmEditFormat.ResultClass(sc.Item("format"))
                        rc.Fields("align").Value = sc.Item("align")
                        ' A saved tick is honoured only while room remains, so if the limit shrank
                        ' on the setup step the later columns come back unticked.
                        If sc.Item("show") AndAlso counter < maxColCount Then
                            rc.Fields("show").Value = True
                            counter += 1
                        End If
                        If rc.Fields.ContainsKey("sum") Then _
                            rc.Fields("sum").Value = sc.Item("sum")
                    End If
                End If

            Next
        End Using
        Me._ShowColsCount(counter, maxColCount)

    End Sub

    ''' <summary>
    ''' Built once and reused by every row, so the align list is loaded only on the first call.
    ''' </summary>
    Private Function _GetAlignFieldProvider() As teltarix.table.CFieldProvider
        If _AlignFieldProvider Is Nothing Then
            _AlignFieldProvider = New CInputFieldProvider(teltarix.common.SCM.MSCM _
                        .String().KeyIs("align").FieldNameIs("align").ControlTypeIs(teltarix.common.MEnum.EControlType.COMBO) _
                        .DropDownFieldsAre(teltarix.common.SCM.MSCM.String().FieldNameIs("caption")) _
                        .SelectTableBuilderIs(New _AlignSelectTableBuilder()) _
                        .ComboDisplayRuleIs(teltarix.common.MEnum.EComboDisplayRule.SELECT_ONLY) _
                        .DropDownWithValueIs(False) _
                        .ComboDisplayWithValueIs(False) _
                        .ComboAllowNullIs(False))
            _AlignFieldProvider.Load()
        End If
        Return _AlignFieldProvider
    End Function
    Private _AlignFieldProvider As CInputFieldProvider = Nothing

    ''' <summary>
    ''' Counts ticked show fields across all rows, refreshes the remaining-count label, and rejects
    ''' the edit when the field being validated is ticked and the count exceeds the limit; with a
    ''' limit of 6 and 7 ticks the message appears and the edit is cancelled.
    ''' </summary>
    Private Sub TblCols_FieldValidating(field As teltarix.table.UTable.CField, ByVal e As System.ComponentModel.CancelEventArgs) Handles TblCols.FieldValidating

        If field.Key = "show" Then
            Dim maxColsCount As Integer = _GetMaxColsCount()
            Dim colsCount As Integer = 0
            For Each rc As teltarix.table.UTable.CRecord In Me.TblCols.Content.Records
                If CBool(rc.Fields.Item("show").Value) Then
                    colsCount += 1
                End If
            Next
            _ShowColsCount(colsCount, maxColsCount)
            If (CBool(field.Value) AndAlso colsCount > maxColsCount) Then
                System.Windows.Forms.MessageBox.Show("表示できるのは" & maxColsCount & "列までです。")
                e.Cancel = True
            End If
        End If

    End Sub

    ''' <summary>
    ''' Opens the format editor with the row's current format and the column's type, and stores a
    ''' new result only when the dialog returns one.
    ''' </summary>
    Private Sub TblCols_FieldButtonClick(field As teltarix.table.UTable.CField) Handles TblCols.FieldButtonClick
        If field.Key = "btn_format" Then
            Dim record As teltarix.table.UTable.CRecord = field.Record
            Dim col As Fetch.Col = Me.Wizard.Runner.Instance.Cols.GetByName(record.Fields.Item("col_name").Value)
            Dim format As String = CType(record.Fields.Item("format").Value, FmEditFormat.ResultClass).Format
            Using dlg As New FmEditFormat(format, col.Type)
                dlg.ShowDialog()
                If dlg.Result IsNot Nothing Then
                    record.Fields.Item("format").Value = dlg.Result
                End If
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Saves the current rows before going back so SafeLoad can restore them when this step is
    ''' shown again.
    ''' </summary>
    Private Sub BtnBack_Click(sender As Object, e As EventArgs) Handles BtnBack.Click

        Me.Wizard.SelectSetting = Me._CreateSelectSetting()
        Me.Wizard.Step = Wizard.EStep.SETUP
        Me.Close()

    End Sub

    ''' <summary>
    ''' The wizard builds its column setting from the saved selection; if that setting is empty the
    ''' form stays open and Step keeps its previous value.
    ''' </summary>
    Private Sub BtnExecute_Click(sender As Object, e As EventArgs) Handles BtnExecute.Click

        Me.Wizard.SelectSetting = Me._CreateSelectSetting()
        Me.Wizard.CreateColsSetting()
        If Me.Wizard.ColsSetting.Count = 0 Then
            System.Windows.Forms.MessageBox.Show("列を必ず1つ以上表示するようにして下さい。")
            Return
        End If
        Me.Wizard.Step = Wizard.EStep.EXECUTE
        Me.Close()

    End Sub

    ''' <summary>
    ''' Capacity is cells per page for single reports, a fixed 50 in Excel sheet mode, the layout's
    ''' maximum columns for list reports, and 0 for any other template type, which leaves no column
    ''' shown.
    ''' </summary>
    Private Function _GetMaxColsCount() As Integer
        Select Case Me.Wizard.TemplateType
            Case Wizard.ETemplateType.SINGLE
                Dim layout As Wizard.SingleLayoutClass = Me.Wizard.SingleLayout
                Return layout.Cols * layout.Rows
            Case Wizard.ETemplateType.MULTI
                If Me.Wizard.ExcelSheetMode Then
                    Return 50
                Else
                    Return Me.Wizard.MultiLayout.MaxCols
                End If
            Case Else
                Return 0
        End Select
    End Function

    Private Sub _ShowColsCount(colsCount As Integer, maxColsCount As Integer)
        ' Shows the capacity and the remaining count, capacity minus ticked columns.
        Me.LblColsCount.Text = "全部で " & maxColsCount & " 列表示可能です。（残り " & (maxColsCount - colsCount) & " 列）"
    End Sub

    ''' <summary>
    ''' Produces a hashtable keyed by column name in the same shape SafeLoad reads back: caption and
    ''' show always, plus format text, align and sum where the row has those fields. Hashtable.Add
    ''' throws on a repeated key, so column names must be unique.
    ''' </summary>
    Private Function _CreateSelectSetting() As Hashtable
        Dim result As New Hashtable
        For Each rc As teltarix.table.UTable.CRecord In Me.TblCols.Content.Records
            Dim col_name As String = rc.Fields.Item("col_name").Value
            Dim sv As New Hashtable
            sv.Add("caption", rc.Fields.Item("caption").Value)
            sv.Add("show", rc.Fields.Item("show").Value)
            If rc.Fields.ContainsKey("format") Then _
                sv.Add("format", CType(rc.Fields.Item("format").Value, FmEditFormat.ResultClass).Format)
            If rc.Fields.ContainsKey("align") Then _
                sv.Add("align", rc.Fields.Item("align").Value)
            If rc.Fields.ContainsKey("sum") Then _
                sv.Add("sum", rc.Fields.Item("sum").Value)
            result.Add(col_name, sv)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Supplies the align combo's choices: the align column holds the stored value and caption
    ''' holds the text shown in the dropdown.
    ''' </summary>
    Private Class _AlignSelectTableBuilder
        Implements teltarix.common.ISelectTableBuilder

        Public Function CreateSelectTable(schema As teltarix.common.CInputSchema) As DataTable _
                Implements teltarix.common.ISelectTableBuilder.CreateSelectTable
            Dim result As New DataTable
            result.Columns.Add("align", GetType(String))
            result.Columns.Add("caption", GetType(String))
            result.Rows.Add("left", "<左寄せ")
            result.Rows.Add("center", "中央寄せ")
            result.Rows.Add("right", "右寄せ>")
            Return result
        End Function
    End Class

End Class
