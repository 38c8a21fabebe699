' An abstract input table built on UTable. It re-raises the per-field events of its input fields
' as table-level events, and fills its records from a DataTable, either flat or as nested
' parent/child records. It applies colour, border, alignment and font settings from a style entry,
' and can number records automatically. It also validates or clears fields in bulk. Edits run
' inside a CSmartEditBlock that records which content/key pairs were smart-validated and raises
' ContentSmartValidated for each pair once the block is disposed.
Imports System.Drawing.Drawing2D
Imports System.Drawing
Imports System.ComponentModel
Imports System.Data
Imports System.Windows.Forms
Imports System.Collections.Generic
Imports teltarix.table
Imports teltarix.common.Cast
Imports teltarix.common.Style

'テーブル配置のコントロールに入力を可能とする拡張をした、入力用テーブルの基礎クラスです。
Public MustInherit Class UInputTableBase
    Inherits UTable
    Implements IDynamicStyle
    Implements IInitializeBlock
    Implements IEditedValidatable
    Implements ILoadable
    Implements UTabControlBase.ISelectable

    ''' <summary>
    ''' The handler is passed ByRef, so a subscriber can swap in its own validate handler. Because
    ''' _SetUpValidateHandler also takes it ByRef, the new value flows back to the field that asked.
    ''' </summary>
    Public Event SetUpValidateHandler(ByVal [field] As CField, ByRef handler As CValidateHandler)
    ''' <summary>
    ''' ByRef like SetUpValidateHandler, so a subscriber may replace the key handler the field will
    ''' use.
    ''' </summary>
    Public Event SetUpKeyHandler(ByVal [field] As CField, ByRef handler As CKeyHandler)
    ''' <summary>
    ''' ByRef, so a subscriber may supply or replace the search handler for the field.
    ''' </summary>
    Public Event SetUpSearchHandler(ByVal [field] As CField, ByRef handler As CSearchHandlerBase)
    ''' <summary>
    ''' Raised through _SetUpWrapper. A subscriber may assign the wrapper ByRef, using the inside
    ''' values and the wrapper field provider it is given.
    ''' </summary>
    Public Event SetUpWrapper(ByVal [field] As CField, ByVal insides As List(Of IValue), ByVal wrapperFieldProvider As CWrapperFieldProvider, ByRef wrapper As CWrapperInput)
    ''' <summary>
    ''' Subscribers may add IDisposable blocks to the list, which the field owns for the duration of
    ''' its validation.
    ''' </summary>
    Public Event FieldStartValidating(ByVal [field] As CField, ByVal e As IInput.CStartValidateEventArgs, ByVal blocks As List(Of IDisposable))
    Public Event FieldSmartValidating(ByVal [field] As CField, ByVal e As CancelEventArgs)
    ''' <summary>
    ''' Same pattern as FieldStartValidating: disposables added to blocks are handed back to the
    ''' field for the search.
    ''' </summary>
    Public Event FieldStartSearch(ByVal [field] As CField, ByVal e As IInput.CStartSearchEventArgs, ByVal blocks As List(Of IDisposable))
    Public Event FieldSearch(ByVal [field] As CField)
    Public Event FieldDMLCreating(ByVal [field] As CField, ByVal dml As CDBTableDML)
    ''' <summary>
    ''' Setting cancel to True, which is passed ByRef through _DataRowLoading, lets a subscriber
    ''' veto the field loading this row.
    ''' </summary>
    Public Event FieldDataRowLoading(ByVal [field] As CField, ByVal row As DataRow, ByRef cancel As Boolean)
    Public Event FieldDataRowLoaded(ByVal [field] As CField, ByVal row As DataRow)
    Public Event ContentSmartValidated(ByVal content As CContent, ByVal key As Object)
    ''' <summary>
    ''' Raised once per record built by ShowData before it is added. Setting cancel stops the whole
    ''' ShowData run and makes it return False, leaving records already added in place.
    ''' </summary>
    Public Event ShowDataRecordAdding(ByVal record As CRecord, ByVal row As DataRow, ByRef cancel As Boolean)

    ''' <summary>
    ''' Uses an input-specific keyboard operation unless a caller supplies its own.
    ''' </summary>
    Public Sub New()
        Me.New(New CInputKeyboardOperation())
    End Sub

    Public Sub New(ByVal keyboardOperation As CKeyboardOperation)
        MyBase.New(keyboardOperation)
        ' Default grid row height of 24 for input tables.
        DefaultGridSize.Row = 24
    End Sub

    ''' <summary>
    ''' Loads every input field provider in the header, body and footer record provider chains. A
    ''' content whose provider is Nothing or not a CInputRecordProviderBase fails the TypeOf test
    ''' and is skipped.
    ''' </summary>
    Public Overridable Sub Load() Implements ILoadable.Load
        If TypeOf Me.HeaderContent.RecordProvider Is CInputRecordProviderBase Then
            CType(Me.HeaderContent.RecordProvider, CInputRecordProviderBase).Load()
        End If
        If TypeOf Me.Content.RecordProvider Is CInputRecordProviderBase Then
            CType(Me.Content.RecordProvider, CInputRecordProviderBase).Load()
        End If
        If TypeOf Me.FooterContent.RecordProvider Is CInputRecordProviderBase Then
            CType(Me.FooterContent.RecordProvider, CInputRecordProviderBase).Load()
        End If
    End Sub
    ''' <summary>
    ''' Walks the record provider chain of one content from the top provider through each
    ''' ChildRecordProvider. It calls Load on every field provider that is a
    ''' CInputFieldProviderBase; this is the same walk as CInputRecordProviderBase.Load.
    ''' </summary>
    Private Sub _Load_aux(ByVal targetContent As CContent)
        Dim recordp As CRecordProvider = targetContent.RecordProvider
        While recordp IsNot Nothing
            For Each desc As CFieldDesc In recordp.FieldDescs.Values
                If TypeOf desc.Provider Is CInputFieldProviderBase Then
                    CType(desc.Provider, CInputFieldProviderBase).Load()
                End If
            Next
            recordp = recordp.ChildRecordProvider
        End While
    End Sub


    ''' <summary>
    ''' Routes every event of one input field to this table's private relays, which cast the sender
    ''' to CField. Fields wired here must therefore be CField instances. No matching RemoveHandler
    ''' appears here.
    ''' </summary>
    Friend Sub addInputEventHandlers(ByVal field As IInput)
        AddHandler field.SetUpValidateHandler, AddressOf Me._SetUpValidateHandler
        AddHandler field.SetUpKeyHandler, AddressOf Me._SetUpKeyHandler
        AddHandler field.SetUpSearchHandler, AddressOf Me._SetUpSearchHandler
        AddHandler field.StartValidating, AddressOf Me._StartValidating
        AddHandler field.SmartValidating, AddressOf Me._SmartValidating
        AddHandler field.StartSearch, AddressOf Me._StartSearch
        AddHandler field.Search, AddressOf Me._Search
        AddHandler field.DMLCreating, AddressOf Me._DMLCreating
        AddHandler field.DataRowLoading, AddressOf Me._DataRowLoading
        AddHandler field.DataRowLoaded, AddressOf Me._DataRowLoaded
    End Sub

    Private Sub _SetUpValidateHandler(ByVal sender As Object, ByRef handler As CValidateHandler)
        RaiseEvent SetUpValidateHandler(DirectCast(sender, CField), handler)
    End Sub
    Private Sub _SetUpKeyHandler(ByVal sender As Object, ByRef handler As CKeyHandler)
        RaiseEvent SetUpKeyHandler(DirectCast(sender, CField), handler)
    End Sub
    Private Sub _SetUpSearchHandler(ByVal sender As Object, ByRef handler As CSearchHandlerBase)
        RaiseEvent SetUpSearchHandler(DirectCast(sender, CField), handler)
    End Sub

    Private Sub _StartValidating(ByVal sender As Object, ByVal e As IInput.CStartValidateEventArgs, ByVal blocks As List(Of IDisposable))
        RaiseEvent FieldStartValidating(DirectCast(sender, CField), e, blocks)
    End Sub

    Private Sub _SmartValidating(ByVal sender As Object, ByVal e As CancelEventArgs)
        RaiseEvent FieldSmartValidating(DirectCast(sender, CField), e)
    End Sub
    Private Sub _StartSearch(ByVal sender As Object, ByVal e As IInput.CStartSearchEventArgs, ByVal blocks As List(Of IDisposable))
        RaiseEvent FieldStartSearch(DirectCast(sender, CField), e, blocks)
    End Sub
    Private Sub _Search(ByVal sender As Object)
        RaiseEvent FieldSearch(DirectCast(sender, CField))
    End Sub
    ''' <summary>
    ''' Friend, not a handler: code creating a wrapper calls this directly with the field, so no
    ''' sender cast is needed.
    ''' </summary>
    Friend Sub _SetUpWrapper(ByVal field As CField, ByVal insides As List(Of IValue), ByVal wrapperFieldProvider As CWrapperFieldProvider, ByRef wrapper As CWrapperInput)
        RaiseEvent SetUpWrapper(field, insides, wrapperFieldProvider, wrapper)
    End Sub

    Friend Sub _DMLCreating(ByVal sender As Object, ByVal dml As CDBTableDML)
        RaiseEvent FieldDMLCreating(DirectCast(sender, CField), dml)
    End Sub
    Friend Sub _DataRowLoading(ByVal sender As Object, ByVal row As DataRow, ByRef cancel As Boolean)
        RaiseEvent FieldDataRowLoading(DirectCast(sender, CField), row, cancel)
    End Sub
    Friend Sub _DataRowLoaded(ByVal sender As Object, ByVal row As DataRow)
        RaiseEvent FieldDataRowLoaded(DirectCast(sender, CField), row)
    End Sub

    '指定された DataTable のレコードを順次追加する。戻り値はキャンセルされずに追加されたかを示す。
    Public Function ShowData(ByVal dataTable As DataTable) As Boolean
        ' RenderBlock and EditBlock are both held for the whole load. Repainting is held back
        ' until the end, and disposing the edit block raises any pending ContentSmartValidated
        ' events.
        Using Me.RenderBlock()
        Using Me.EditBlock()
            'レコードコンテンツのクリア
            Me.Content.ClearRecord()

            '親子テーブルレイアウト解決
            Me.UpdateLayout()

            ' Cached focus, column and field render data refer to the records just cleared, so
            ' they are dropped before new records are built.
            Me.RenderCache.FocusField = Nothing
            Me.RenderCache.Cols.Clear()
            Me.RenderCache.Fields.Clear()

            'データテーブルのカラム名、インデックスマップ
            Dim colMap As New Dictionary(Of String, Integer)
            ' Keys are upper-cased so field keys match column names regardless of case. Two
            ' columns differing only in case, such as "Code" and "CODE", make Dictionary.Add
            ' throw.
            For i As Integer = 0 To dataTable.Columns.Count - 1
                colMap.Add(dataTable.Columns(i).ColumnName.ToUpper(), i)
            Next
            ' With no record provider on the body content, nothing is added and the function falls
            ' through to its end, returning False.
            If Me.Content.RecordProvider IsNot Nothing Then
                If Me.Content.RecordProvider.ChildRecordProvider IsNot Nothing Then
                    '親子テーブルの場合
                    Return Me._ShowData(dataTable, colMap)
                Else
                    Return Me._ShowDataL(dataTable, colMap)
                End If
            End If
        End Using
        End Using
    End Function

    ''' <summary>
    ''' Flat load: one record per DataRow, all created by the same body content. An empty DataTable
    ''' adds nothing and returns True.
    ''' </summary>
    Private Function _ShowDataL(ByVal dataTable As DataTable, ByVal colMap As Dictionary(Of String, Integer)) As Boolean
        Dim copiable As List(Of Object) = Nothing
        For Each row As DataRow In dataTable.Rows
            Dim isCancel As Boolean

            ' The copiable key list is built once from the first record and reused for all rows.
            ' Every record from Content.CreateRecord is taken to share the same field keys.
            Dim record As CRecord = Me.Content.CreateRecord()
            If copiable Is Nothing Then
                copiable = New List(Of Object)
                For Each key As Object In record.Fields.Keys
                    ' Only input and light fields receive column values; other field kinds keep
                    ' what CreateRecord gave them.
                    If TypeOf record.Fields(key) Is CInputField OrElse TypeOf record.Fields(key) Is CLightField Then
                        If colMap.ContainsKey(key.ToString().ToUpper()) Then
                            copiable.Add(key)
                        End If
                    End If
                Next
            End If

            '設定するレコードのスキーマをループして
            For Each key As Object In copiable
                '指定されたテーブルのフィールドに値設定
                record.Fields(key).Value = MCast.NullToNothing(row(colMap(key.ToString().ToUpper())))
            Next

            'イベント
            isCancel = False
            ' Unlike showData_addRecord, value assignment above is not wrapped in Try, so a
            ' failing conversion ends the load with an exception.
            RaiseEvent ShowDataRecordAdding(record, row, isCancel)

            If Not isCancel Then
                Me.Content.AddRecord(record)
            Else
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Parent/child load. Each row descends through existing parents while it matches the last
    ''' record added at that level. It then adds one new record at the first mismatching level and
    ''' at every level below it.
    ''' </summary>
    Private Function _ShowData(ByVal dataTable As DataTable, ByVal colMap As Dictionary(Of String, Integer)) As Boolean
        For Each row As DataRow In dataTable.Rows
            'コンテンツをループ
            Dim targetContent As CContent = Me.Content
            ' Example with break key CODE on the parent level and rows (A,1),(A,2),(B,3). Row 1
            ' finds no last record, so it adds parent A and child 1. Row 2 matches A and descends
            ' to the child content, whose provider has no child provider, so it adds only child 2
            ' under A. Row 3 differs from A and adds parent B with child 3.
            While targetContent.RecordProvider.ChildRecordProvider IsNot Nothing AndAlso targetContent.LastAddedRecord IsNot Nothing
                Dim same As Boolean
                '最後に追加されたデータクラスからスキーマが一致しているか判定
                If TypeOf targetContent.RecordProvider Is CInputRecordProviderBase AndAlso CType(targetContent.RecordProvider, CInputRecordProviderBase).BreakKeys IsNot Nothing Then
                    ' With BreakKeys set, only those keys decide whether the row belongs to the
                    ' last parent; otherwise every input field present as a column must match.
                    same = Me._isSame(dataTable, row, targetContent.LastAddedRecord, CType(targetContent.RecordProvider, CInputRecordProviderBase).BreakKeys)
                Else
                    same = Me._isSame(dataTable, row, targetContent.LastAddedRecord)
                End If
                If Not same Then
                    Exit While
                End If
                targetContent = targetContent.LastAddedRecord.Child
            End While
            ' After each add the loop moves into the new record's child content. It stops when the
            ' record has no child content, so one row fills every level from the mismatch down.
            While targetContent IsNot Nothing
                If Not Me.showData_addRecord(row, targetContent, colMap) Then
                    Return False
                End If
                targetContent = targetContent.LastAddedRecord.Child
            End While

        Next
        Return True
    End Function

    ''' <summary>
    ''' A break key whose field key is not a column of the DataTable is ignored, not counted as a
    ''' mismatch. The key must name a CInputField in the record, because of the CType.
    ''' </summary>
    Private Function _isSame(ByVal dataTable As DataTable, ByVal row As DataRow, ByVal record As CRecord, ByVal breakKeys As List(Of Object)) As Boolean
        For Each key As Object In breakKeys
            Dim field As CInputField = CType(record.Fields(key), CInputField)
            If dataTable.Columns.Contains(field.Key) Then
                If Not Me._isSame_Aux(field, MCast.NullToNothing(row(field.Key))) Then
                    Return False
                End If
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Same comparison as the break-key overload, but over every CInputField in the record; light
    ''' and other fields are not compared.
    ''' </summary>
    Private Function _isSame(ByVal dataTable As DataTable, ByVal row As DataRow, ByVal record As CRecord) As Boolean
        For Each field As CField In record.Fields.Values
            If TypeOf field Is CInputField Then
                If dataTable.Columns.Contains(field.Key) Then
                    If Not Me._isSame_Aux(field, MCast.NullToNothing(row(field.Key))) Then
                        Return False
                    End If
                End If
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' A null field matches only a null or DBNull value. Otherwise the field's value is compared
    ''' with v after CValue.Regularize to the field's value type, so a column value of a different
    ''' type can still compare equal.
    ''' </summary>
    Private Function _isSame_Aux(ByVal i As IInput, ByVal v As Object) As Boolean
        If i.IsNull() Then
            Return MCast.NullToNothing(v) Is Nothing
        Else
            Return i.Value(Nothing).Equals(CValue.Regularize(v, i.ValueType()))
        End If
    End Function

    ''' <summary>
    ''' Builds one record for targetContent, copies matching columns into its input and light
    ''' fields, raises ShowDataRecordAdding and adds it unless cancelled. False tells _ShowData to
    ''' stop.
    ''' </summary>
    Private Function showData_addRecord(ByVal row As DataRow, ByVal targetContent As CContent, ByVal colMap As Dictionary(Of String, Integer)) As Boolean
        Dim isCancel As Boolean

        Dim record As CRecord = targetContent.CreateRecord()
        '設定するレコードのスキーマをループして
        For Each key As Object In record.Fields.Keys
            Dim field As CField = record.Fields(key)

            If TypeOf field Is CInputField OrElse TypeOf field Is CLightField Then
                ' A value that cannot be set is swallowed per field. The field keeps its created
                ' value and the remaining fields are still copied.
                Try
                    Dim columnName As String = key.ToString().ToUpper()
                    If colMap.ContainsKey(columnName) Then
                        '指定されたテーブルのフィールドに値設定
                        field.Value = MCast.NullToNothing(row(colMap(columnName)))
                    End If
                Catch ex As Exception
                End Try
            End If
        Next

        'イベント
        isCancel = False
        RaiseEvent ShowDataRecordAdding(record, row, isCancel)

        If Not isCancel Then
            targetContent.AddRecord(record)
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Style class name passed to MStyle.GetEntry by ApplyStyle.
    ''' </summary>
    Private _StyleClass As String = Nothing
    Public Property StyleClass() As String
        Get
            Return Me._StyleClass
        End Get
        Set(ByVal value As String)
            Me._StyleClass = value
            ' The style is reapplied immediately only once the owning UForm has finished
            ' initializing. Before that the value is just stored for a later ApplyStyle call.
            If (TypeOf Me.TopLevelControl Is UForm) AndAlso CType(Me.TopLevelControl, UForm).IsInitialized Then
                Using Me.RenderBlock()
                    Me.ApplyStyle()
                End Using
            End If
        End Set
    End Property
    ''' <summary>
    ''' Clears the form message when focus moves between fields inside this table, but only while
    ''' the table itself holds focus.
    ''' </summary>
    Private Sub UInputTableBase_FieldLeave(ByVal field As CField) Handles Me.FieldLeave
        If TypeOf Me.TopLevelControl Is UForm Then
            If Me.Focused Then
                CType(Me.TopLevelControl, UForm).ClearMessage()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Leaving the table clears the form message unconditionally.
    ''' </summary>
    Private Sub UInputTableBase_Leave(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Leave
        If TypeOf Me.TopLevelControl Is UForm Then
            CType(Me.TopLevelControl, UForm).ClearMessage()
        End If
    End Sub
    ''' <summary>
    ''' Returns the IInput at key for each body record that has one. Records lacking the key are
    ''' skipped, so list positions need not match record positions.
    ''' </summary>
    Public Function InputFieldList(ByVal key As Object) As List(Of IInput)
        Dim result As New List(Of IInput)

        For Each record As CRecord In Me.Content.Records
            If record.Fields.ContainsKey(key) Then
                If TypeOf record.Fields(key) Is IInput Then
                    result.Add(record.Fields(key))
                End If
            End If
        Next
        Return result
    End Function
    ''' <summary>
    ''' One inner list per body record, so the outer list lines up with Content.Records. Inner lists
    ''' skip missing or non-input keys; for keys ("A","B") where a record lacks "A", its list holds
    ''' only the "B" field at position 0.
    ''' </summary>
    Public Function InputFieldMultiList(ByVal ParamArray keys As Object()) As List(Of List(Of IInput))
        Dim result As New List(Of List(Of IInput))

        For Each record As CRecord In Me.Content.Records
            Dim rowList As New List(Of IInput)
            For Each key As Object In keys
                If record.Fields.ContainsKey(key) Then
                    If TypeOf record.Fields(key) Is IInput Then
                        rowList.Add(record.Fields(key))
                    End If
                End If
            Next
            result.Add(rowList)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Looks up the style entry for category "all", element "table" and this table's StyleClass,
    ''' then applies it.
    ''' </summary>
    Public Sub ApplyStyle() Implements IDynamicStyle.ApplyStyle
        Me._applyStyle_aux(MStyle.GetEntry( _
            "all", _
            "table", _
            Me.StyleClass))
    End Sub
    ''' <summary>
    ''' Each setting is taken from the entry when present, otherwise reset to a fixed default.
    ''' Reapplying with a different class therefore leaves no values from the previous class behind,
    ''' except where noted below.
    ''' </summary>
    Private Sub _applyStyle_aux(ByVal entry As Hashtable)
        If MStyle.HasSetting(entry, "forecolor") Then
            Setting.ForeColor = MStyle.ToColor(entry("forecolor"))
        Else
            Setting.ForeColor = Color.Black
        End If
        ' ChangedForeColor is stored on this table, not on Setting.
        If MStyle.HasSetting(entry, "changedforecolor") Then
            ChangedForeColor = MStyle.ToColor(entry("changedforecolor"))
        Else
            ChangedForeColor = Color.Blue
        End If
        If MStyle.HasSetting(entry, "backcolor") Then
            Setting.BackColor = MStyle.ToColor(entry("backcolor"))
        Else
            Setting.BackColor = Color.White
        End If
        If MStyle.HasSetting(entry, "alterbackcolor") Then
            Setting.AlterBackColor = MStyle.ToColor(entry("alterbackcolor"))
        Else
            Setting.AlterBackColor = Color.Beige
        End If

        If MStyle.HasSetting(entry, "rangedforecolor") Then
            Setting.RangedForeColor = MStyle.ToColor(entry("rangedforecolor"))
        Else
            Setting.RangedForeColor = Color.Transparent
        End If
        If MStyle.HasSetting(entry, "rangedbackcolor") Then
            Setting.RangedBackColor = MStyle.ToColor(entry("rangedbackcolor"))
        Else
            Setting.RangedBackColor = Color.LightGreen
        End If

        If MStyle.HasSetting(entry, "draggingforecolor") Then
            Setting.DraggingForeColor = MStyle.ToColor(entry("draggingforecolor"))
        Else
            Setting.DraggingForeColor = Color.Transparent
        End If
        If MStyle.HasSetting(entry, "draggingbackcolor") Then
            Setting.DraggingBackColor = MStyle.ToColor(entry("draggingbackcolor"))
        Else
            Setting.DraggingBackColor = Color.LightGreen
        End If

        If MStyle.HasSetting(entry, "buttonbackcolor") Then
            Setting.ButtonBackColor = MStyle.ToColor(entry("buttonbackcolor"))
        Else
            Setting.ButtonBackColor = Color.LightGray
        End If

        If MStyle.HasSetting(entry, "captionbackcolor") Then
            Setting.CaptionBackColor = MStyle.ToColor(entry("captionbackcolor"))
        Else
            Setting.CaptionBackColor = Color.Silver
        End If
        If MStyle.HasSetting(entry, "captionforecolor") Then
            Setting.CaptionForeColor = MStyle.ToColor(entry("captionforecolor"))
        Else
            Setting.CaptionForeColor = Color.Black
        End If
        If MStyle.HasSetting(entry, "focuscaptionbackcolor") Then
            Setting.FocusCaptionBackColor = MStyle.ToColor(entry("focuscaptionbackcolor"))
        Else
            Setting.FocusCaptionBackColor = Color.CornflowerBlue
        End If
        If MStyle.HasSetting(entry, "focuscaptionforecolor") Then
            Setting.FocusCaptionForeColor = MStyle.ToColor(entry("focuscaptionforecolor"))
        Else
            Setting.FocusCaptionForeColor = Color.Transparent
        End If

        If MStyle.HasSetting(entry, "focusbackcolor") Then
            Setting.FocusBackColor = MStyle.ToColor(entry("focusbackcolor"))
        Else
            Setting.FocusBackColor = Color.LightCyan
        End If
        If MStyle.HasSetting(entry, "focusforecolor") Then
            Setting.FocusForeColor = MStyle.ToColor(entry("focusforecolor"))
        Else
            Setting.FocusForeColor = Color.Transparent
        End If

        If MStyle.HasSetting(entry, "focusrecordbackcolor") Then
            Setting.FocusRecordBackColor = MStyle.ToColor(entry("focusrecordbackcolor"))
        Else
            Setting.FocusRecordBackColor = Color.PeachPuff
        End If
        If MStyle.HasSetting(entry, "focusrecordforecolor") Then
            Setting.FocusRecordForeColor = MStyle.ToColor(entry("focusrecordforecolor"))
        Else
            Setting.FocusRecordForeColor = Color.Transparent
        End If
        If MStyle.HasSetting(entry, "focusrecordcaptionbackcolor") Then
            Setting.FocusRecordCaptionBackColor = MStyle.ToColor(entry("focusrecordcaptionbackcolor"))
        Else
            Setting.FocusRecordCaptionBackColor = Color.CornflowerBlue
        End If
        If MStyle.HasSetting(entry, "focusrecordcaptionforecolor") Then
            Setting.FocusRecordCaptionForeColor = MStyle.ToColor(entry("focusrecordcaptionforecolor"))
        Else
            Setting.FocusRecordCaptionForeColor = Color.Transparent
        End If
        If MStyle.HasSetting(entry, "includefocusrecordcaptionbackcolor") Then
            Setting.IncludeFocusRecordCaptionBackColor = MStyle.ToColor(entry("includefocusrecordcaptionbackcolor"))
        Else
            Setting.IncludeFocusRecordCaptionBackColor = Color.Transparent
        End If
        If MStyle.HasSetting(entry, "includefocusrecordcaptionforecolor") Then
            Setting.IncludeFocusRecordCaptionForeColor = MStyle.ToColor(entry("includefocusrecordcaptionforecolor"))
        Else
            Setting.IncludeFocusRecordCaptionForeColor = Color.Transparent
        End If

        If MStyle.HasSetting(entry, "bordercolor") Then
            Setting.BorderColor = MStyle.ToColor(entry("bordercolor"))
        Else
            Setting.BorderColor = Color.Gray
        End If
        ' Border style names map to UTable.EBorderStyle. A name not listed matches no Case and
        ' leaves the current BorderStyle unchanged, not reset to DOT.
        If MStyle.HasSetting(entry, "borderstyle") Then
            Select Case entry("borderstyle")
                Case "solid"
                    Setting.BorderStyle = UTable.EBorderStyle.SOLID
                Case "dot"
                    Setting.BorderStyle = UTable.EBorderStyle.DOT
                Case "dash"
                    Setting.BorderStyle = UTable.EBorderStyle.DASH
                Case "dashdot"
                    Setting.BorderStyle = UTable.EBorderStyle.DASHDOT
                Case "dashdotdot"
                    Setting.BorderStyle = UTable.EBorderStyle.DASHDOTDOT
                Case "bold"
                    Setting.BorderStyle = UTable.EBorderStyle.BOLD
            End Select
        Else
            Setting.BorderStyle = UTable.EBorderStyle.DOT
        End If

        ' Caption border defaults to SOLID; unknown names leave the current value, as with
        ' borderstyle.
        If MStyle.HasSetting(entry, "captionbordercolor") Then
            Setting.CaptionBorderColor = MStyle.ToColor(entry("captionbordercolor"))
        Else
            Setting.CaptionBorderColor = Color.Gray
        End If
        If MStyle.HasSetting(entry, "captionborderstyle") Then
            Select Case entry("captionborderstyle")
                Case "solid"
                    Setting.CaptionBorderStyle = UTable.EBorderStyle.SOLID
                Case "dot"
                    Setting.CaptionBorderStyle = UTable.EBorderStyle.DOT
                Case "dash"
                    Setting.CaptionBorderStyle = UTable.EBorderStyle.DASH
                Case "dashdot"
                    Setting.CaptionBorderStyle = UTable.EBorderStyle.DASHDOT
                Case "dashdotdot"
                    Setting.CaptionBorderStyle = UTable.EBorderStyle.DASHDOTDOT
                Case "bold"
                    Setting.CaptionBorderStyle = UTable.EBorderStyle.BOLD
            End Select
        Else
            Setting.CaptionBorderStyle = UTable.EBorderStyle.SOLID
        End If

        If MStyle.HasSetting(entry, "recordbordercolor") Then
            Setting.RecordBorderColor = MStyle.ToColor(entry("recordbordercolor"))
        Else
            Setting.RecordBorderColor = Color.Gray
        End If
        If MStyle.HasSetting(entry, "recordborderstyle") Then
            Select Case entry("recordborderstyle")
                Case "solid"
                    Setting.RecordBorderStyle = UTable.EBorderStyle.SOLID
                Case "dot"
                    Setting.RecordBorderStyle = UTable.EBorderStyle.DOT
                Case "dash"
                    Setting.RecordBorderStyle = UTable.EBorderStyle.DASH
                Case "dashdot"
                    Setting.RecordBorderStyle = UTable.EBorderStyle.DASHDOT
                Case "dashdotdot"
                    Setting.RecordBorderStyle = UTable.EBorderStyle.DASHDOTDOT
                Case "bold"
                    Setting.RecordBorderStyle = UTable.EBorderStyle.BOLD
            End Select
        Else
            Setting.RecordBorderStyle = UTable.EBorderStyle.SOLID
        End If
        If MStyle.HasSetting(entry, "fixedcolbordercolor") Then
            Setting.FixedColBorderColor = MStyle.ToColor(entry("fixedcolbordercolor"))
        Else
            Setting.FixedColBorderColor = Color.DimGray
        End If
        If MStyle.HasSetting(entry, "fixedcolborderstyle") Then
            Select Case entry("fixedcolborderstyle")
                Case "solid"
                    Setting.FixedColBorderStyle = UTable.EBorderStyle.SOLID
                Case "dot"
                    Setting.FixedColBorderStyle = UTable.EBorderStyle.DOT
                Case "dash"
                    Setting.FixedColBorderStyle = UTable.EBorderStyle.DASH
                Case "dashdot"
                    Setting.FixedColBorderStyle = UTable.EBorderStyle.DASHDOT
                Case "dashdotdot"
                    Setting.FixedColBorderStyle = UTable.EBorderStyle.DASHDOTDOT
                Case "bold"
                    Setting.FixedColBorderStyle = UTable.EBorderStyle.BOLD
            End Select
        Else
            Setting.FixedColBorderStyle = UTable.EBorderStyle.SOLID
        End If

        If MStyle.HasSetting(entry, "contentbackcolor") Then
            Setting.ContentBackColor = MStyle.ToColor(entry("contentbackcolor"))
        Else
            Setting.ContentBackColor = Color.DimGray
        End If

        If MStyle.HasSetting(entry, "headercontentbackcolor") Then
            Setting.HeaderContentBackColor = MStyle.ToColor(entry("headercontentbackcolor"))
        Else
            Setting.HeaderContentBackColor = Color.DarkGray
        End If
        If MStyle.HasSetting(entry, "footercontentbackcolor") Then
            Setting.FooterContentBackColor = MStyle.ToColor(entry("footercontentbackcolor"))
        Else
            Setting.FooterContentBackColor = Color.DarkGray
        End If

        ' Unrecognized alignment names leave the current value; only an absent key resets to LEFT.
        If MStyle.HasSetting(entry, "halign") Then
            Select Case entry("halign")
                Case "left"
                    Setting.HorizontalAlignment = UTable.EHAlign.LEFT
                Case "right"
                    Setting.HorizontalAlignment = UTable.EHAlign.RIGHT
                Case "middle"
                    Setting.HorizontalAlignment = UTable.EHAlign.MIDDLE
            End Select
        Else
            Setting.HorizontalAlignment = UTable.EHAlign.LEFT
        End If

        If MStyle.HasSetting(entry, "valign") Then
            Select Case entry("valign")
                Case "top"
                    Setting.VerticalAlignment = UTable.EVAlign.TOP
                Case "bottom"
                    Setting.VerticalAlignment = UTable.EVAlign.BOTTOM
                Case "middle"
                    Setting.VerticalAlignment = UTable.EVAlign.MIDDLE
            End Select
        Else
            Setting.VerticalAlignment = UTable.EVAlign.MIDDLE
        End If
        ' "bound" and "not_bound" are the only accepted values; anything else keeps the previous
        ' bound setting.
        If MStyle.HasSetting(entry, "leftbound") Then
            Select Case entry("leftbound")
                Case "bound"
                    Setting.LeftBound = UTable.EBound.BOUND
                Case "not_bound"
                    Setting.LeftBound = UTable.EBound.NOT_BOUND
            End Select
        Else
            Setting.LeftBound = UTable.EBound.NOT_BOUND
        End If
        If MStyle.HasSetting(entry, "topbound") Then
            Select Case entry("topbound")
                Case "bound"
                    Setting.TopBound = UTable.EBound.BOUND
                Case "not_bound"
                    Setting.TopBound = UTable.EBound.NOT_BOUND
            End Select
        Else
            Setting.TopBound = UTable.EBound.NOT_BOUND
        End If
        ' Fonts have no default: without a "font" or "captionfont" entry the existing font is
        ' kept. From here on presence is tested with ContainsKey rather than MStyle.HasSetting.
        If entry.ContainsKey("font") Then
            Setting.Font = MStyle.ToFont(entry("font"))
        End If
        If entry.ContainsKey("captionfont") Then
            Setting.CaptionFont = MStyle.ToFont(entry("captionfont"))
        End If

        ' The style value "gradient" selects ECaptionStyle.GRADATION; METALLIC is the default when
        ' the key is absent.
        If entry.ContainsKey("captionstyle") Then
            Select Case entry("captionstyle")
                Case "metallic"
                    Setting.CaptionStyle = UTable.ECaptionStyle.METALLIC
                Case "gradient"
                    Setting.CaptionStyle = UTable.ECaptionStyle.GRADATION
                Case "flat"
                    Setting.CaptionStyle = UTable.ECaptionStyle.FLAT
            End Select
        Else
            Setting.CaptionStyle = UTable.ECaptionStyle.METALLIC
        End If

        If entry.ContainsKey("stayvertical") Then
            Select Case entry("stayvertical")
                Case "stay"
                    Setting.StayVertical = UTable.EStay.STAY
                Case "not_stay"
                    Setting.StayVertical = UTable.EStay.NOT_STAY
            End Select
        Else
            Setting.StayVertical = UTable.EStay.NOT_STAY
        End If

        If entry.ContainsKey("stayhorizontal") Then
            Select Case entry("stayhorizontal")
                Case "stay"
                    Setting.StayHorizontal = UTable.EStay.STAY
                Case "not_stay"
                    Setting.StayHorizontal = UTable.EStay.NOT_STAY
            End Select
        Else
            Setting.StayHorizontal = UTable.EStay.NOT_STAY
        End If
    End Sub

    ''' <summary>
    ''' Colour set by ApplyStyle from "changedforecolor", Blue by default.
    ''' </summary>
    Public ChangedForeColor As Color
    ''' <summary>
    ''' Initialization happens inside a render block, so no painting occurs until the caller
    ''' disposes it.
    ''' </summary>
    Public Function GetInitializeBlock() As System.IDisposable Implements IInitializeBlock.GetInitializeBlock
        Return Me.RenderBlock()
    End Function

    ''' <summary>
    ''' When an editor is open, ends editing and returns LeaveEdit's result, so a rejected edit
    ''' yields False. With no editor there is nothing pending and the result is True.
    ''' </summary>
    Public Function RaiseEditedValidate() As Boolean Implements IEditedValidatable.RaiseEditedValidate
        If Me.Editor IsNot Nothing Then
            Return Me.LeaveEdit()
        End If
        Return True
    End Function
    ''' <summary>
    ''' True as soon as any CInputField in the record reports IsChanged. Light and other field kinds
    ''' are not considered.
    ''' </summary>
    Public Shared Function IsRecordChanged([record] As CRecord) As Boolean
        For Each field As CField In [record].Fields.Values
            If TypeOf field Is CInputField AndAlso CType(field, CInputField).IsChanged Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Keeps one field key numbered by record position. It hooks the table's LayoutUpdating event
    ''' when constructed and keeps that subscription for the table's life.
    ''' </summary>
    Private Class autoNumber
        Private key As Object
        Public Sub New(ByVal table As UTable, ByVal key As Object)
            Me.key = key
            AddHandler table.LayoutUpdating, AddressOf Me._BufferUpdating
        End Sub
        Private Sub _BufferUpdating(ByVal table As UTable)
            ' Renumbers only when the body layout cache is invalid, so layout passes that change
            ' no records cost nothing. The counter advances for every record, even one without the
            ' key. With three records where the second lacks it, the others get 1 and 3.
            If table.Content.LayoutCacheInvalid Then
                Dim index As Integer = 1
                For Each record As CRecord In table.Content.Records
                    If record.Fields.ContainsKey(key) Then
                        record.Fields.Item(key).ValueCommit(index)
                    End If
                    index += 1
                Next
            End If
        End Sub
    End Class
    ''' <summary>
    ''' Holds the numbering helpers so each stays referenced alongside its event subscription.
    ''' </summary>
    Private _autoNumbers As New List(Of autoNumber)
    ''' <summary>
    ''' Disables user sorting on the header caption for key, when the first header record has a
    ''' caption there, then starts automatic numbering. Calling it twice for one key adds a second
    ''' helper writing the same numbers.
    ''' </summary>
    Public Sub SetAutoNumber(ByVal key As Object)
        If Me.HeaderContent.Records.Count > 0 Then
            Dim record As CRecord = Me.HeaderContent.Records(0)

            If record.Fields.ContainsKey(key) AndAlso TypeOf record.Fields(key).Desc.Provider Is CCaptionFieldProvider Then
                CType(record.Fields(key).Desc.Provider, CCaptionFieldProvider).UserSortable = UTable.EAllow.DISABLE
            End If
        End If
        Me._autoNumbers.Add(New autoNumber(Me, key))
    End Sub

    ''' <summary>
    ''' Validates the field at key in every body record inside one edit block. It does not stop at
    ''' the first failure: all fields are validated and the result is False if any failed.
    ''' Smart-validation notices collected meanwhile are raised when the block is disposed.
    ''' </summary>
    Public Function RaiseValidate(ByVal key As Object, _
                                  Optional ByVal throwException As Boolean = False, _
                                  Optional ByVal startArgs As IInput.CStartValidateEventArgs = Nothing _
                                  ) As Boolean
        Dim result As Boolean = True
        Using Me.EditBlock()
            For Each record As CRecord In Me.Content.Records
                If record.Fields.ContainsKey(key) Then
                    If TypeOf record.Fields(key) Is IInput Then
                        If Not CType(record.Fields(key), IInput).RaiseValidate(throwException, startArgs) Then
                            result = False
                        End If
                    End If
                End If
            Next
        End Using
        Return result
    End Function

    ''' <summary>
    ''' With a selection range, clears every non-empty, focusable, editable cell in its matrix;
    ''' otherwise clears only the focused field when editable. Cleared input fields are flagged
    ''' IsChanged so they count as edits, as IsRecordChanged would report.
    ''' </summary>
    Public Sub FieldsClear()
        Using Me.RenderBlock()
        Using Me.EditBlock()
            If Me.SelectRange IsNot Nothing Then
                For Each fieldList As List(Of CField) _
                In Me.SelectRange.FieldMatrix()
                    For Each field As CField In fieldList
                        If field IsNot Nothing Then
                            If field.Focusable() Then
                                If field.Editable.Equals(EAllow.ENABLE) Then
                                    field.Clear()
                                    If TypeOf field Is IInput Then
                                        CType(field, IInput).IsChanged = True
                                    End If
                                End If
                            End If
                        End If
                    Next
                Next
            ElseIf Me.FocusField IsNot Nothing Then
                ' The single-field path checks Editable but not Focusable, unlike the range path
                ' above.
                If Me.FocusField.Editable.Equals(EAllow.ENABLE) Then
                    Me.FocusField.Clear()
                    If TypeOf Me.FocusField Is IInput Then
                        CType(Me.FocusField, IInput).IsChanged = True
                    End If
                End If
            End If
        End Using
        End Using
    End Sub

    ''' <summary>
    ''' Friend entry point used by CSmartEditBlock, since events can only be raised from inside the
    ''' declaring class.
    ''' </summary>
    Friend Sub raiseContentSmartValidated(ByVal targetContent As CContent, ByVal key As Object)
        RaiseEvent ContentSmartValidated(targetContent, key)
    End Sub

    ''' <summary>
    ''' Every edit block on this table is a CSmartEditBlock, which getSmartEditBlock's DirectCast
    ''' depends on.
    ''' </summary>
    Protected Overrides Function createEditBlock() As CEditBlock
        Return New CSmartEditBlock(Me)
    End Function
    Friend Function getSmartEditBlock() As CSmartEditBlock
        Return DirectCast(MyBase._EditBlock, CSmartEditBlock)
    End Function
    ''' <summary>
    ''' Edit block that collects smart-validated fields while open and reports them on dispose.
    ''' </summary>
    Public Class CSmartEditBlock
        Inherits CEditBlock
        ''' <summary>
        ''' Per content, the distinct field keys registered during this block; duplicates are
        ''' dropped in SmartRegist.
        ''' </summary>
        Public SmartEntry As New Dictionary(Of CContent, List(Of Object))
        Public Sub New(ByVal table As UTable)
            MyBase.New(table)
        End Sub
        ''' <summary>
        ''' Registers the field's content and key once. Registering field "A" of content C twice and
        ''' "B" once leaves C mapped to ("A","B"), giving two events on dispose.
        ''' </summary>
        Public Sub SmartRegist([field] As CField)
            If Not Me.SmartEntry.ContainsKey([field].Content()) Then
                Me.SmartEntry.Add([field].Content(), New List(Of Object)())
            End If
            Dim keys As List(Of Object) = Me.SmartEntry(field.Content())
            If Not keys.Contains(field.Key) Then
                keys.Add(field.Key)
            End If
            keys = Nothing
        End Sub
        ''' <summary>
        ''' Raises ContentSmartValidated once for each registered content/key pair when the block
        ''' ends. This is why bulk operations wrap their work in EditBlock.
        ''' </summary>
        Protected Overrides Sub onDispose()
            For Each content As CContent In Me.SmartEntry.Keys
                For Each key As Object In Me.SmartEntry(content)
                    DirectCast(Me.Table, UInputTableBase).raiseContentSmartValidated(content, key)
                Next
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Record provider for input tables; subclasses decide which input field provider serves a
    ''' given schema.
    ''' </summary>
    Public MustInherit Class CInputRecordProviderBase
        Inherits CRecordProvider
        ''' <summary>
        ''' Keys used by _ShowData to decide whether a row continues the last parent record; Nothing
        ''' means compare every input field.
        ''' </summary>
        Public BreakKeys As List(Of Object) = Nothing
        ''' <summary>
        ''' When True, AddField calls Strip on each schema before building its provider; AddFieldL
        ''' does not.
        ''' </summary>
        Public StripSchema As Boolean = False
        Protected MustOverride Function GetInputFieldProvider(ByVal schema As CInputSchema) As CInputFieldProviderBase
        ''' <summary>
        ''' Adds a full input field whose provider comes from the subclass's GetInputFieldProvider,
        ''' keyed by the schema's key.
        ''' </summary>
        Public Overloads Function AddField(ByVal schema As CInputSchema, Optional ByVal layout As CGrid.CRegion = Nothing) As CInputFieldDesc
            If Me.StripSchema Then
                schema.Strip()
            End If
            Return Me._AddField(Of CInputFieldDesc)(schema.Key, GetInputFieldProvider(schema), layout)
        End Function
        ''' <summary>
        ''' Adds a light field: the subclass's input provider wrapped in CLightFieldProvider,
        ''' described by a plain CFieldDesc.
        ''' </summary>
        Public Overloads Function AddFieldL(ByVal schema As CInputSchema, Optional ByVal layout As CGrid.CRegion = Nothing) As CFieldDesc
            Return MyBase.AddField(schema.Key, GetLightFieldProvider(schema), layout)
        End Function

        ''' <summary>
        ''' Takes its key from wrapperFactory.GetKey(), so this overload needs a factory even though
        ''' the parameter is Optional.
        ''' </summary>
        Public Overloads Function AddWrapperField(Optional ByVal wrapperFactory As IWrapperFactory = Nothing, Optional ByVal insides As List(Of Object) = Nothing, Optional ByVal condition As ICondition = Nothing) As CWrapperFieldDesc
            Return AddWrapperField(wrapperFactory.GetKey(), wrapperFactory, insides, condition)
        End Function
        Public Overloads Function AddWrapperField(ByVal key As Object, Optional ByVal wrapperFactory As IWrapperFactory = Nothing, Optional ByVal insides As List(Of Object) = Nothing, Optional ByVal condition As ICondition = Nothing) As CWrapperFieldDesc
            Return Me._AddField(Of CWrapperFieldDesc)(key, _
                                                     New CWrapperFieldProvider(wrapperFactory, _
                                                                               insides, _
                                                                               condition), _
                                                     Nothing)
        End Function

        ''' <summary>
        ''' Overridable so subclasses can change how light fields are built; by default it reuses
        ''' GetInputFieldProvider.
        ''' </summary>
        Public Overridable Function GetLightFieldProvider(ByVal schema As CInputSchema) As IFieldProvider
            Return New CLightFieldProvider(Me.GetInputFieldProvider(schema))
        End Function

        ''' <summary>
        ''' Loads every input field provider on this provider and on each ChildRecordProvider below
        ''' it, level by level.
        ''' </summary>
        Public Sub Load()
            Dim recordp As CRecordProvider = Me
            While recordp IsNot Nothing
                For Each desc As CFieldDesc In recordp.FieldDescs.Values
                    If TypeOf desc.Provider Is CInputFieldProviderBase Then
                        CType(desc.Provider, CInputFieldProviderBase).Load()
                    End If
                Next
                recordp = recordp.ChildRecordProvider
            End While
        End Sub

        Public Class CInputFieldDesc
            Inherits CFieldDesc
            ''' <summary>
            ''' Returns this descriptor's provider as the input field provider AddField stored
            ''' there.
            ''' </summary>
            Public Overridable Function InputProvider() As CInputFieldProviderBase
                Return Me.Provider
            End Function
        End Class
        Public Class CWrapperFieldDesc
            Inherits CFieldDesc
            ''' <summary>
            ''' Returns the CWrapperFieldProvider set up by AddWrapperField.
            ''' </summary>
            Public Function WrapperProvider() As CWrapperFieldProvider
                Return Me.Provider
            End Function
        End Class
    End Class

End Class
