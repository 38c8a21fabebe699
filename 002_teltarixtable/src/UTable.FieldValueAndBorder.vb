' Supplies three parts of UTable. For CField it covers event raising, validated value setting,
' tab-order navigation and clipboard handling. CBorder is a grid that collects a record's border
' lines and draws them. CContent holds the record list, tracks nesting and runs the render loop.
' CContent.render walks records in layout order, chains a new CBorder from the previously drawn
' record's border, lets the record fill it and then draws it. Value writes go through
' SetValueIfValidated, which raises the table's validating events and commits the value only when
' a disposable buffer closes. Adding, inserting and removing records run inside Table.RenderBlock
' and mark the top-level content's layout cache invalid.
Imports System.Windows.Forms
Imports System.Drawing
Imports System.ComponentModel

Partial Public Class UTable
Inherits Control

Partial Public Class CField

  Public Delegate Sub ValueChangedEventHandler(ByVal field As CField)
  Public Delegate Sub EditorValueChangedEventHandler(ByVal field As CField)
  Public Delegate Sub KeyPressEventHandler(ByVal field As CField, ByVal e As KeyPressEventArgs)
  Public Delegate Sub KeyDownEventHandler(ByVal field As CField, ByVal e As KeyEventArgs)
  Public Delegate Sub KeyUpEventHandler(ByVal field As CField, ByVal e As KeyEventArgs)
  Public Delegate Sub MouseDownEventHandler(ByVal field As CField, ByVal location As Point, ByVal e As MouseEventArgs)
  Public Delegate Sub MouseUpEventHandler(ByVal field As CField, ByVal location As Point, ByVal e As MouseEventArgs)
  Public Delegate Sub MouseMoveEventHandler(ByVal field As CField, ByVal location As Point, ByVal e As MouseEventArgs)
  Public Delegate Sub ClickEventHandler(ByVal field As CField, ByVal location As Point, ByVal e As MouseEventArgs)
  Public Delegate Sub DoubleClickEventHandler(ByVal field As CField, ByVal location As Point, ByVal e As MouseEventArgs)
  ''' <summary>
  ''' editable is passed ByRef so an EditStarting handler can change the permission the caller then
  ''' acts on; the handled and cancel flags of the Selected, Entering and FocusNext handlers work
  ''' the same way.
  ''' </summary>
  Public Delegate Sub EditStartingEventHandler(ByVal field As CField, ByRef editable As EAllow)
  Public Delegate Sub EditStartEventHandler(ByVal field As CField, ByVal editor As IEditor)
  Public Delegate Sub EditFinishedEventHandler(ByVal field As CField)
  Public Delegate Sub ValidatingEventHandler(ByVal field As CField, ByVal e As CancelEventArgs)
  Public Delegate Sub ValidatedEventHandler(ByVal field As CField)
  Public Delegate Sub ButtonClickEventHandler(ByVal field As CField)
  Public Delegate Sub SelectedEventHandler(ByVal field As CField, ByRef handled As Boolean)
  Public Delegate Sub EnteringEventHandler(ByVal field As CField, ByRef cancel As Boolean)
  Public Delegate Sub EnterEventHandler(ByVal field As CField)
  Public Delegate Sub LeaveEventHandler(ByVal field As CField)
  Public Delegate Sub FocusNextFieldEventHandler(ByVal field As CField, ByVal forward As Boolean, ByRef handled As Boolean)
  Public Delegate Sub FocusNextControlEventHandler(ByVal field As CField, ByVal forward As Boolean, ByRef handled As Boolean)

  'UTableへの参照はDescにある為、このクラスがGCされるタイミングでDesc内の
  'DisposeRecord()を呼ぶ事が出来ない。
  'この為、CRecordへの参照を含む事となるCFieldを削除不可とし、レコード再利用
  '方法によりCFieldの再利用を行っている。

#Region "valueBuffer"

  ''' <summary>
  ''' Holds a pending value for one field while validation runs. It is registered as
  ''' field.valueBuffer when created through valueBufferBlock, and it commits the value on Dispose
  ''' unless Cancel was set, so the commit happens at the end of a Using block.
  ''' </summary>
  Private Class _CValueBuffer
    Implements IDisposable
    Public field As CField
    Public Value As Object
    Public Cancel As Boolean = False

    Public Sub New(ByVal field As CField, ByVal value As Object)
      Me.field = field
      Me.Value = value
    End Sub

    ''' <summary>
    ''' Makes a second Dispose call a no-op, so the value is committed at most once.
    ''' </summary>
    Private disposedValue As Boolean = False        ' 重複する呼び出しを検出するには

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
      If Not Me.disposedValue Then
        '必ず先に実行し、その後ValueCommitを呼ぶ
        field.valueBuffer = Nothing
        If Not Cancel Then
          field.ValueCommit(Value)
        End If
      End If
      Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' このコードは、破棄可能なパターンを正しく実装するために Visual Basic によって追加されました。
    Public Sub Dispose() Implements IDisposable.Dispose
      ' このコードを変更しないでください。クリーンアップ コードを上の Dispose(ByVal disposing As Boolean) に記述します。
      Dispose(True)
      GC.SuppressFinalize(Me)
    End Sub
#End Region

  End Class

  ''' <summary>
  ''' Stores the new buffer in valueBuffer before returning it, so the field has the buffer in place
  ''' for the whole Using scope that follows.
  ''' </summary>
  Private Function valueBufferBlock(ByVal value As Object) As _CValueBuffer
    valueBuffer = New _CValueBuffer(Me, value)
    Return valueBuffer
  End Function

#End Region

#Region "event/eventhandler"

  ''' <summary>
  ''' Each raise method only forwards to the matching event with Me as sender; the ByRef variants
  ''' pass the caller's variable through, so changes made by handlers reach the caller.
  ''' </summary>
  Friend Sub raiseEditStarting(ByRef editable As EAllow)
    RaiseEvent EditStarting(Me, editable)
  End Sub
  Friend Sub raiseEditStart(ByVal editor As IEditor)
    RaiseEvent EditStart(Me, editor)
  End Sub
  Friend Sub raiseEditFinished()
    RaiseEvent EditFinished(Me)
  End Sub
  Friend Sub raiseMouseDown(ByVal location As Point, ByVal e As MouseEventArgs)
    RaiseEvent MouseDown(Me, location, e)
  End Sub
  Friend Sub raiseMouseUp(ByVal location As Point, ByVal e As MouseEventArgs)
    RaiseEvent MouseUp(Me, location, e)
  End Sub
  Friend Sub raiseMouseMove(ByVal location As Point, ByVal e As MouseEventArgs)
    RaiseEvent MouseMove(Me, location, e)
  End Sub
  Friend Sub raiseClick(ByVal location As Point, ByVal e As MouseEventArgs)
    RaiseEvent Click(Me, location, e)
  End Sub
  Friend Sub raiseDoubleClick(ByVal location As Point, ByVal e As MouseEventArgs)
    RaiseEvent DoubleClick(Me, location, e)
  End Sub
  Friend Sub raiseKeyDown(ByVal e As KeyEventArgs)
    RaiseEvent KeyDown(Me, e)
  End Sub
  Friend Sub raiseKeyUp(ByVal e As KeyEventArgs)
    RaiseEvent KeyUp(Me, e)
  End Sub
  Friend Sub raiseKeyPress(ByVal e As KeyPressEventArgs)
    RaiseEvent KeyPress(Me, e)
  End Sub
  Friend Sub raiseButtonClick()
    RaiseEvent ButtonClick(Me)
  End Sub
  Friend Sub raiseSelected(ByRef handled As Boolean)
    RaiseEvent Selected(Me, handled)
  End Sub
  Friend Sub raiseFocusNextField(ByVal forward As Boolean, ByRef handled As Boolean)
    RaiseEvent FocusNextField(Me, forward, handled)
  End Sub
  Friend Sub raiseFocusNextControl(ByVal forward As Boolean, ByRef handled As Boolean)
    RaiseEvent FocusNextControl(Me, forward, handled)
  End Sub


  #End Region

#Region "Set/Get Value"

  ''' <summary>
  ''' Returns True when no validating handler cancelled. The buffer opens inside a render block,
  ''' FieldValidating is raised on the table, and FieldValidated is raised only if not cancelled.
  ''' The return value is computed first, then disposing the buffer commits or drops the value, and
  ''' only then does the render block close. FieldValidated therefore fires before the value is
  ''' committed.
  ''' </summary>
  Public Function SetValueIfValidated(ByVal value As Object) As Boolean
    Using Table.RenderBlock()
      Using buffer As _CValueBuffer = valueBufferBlock(value)
        Dim e As New CancelEventArgs()
        Table.raiseFieldValidating(Me, e)
        If e.Cancel Then
          buffer.Cancel = True
        Else
          Table.raiseFieldValidated(Me)
        End If
        Return Not buffer.Cancel
      End Using
    End Using
  End Function

  ''' <summary>
  ''' Clearing goes through validation like any other write, so a handler can refuse it; the Boolean
  ''' result is discarded.
  ''' </summary>
  Public Overridable Sub Clear()
    SetValueIfValidated(Nothing)
  End Sub

#End Region

#Region "setting"

  'フィールドの位置および大きさ情報
  Public Function GetRectangle() As Rectangle
    ' Passes the record's cached layout top as the row offset and 0 as the column offset.
    Return GetRectangle(Record.LayoutCache.Top, 0)
  End Function

  Friend Function GetRectangle(ByVal top_row As Integer, ByVal top_col As Integer) As Rectangle
    ' Places the field by its Desc.Layout using the table's columns and this record's own rows.
    Return CGrid.GetRectangle(Table.Cols, Record.Rows, Desc.Layout, top_row, top_col)
  End Function

#End Region

#Region "focus"

  ''' <summary>
  ''' Searches forward in the record's tab order for a focusable field whose TabStop is STOP.
  ''' Failing that, it moves through following records in layout order and returns the first
  ''' DefaultField that is not Nothing, or Nothing at the end. If Me is not in the list, IndexOf
  ''' gives -1 and the scan starts at index 0.
  ''' </summary>
  Public Function NextField() As CField
    Dim list As List(Of CField) = Record.tabOrderdList()
    For i As Integer = list.IndexOf(Me) + 1 To list.Count - 1
      If list(i).Focusable() AndAlso list(i).DynamicSetting.TabStop() = ETabStop.STOP Then
        Return list(i)
      End If
    Next i

    ' Fields of later records are not checked for TabStop here; the record's DefaultField decides
    ' where focus enters it.
    Dim nextRecord As CRecord = Record.LayoutCache.NextRecord
    While nextRecord IsNot Nothing
      Dim defaultField As CField = nextRecord.DefaultField()
      If defaultField IsNot Nothing Then
        Return defaultField
      End If
      nextRecord = nextRecord.LayoutCache.NextRecord
    End While
    Return Nothing
  End Function

  ''' <summary>
  ''' Mirrors NextField, but crossing into an earlier record yields its LastField rather than its
  ''' DefaultField. If Me is not in the list the loop starts at -2 and runs zero times.
  ''' </summary>
  Public Function PrevField() As CField
    Dim list As List(Of CField) = Record.tabOrderdList()
    For i As Integer = list.IndexOf(Me) - 1 To 0 Step -1
      If list(i).Focusable() AndAlso list(i).DynamicSetting.TabStop() = ETabStop.STOP Then
        Return list(i)
      End If
    Next i

    Dim prevRecord As CRecord = Record.LayoutCache.PrevRecord
    While prevRecord IsNot Nothing
      Dim last As CField = prevRecord.LastField()
      If last IsNot Nothing Then
        Return last
      End If
      prevRecord = prevRecord.LayoutCache.PrevRecord
    End While
    Return Nothing
  End Function

  ''' <summary>
  ''' Chains NextField until a field whose Editable equals ALLOW turns up, crossing record
  ''' boundaries as NextField does; returns Nothing when none remains.
  ''' </summary>
  Public Function NextEditableField() As CField
    Dim f As CField = NextField()
    While f IsNot Nothing
      If f.Editable.Equals(EAllow.ALLOW) Then
        Return f
      End If
      f = f.NextField()
    End While
    Return Nothing
  End Function

  ''' <summary>
  ''' Same walk backwards using PrevField.
  ''' </summary>
  Public Function PrevEditableField() As CField
    Dim f As CField = PrevField()
    While f IsNot Nothing
      If f.Editable.Equals(EAllow.ALLOW) Then
        Return f
      End If
      f = f.PrevField()
    End While
    Return Nothing
  End Function

#End Region

#Region "Clipboard"

  ''' <summary>
  ''' Text comes from the provider's Clipboard property for this field, goes through
  ''' _SanitizeClipboard and gets a CRLF appended before it is placed on the system clipboard.
  ''' </summary>
  Public Sub ClipboardCopy()
    Dim val As String = Desc.Provider.Clipboard(Me)
    System.Windows.Forms.Clipboard.SetText(_SanitizeClipboard(val) & ControlChars.CrLf)
  End Sub

  Public Sub ClipboardPaste()
    'クリップボードに文字列が格納されていない場合は処理を中止する
    If Clipboard.ContainsText = False Then Exit Sub
    'Focusableでない場合は処理を中止する
    If Focusable = False Then Exit Sub
    'Editableでない場合は処理を中止する
    If Editable.Equals(EAllow.ALLOW) = False Then Exit Sub

    ' Clipboard text is parsed into rows of cells, but only the first cell of the first row is
    ' written back through the provider; an empty parse leaves the field unchanged.
    Dim values As List(Of List(Of String)) = _ParseClipboard(Clipboard.GetText())
    If values.Count > 0 Then
      Dim row As List(Of String) = values.Item(0)
      If row.Count > 0 Then
        Desc.Provider.Clipboard(Me) = row.Item(0)
      End If
    End If
  End Sub

#End Region

End Class


'@Group
'@Memberof UTable
Public Class CBorder

#Region "field"

  '現在のページにあるレコード側の列に着目した、UTable側の列idxのリスト
  Public VisibleCols As New List(Of Integer)
  '現在のページにあるレコード側の行に着目した、UTable側の行idxのリスト
  Public VisibleRows As New List(Of Integer)
  'UTable側の列idxについて、VisibleColsのリストのidxを保持するリスト
  Public VisibleColsMap As New List(Of Integer)
  ''' <summary>
  ''' Row counterpart of VisibleColsMap: for each record row, its index into VisibleRows, or -1 for
  ''' hidden rows before the first visible one.
  ''' </summary>
  Public VisibleRowsMap As New List(Of Integer)

  'UTable側の列idxについて、描画時のv-border配列のidxを保持するリスト
  Public VerticalMap As New List(Of Integer)
  ''' <summary>
  ''' Maps a record row index to the horizontal line index at its top edge; it has one more entry
  ''' than there are rows, and the last entry is the bottom line.
  ''' </summary>
  Public HorizontalMap As New List(Of Integer)

  ''' <summary>
  ''' Vertical(visibleRow)(line) has VisibleRows.Count lists of VisibleCols.Count + 1 types;
  ''' Horizontal(line)(visibleCol) has VisibleRows.Count + 1 lists of VisibleCols.Count types.
  ''' </summary>
  Public Vertical As New List(Of List(Of EBorderType))
  Public Horizontal As New List(Of List(Of EBorderType))

  ''' <summary>
  ''' Number of record rows, hidden ones included.
  ''' </summary>
  Public RowCount As Integer

#End Region

#Region "construct"

  ''' <summary>
  ''' Builds the index maps from the table's columns and the record's rows, fills both border arrays
  ''' with DEFAULT and sets the top line from previousBorder. Example: column visibility hidden,
  ''' shown, hidden, shown, shown gives VisibleCols [1,3,4], VisibleColsMap [-1,0,0,1,2] and
  ''' VerticalMap [-1,0,1,1,2,3]. A hidden column's left edge shares the line of the next visible
  ''' edge, and edges before the first visible column get -1.
  ''' </summary>
  Public Sub New(ByVal record As CRecord, ByVal previousBorder As CBorder)
    'カラムリストを作成
    If record.Table.Cols.Count > 0 Then
      Dim j As Integer = 0
      Dim visibleIndex As Integer = -1
      Dim lineIndex As Integer = -1
      For Each recCol As CGrid In record.Table.Cols
        ' lineIndex stays -1 until the first visible column, so leading hidden columns get no
        ' line; from then on it equals the count of visible columns already passed, which is the
        ' line index of the current column's left edge.
        If lineIndex = -1 And recCol.Visible Then
          'visible復帰
          lineIndex = 0
        End If
        VerticalMap.Add(lineIndex)

        If recCol.Visible Then
          visibleIndex += 1
          lineIndex += 1
          VisibleCols.Add(j)
        End If
        VisibleColsMap.Add(visibleIndex)
        j += 1
      Next
      ' Closing entry for the right edge of the last column, giving VerticalMap Cols.Count + 1
      ' entries so Fill can index it with Col + Cols.
      VerticalMap.Add(lineIndex)
    End If

    ' Rows use the same scheme, giving HorizontalMap Rows.Count + 1 entries.
    If record.Rows.Count > 0 Then
      Dim i As Integer = 0
      Dim visibleIndex As Integer = -1
      Dim lineIndex As Integer = -1
      For Each recRow As CGrid In record.Rows
        If lineIndex = -1 And recRow.Visible Then
          'visible復帰
          lineIndex = 0
        End If
        HorizontalMap.Add(lineIndex)

        If recRow.Visible Then
          visibleIndex += 1
          lineIndex += 1
          VisibleRows.Add(i)
        End If
        VisibleRowsMap.Add(visibleIndex)
        i += 1
      Next
      HorizontalMap.Add(lineIndex)
    End If
    RowCount = record.Rows.Count

    'border配列を作成
    For row As Integer = 0 To VisibleRows.Count - 1
      Dim r_v As New List(Of EBorderType)
      For i As Integer = 0 To VisibleCols.Count
        r_v.Add(EBorderType.DEFAULT)
      Next
      Vertical.Add(r_v)
    Next
    For row As Integer = 0 To VisibleRows.Count
      Dim r_h As New List(Of EBorderType)
      For i As Integer = 0 To VisibleCols.Count - 1
        r_h.Add(EBorderType.DEFAULT)
      Next
      Horizontal.Add(r_h)
    Next

    'ひとつ前のレコードのborderを引き継ぐ
    For i As Integer = 0 To VisibleCols.Count - 1
      ' The top line takes the previous record's bottom-line value only where that value is above
      ' RECORD (CAPTION or NONE); elsewhere, and for the first record drawn, it starts as RECORD.
      ' Both records are indexed by the same visible column position i.
      If previousBorder IsNot Nothing AndAlso _
          previousBorder.Horizontal.Item(previousBorder.VisibleRows.Count).Item(i) > EBorderType.RECORD Then
        Me.Horizontal.Item(0).Item(i) = previousBorder.Horizontal.Item(previousBorder.VisibleRows.Count).Item(i)
      Else
        Me.Horizontal.Item(0).Item(i) = EBorderType.RECORD
      End If
    Next
  End Sub

#End Region

#Region "set border"

  ''' <summary>
  ''' Converts a record row and column-edge index into array indexes and keeps the higher type.
  ''' Because NONE has the highest value, a NONE set by any field suppresses that segment whatever
  ''' else is set on it, and DEFAULT never overwrites anything. Leading hidden rows or edges map to
  ''' -1 and are ignored.
  ''' </summary>
  Public Sub SetVertical(ByVal row As Integer, ByVal col As Integer, ByVal type As EBorderType)
    'テーブルのrow,colをレコードのrow,colに変換
    Dim tr As Integer = Me.VisibleRowsMap.Item(row)
    Dim tc As Integer = Me.VerticalMap.Item(col)
    If tr = -1 OrElse tc = -1 Then Return

    If Me.Vertical.Item(tr).Item(tc) < type Then
      Me.Vertical.Item(tr).Item(tc) = type
    End If
  End Sub

  ''' <summary>
  ''' Same rule for horizontal segments: row is a line index resolved through HorizontalMap, and col
  ''' is a column resolved through VisibleColsMap.
  ''' </summary>
  Public Sub SetHorizontal(ByVal row As Integer, ByVal col As Integer, ByVal type As EBorderType)
    'テーブルのrow,colをレコードのrow,colに変換
    Dim tr As Integer = Me.HorizontalMap.Item(row)
    Dim tc As Integer = Me.VisibleColsMap.Item(col)
    If tr = -1 OrElse tc = -1 Then Return

    If Me.Horizontal.Item(tr).Item(tc) < type Then
      Me.Horizontal.Item(tr).Item(tc) = type
    End If
  End Sub

  Public Sub Fill(ByVal layout As CGrid.CRegion, ByVal type As EBorderType, ByVal borderLine As Integer)
    Dim effectiveType As EBorderType = If((borderLine And _T) <> 0, type, EBorderType.NONE)
    For j As Integer = 0 To layout.Cols - 1
      SetHorizontal(layout.Row, layout.Col + j, effectiveType)
    Next
    effectiveType = If((borderLine And _B) <> 0, type, EBorderType.NONE)
    For j As Integer = 0 To layout.Cols - 1
      SetHorizontal(layout.Row + layout.Rows, layout.Col + j, effectiveType)
    Next
    effectiveType = If((borderLine And _L) <> 0, type, EBorderType.NONE)
    For i As Integer = 0 To layout.Rows - 1
      SetVertical(layout.Row + i, layout.Col, effectiveType)
    Next
    effectiveType = If((borderLine And _R) <> 0, type, EBorderType.NONE)
    For i As Integer = 0 To layout.Rows - 1
      SetVertical(layout.Row + i, layout.Col + layout.Cols, effectiveType)
    Next
  End Sub

#End Region

#Region "render"

  ''' <summary>
  ''' Draws the segments collected in Vertical and Horizontal. Only FIELD, CAPTION and RECORD get
  ''' pens from the record's dynamic border setting, so DEFAULT, NONE and any type whose createPen
  ''' result is Nothing are skipped. The pens are disposed in Finally even if drawing throws.
  ''' </summary>
  Public Sub Render(ByVal record As CRecord, ByVal g As Graphics, ByVal top_row As Integer, ByVal top_col As Integer, ByVal fixed As Boolean)
    Dim penMap As New Dictionary(Of EBorderType, Pen)()
    Try
      Dim s As CDynamicBorderSetting = record.DynamicBorderSetting()
      Dim pen As Pen = createPen(s.BorderColor(), s.BorderStyle())
      If pen IsNot Nothing Then
        penMap.Add(EBorderType.FIELD, pen)
      End If
      pen = createPen(s.CaptionBorderColor, s.CaptionBorderStyle)
      If pen IsNot Nothing Then
        penMap.Add(EBorderType.CAPTION, pen)
      End If
      pen = createPen(s.RecordBorderColor, s.RecordBorderStyle)
      If pen IsNot Nothing Then
        penMap.Add(EBorderType.RECORD, pen)
      End If
      s = Nothing

      'vertical
      Dim x As Integer = top_col
      Dim y As Integer
      For i As Integer = 0 To Me.VisibleCols.Count
        If fixed AndAlso i < Me.VisibleCols.Count AndAlso VisibleCols(i) > record.Table.FixedCols Then
          Exit For
        End If

        y = top_row + record.LayoutCache.Top
        For row As Integer = 0 To Me.VisibleRows.Count - 1
          Dim type As EBorderType = Me.Vertical.Item(row).Item(i)
          Dim next_y As Integer = y + record.Rows(Me.VisibleRows(row)).Size
          If penMap.ContainsKey(type) Then
            g.DrawLine(penMap.Item(type), x, y, x, next_y)
          End If
          y = next_y
        Next

        If i < Me.VisibleCols.Count Then
          x += record.Table.Cols(Me.VisibleCols(i)).Size
        End If
      Next

      'horizontal
      y = top_row + record.LayoutCache.Top
      ' Draws one horizontal line per visible row top plus the bottom line; in fixed mode only
      ' segments of columns below FixedCols are drawn, so with FixedCols 2 that is segments 0 and
      ' 1.
      For row As Integer = 0 To Me.VisibleRows.Count
        x = top_col
        For i As Integer = 0 To Me.VisibleCols.Count - 1
          If fixed AndAlso Me.VisibleCols(i) >= record.Table.FixedCols Then
            Exit For
          End If
          Dim type As EBorderType = Me.Horizontal.Item(row).Item(i)
          Dim next_x As Integer = x + record.Table.Cols(Me.VisibleCols(i)).Size
          If penMap.ContainsKey(type) Then
            g.DrawLine(penMap.Item(type), x, y, next_x, y)
          End If
          x = next_x
        Next

        If row < Me.VisibleRows.Count Then
          y += record.Rows(Me.VisibleRows(row)).Size
        End If
      Next

    Finally
      For Each pen As Pen In penMap.Values
        pen.Dispose()
      Next
    End Try
  End Sub

#End Region

  ''' <summary>
  ''' Order matters: SetVertical and SetHorizontal keep the larger value, and the constructor's
  ''' inheritance test compares against RECORD.
  ''' </summary>
  Public Enum EBorderType
    [DEFAULT] = 0
    FIELD = 1
    RECORD = 2
    CAPTION = 3
    NONE = 4
  End Enum

  ''' <summary>
  ''' Bit flags for Fill's borderLine, combined with Or.
  ''' </summary>
  Public Const _T As Integer = 1
  Public Const _B As Integer = 2
  Public Const _L As Integer = 4
  Public Const _R As Integer = 8

End Class

Partial Public Class CContent


#Region "event/eventhandler"

  Public Event Validated As ValidatedEventHandler
  Public Event Enter As EnterEventHandler
  Public Event Sorted As SortedEventHandler

#End Region

  ''' <summary>
  ''' Default provider for the overloads of CreateRecord, AddRecord and InsertRecord that take no
  ''' provider; set through SetRecordProvider.
  ''' </summary>
  Public RecordProvider As CRecordProvider

  Public Records As New List(Of CRecord)()

  ''' <summary>
  ''' Not Nothing when this content is nested inside a record; TopLevelContent, TopLevelRecord and
  ''' Level follow this chain upwards.
  ''' </summary>
  Public ParentRecord As CRecord = Nothing
  Public Table As UTable
  ''' <summary>
  ''' The code here only sets this on the top-level content, reached through TopLevelContent, on
  ''' visibility change, add and remove.
  ''' </summary>
  Public LayoutCacheInvalid As Boolean = False


#Region "layout"

  Public Function TopLevelContent() As CContent
    Dim top As CContent = Me
    While top.ParentRecord IsNot Nothing
      top = top.ParentRecord.Content
    End While
    Return top
  End Function

  ''' <summary>
  ''' Returns the outermost record that encloses this content, or Nothing when this content is
  ''' itself top level.
  ''' </summary>
  Public Function TopLevelRecord() As CRecord
    If ParentRecord IsNot Nothing Then
      Dim top As CRecord = ParentRecord
      While top.Content.ParentRecord IsNot Nothing
        top = top.Content.ParentRecord
      End While
      Return top
    End If
    Return Nothing
  End Function

  ''' <summary>
  ''' Counts parent records up to the top: 0 for top-level content, 1 for content inside a top-level
  ''' record.
  ''' </summary>
  Public Function Level() As Integer
    Dim rec As CContent = Me
    Dim level_ As Integer = 0
    While rec.ParentRecord IsNot Nothing
      rec = rec.ParentRecord.Content
      level_ += 1
    End While
    Return level_
  End Function

#End Region

#Region "settings"

  ''' <summary>
  ''' Checks for a setting without triggering the lazy creation the Setting getter performs.
  ''' </summary>
  Public Function HasSetting() As Boolean
    Return _Setting IsNot Nothing
  End Function

  Public Sub ClearSetting()
    Setting = Nothing
  End Sub

  Private _Setting As CSetting = Nothing
  ''' <summary>
  ''' The getter creates an empty CSetting on first access and so never returns Nothing; assigning
  ''' Nothing returns it to that lazy state. BorderSetting below works the same way.
  ''' </summary>
  Public Property Setting() As CSetting
    Get
      If _Setting Is Nothing Then
        _Setting = New CSetting()
      End If
      Return _Setting
    End Get
    Set(ByVal value As CSetting)
      _Setting = value
    End Set
  End Property
  Public LayoutCache As New CLayoutCache()
  Public LastAddedRecord As CRecord = Nothing
  Private _BorderSetting As CBorderSetting = Nothing
  Public Function HasBorderSetting() As Boolean
    Return _BorderSetting IsNot Nothing
  End Function

  Public Sub ClearBorderSetting()
    _BorderSetting = Nothing
  End Sub

  Public Property BorderSetting() As CBorderSetting
    Get
      If _BorderSetting Is Nothing Then
        _BorderSetting = New CBorderSetting()
      End If
      Return _BorderSetting
    End Get
    Set(ByVal value As CBorderSetting)
      _BorderSetting = value
    End Set
  End Property
  Private _Visible As Boolean = True
  ''' <summary>
  ''' Hiding first moves focus out through focusEscape and then stores the flag. The top-level
  ''' layout cache is marked invalid in either case, all inside one render block.
  ''' </summary>
  Public Property Visible() As Boolean
    Get
      Return _Visible
    End Get
    Set(ByVal value As Boolean)
      Using Table.RenderBlock()
        If value = False Then
          'invisible化するときの後処理
          focusEscape()
        End If
        _Visible = value
        TopLevelContent().LayoutCacheInvalid = True
      End Using
    End Set
  End Property

  ''' <summary>
  ''' Makes this content and every enclosing record visible by recursing through
  ''' ParentRecord.Visualize within one render block.
  ''' </summary>
  Public Sub Visualize()
    Using Table.RenderBlock()
      Me.Visible = True
      If ParentRecord IsNot Nothing Then
        ParentRecord.Visualize()
      End If
    End Using
  End Sub

#End Region

#Region "Create/Add/Remove record"

  ''' <summary>
  ''' Copies MaxRecordCount and LimitIncludeFocusColor from the provider and sizes the table's
  ''' columns from its ColsCount.
  ''' </summary>
  Public Sub SetRecordProvider(ByVal provider As CRecordProvider)
    RecordProvider = provider
    MaxRecordCount = provider.MaxRecordCount
    LimitIncludeFocusColor = provider.LimitIncludeFocusColor
    'テーブルのカラム数を確定する
    Table.CreateCols(Me.RecordProvider.ColsCount)
  End Sub

  Public Function CreateRecord() As CRecord
    Return CreateRecord(RecordProvider)
  End Function

  ''' <summary>
  ''' Created is raised here, before the record is put into any list.
  ''' </summary>
  Public Function CreateRecord(ByVal provider As CRecordProvider) As CRecord
    Dim r As New CRecord(Me, provider)
    r.raiseCreated()
    Return r
  End Function

  Public Function AddRecord() As CRecord
    Return AddRecord(RecordProvider)
  End Function

  Public Function AddRecord(ByVal provider As CRecordProvider) As CRecord
    Return AddRecord(CreateRecord(provider))
  End Function

  Public MaxRecordCount As Integer = 0
  ''' <summary>
  ''' MaxRecordCount 0 means no limit. At the limit the record is not added and Nothing is returned,
  ''' although the provider overloads have already created it and raised Created. The undo entry
  ''' stores Records.Count, the index the record is about to occupy, before the add.
  ''' </summary>
  Public Function AddRecord(ByVal record As CRecord) As CRecord
    If MaxRecordCount = 0 OrElse Me.Records.Count < MaxRecordCount Then
      If Table.UndoBufferEnabled Then
        addModify(New CAddRecordModify(Me.Records.Count))
      End If
      Using Table.RenderBlock()
        Records.Add(record)
        _afterAddRecord(record)
        Return record
      End Using
    End If
    Return Nothing
  End Function

  Public Function InsertRecord(ByVal i As Integer) As CRecord
    Return InsertRecord(i, RecordProvider)
  End Function

  Public Function InsertRecord(ByVal i As Integer, ByVal provider As CRecordProvider) As CRecord
    Return InsertRecord(i, CreateRecord(provider))
  End Function

  ''' <summary>
  ''' Inserts at i and shifts later records up; the undo entry stores i.
  ''' </summary>
  Public Function InsertRecord(ByVal i As Integer, ByVal record As CRecord) As CRecord
    If Table.UndoBufferEnabled Then
      addModify(New CAddRecordModify(i))
    End If

    Using Table.RenderBlock()
      Records.Insert(i, record)
      _afterAddRecord(record)
      Return record
    End Using
  End Function

  ''' <summary>
  ''' Shared by add and insert: it invalidates the top-level layout cache, raises Added and
  ''' remembers the record in LastAddedRecord.
  ''' </summary>
  Private Sub _afterAddRecord(ByVal record As CRecord)
    TopLevelContent().LayoutCacheInvalid = True
    record.raiseAdded()
    LastAddedRecord = record
  End Sub

  Public Sub RemoveRecord(ByVal record As CRecord)
    Me.RemoveRecord(record.Index)
  End Sub

  ''' <summary>
  ''' The undo entry captures the record before anything changes. Removal then finishes any open
  ''' editor and moves focus off the record, removes it, and finally invalidates layout and raises
  ''' Removed.
  ''' </summary>
  Public Sub RemoveRecord(ByVal i As Integer)
    Dim record As CRecord = Me.Records.Item(i)
    If Table.UndoBufferEnabled Then
      addModify(New CRemoveRecordModify(record))
    End If

    Using Table.RenderBlock()
      _beforeRemoveRecord(record)
      Records.RemoveAt(i)
      _afterRemoveRecord(record)
    End Using
  End Sub

  Private Sub _beforeRemoveRecord(ByVal record As CRecord)
    'editorを終了する
    If Table.Editor IsNot Nothing Then
      Table.FinishEdit()
    End If
    'recordのfocusを破棄する
    record.focusEscape()
  End Sub

  Private Sub _afterRemoveRecord(ByVal record As CRecord)
    TopLevelContent().LayoutCacheInvalid = True
    record.raiseRemoved()
  End Sub

#End Region

#Region "render"

  Public LimitIncludeFocusColor As Boolean = False
  Public Enabled As Boolean = True
  Public RenderingRect As Rectangle

  ''' <summary>
  ''' Walks records from LayoutCache.TopRecord along NextRecord. is_next_color alternates per record
  ''' and resets to False when a new content starts, unless AlterConsistent is set. Records whose
  ''' bottom lies at or above 0 are not drawn but still flip the color and update the vertical
  ''' merge. The loop ends at the first record whose top is past max_row.
  ''' </summary>
  Friend Sub render(ByVal g As Graphics, ByVal top_row As Integer, ByVal top_col As Integer, ByVal max_row As Integer, ByVal fixed As Boolean)
    Dim is_next_color As Boolean = False
    Dim rec As CRecord = LayoutCache.TopRecord
    Dim previousContent As CContent = Nothing
    Dim vertMerge As New CVerticalMerge()
    Dim border As CBorder = Nothing
    While (rec IsNot Nothing)
      If (Not Table.Setting.AlterConsistent) And (rec.Content IsNot previousContent) Then
        is_next_color = False
      End If
      vertMerge.Update(rec, is_next_color)
      Dim y As Integer = rec.LayoutCache.Top + top_row
      If y > max_row Then
        Exit While
      End If
      previousContent = rec.Content
      'hidden recordは表示されない為、帯の計算に含めない
      If (y + rec.LayoutCache.RowsSize > 0) Then
        'rckのborderはここで注入する
        border = New CBorder(rec, border)
        ' Each drawn record gets a fresh CBorder chained to the previous drawn record's border so
        ' its top line can inherit. rec.render receives that border before border.Render draws it.
        rec.render(g, top_row, top_col, is_next_color, fixed, border, vertMerge)
        border.Render(rec, g, top_row, top_col, fixed)
      End If

      is_next_color = Not is_next_color
      rec = rec.LayoutCache.NextRecord
    End While
  End Sub

#End Region

#Region "layout cache"

  ''' <summary>
  ''' Starts a full layout pass with a zero top-row offset and no top record, delegating to the
  ''' four-argument overload.
  ''' </summary>
  Friend Function updateLayoutCache() As CRecord
    Dim top_row_i As Integer = 0
    Dim top_record As CRecord = Nothing
    Return updateLayoutCache(top_row_i, top_record, True, 0)
  End Function

#End Region

End Class


End Class
