' Resolves how cells and borders are drawn by checking an ordered list of settings and falling
' back to a table-wide global setting. It also defines the undo/redo records that replay or
' reverse changes to fields and records. CDynamicSetting and CDynamicBorderSetting return the
' first value in their Settings list that is not the empty marker (Color.Empty, an enum's NONE
' member, or Nothing); if none qualifies, they return GlobalSetting's value. Each IModify class
' stores indexes, keys, old and new values, or a content buffer, and applies or reverses one
' change against a CContent passed in at replay time. CEditBlock collects edited fields and
' pending modify containers during an edit. On Dispose it raises validation for each edited key
' and hands the containers to the table.
Partial Public Class UTable
  Inherits Control

  Partial Public Class CDynamicSetting

#Region "CellProvider properties"
    ''' <summary>
    ''' Every colour lookup below works the same way: the first entry in Settings with a non-empty
    ''' colour wins, so list order is priority order, and GlobalSetting decides only when every
    ''' entry is Color.Empty. Settings and GlobalSetting must both be assigned before any lookup
    ''' runs, because the loop and the fallback read them directly.
    ''' </summary>
    Public Function FocusCaptionForeColor() As Color
      For Each s In Me.Settings
        If (s.FocusCaptionForeColor <> Color.Empty) Then
          Return s.FocusCaptionForeColor
        End If
      Next
      Return GlobalSetting.FocusCaptionForeColor
    End Function
    Public Function FocusCaptionBackColor() As Color
      For Each s In Me.Settings
        If (s.FocusCaptionBackColor <> Color.Empty) Then
          Return s.FocusCaptionBackColor
        End If
      Next
      Return GlobalSetting.FocusCaptionBackColor
    End Function
    Public Function FocusRecordCaptionForeColor() As Color
      For Each s In Me.Settings
        If (s.FocusRecordCaptionForeColor <> Color.Empty) Then
          Return s.FocusRecordCaptionForeColor
        End If
      Next
      Return GlobalSetting.FocusRecordCaptionForeColor
    End Function
    Public Function FocusRecordCaptionBackColor() As Color
      For Each s In Me.Settings
        If (s.FocusRecordCaptionBackColor <> Color.Empty) Then
          Return s.FocusRecordCaptionBackColor
        End If
      Next
      Return GlobalSetting.FocusRecordCaptionBackColor
    End Function
    Public Function IncludeFocusRecordCaptionForeColor() As Color
      For Each s In Me.Settings
        If (s.IncludeFocusRecordCaptionForeColor <> Color.Empty) Then
          Return s.IncludeFocusRecordCaptionForeColor
        End If
      Next
      Return GlobalSetting.IncludeFocusRecordCaptionForeColor
    End Function
    Public Function IncludeFocusRecordCaptionBackColor() As Color
      For Each s In Me.Settings
        If (s.IncludeFocusRecordCaptionBackColor <> Color.Empty) Then
          Return s.IncludeFocusRecordCaptionBackColor
        End If
      Next
      Return GlobalSetting.IncludeFocusRecordCaptionBackColor
    End Function
    Public Function RangedForeColor() As Color
      For Each s In Me.Settings
        If (s.RangedForeColor <> Color.Empty) Then
          Return s.RangedForeColor
        End If
      Next
      Return GlobalSetting.RangedForeColor
    End Function
    Public Function RangedBackColor() As Color
      For Each s In Me.Settings
        If (s.RangedBackColor <> Color.Empty) Then
          Return s.RangedBackColor
        End If
      Next
      Return GlobalSetting.RangedBackColor
    End Function
    Public Function DraggingForeColor() As Color
      For Each s In Me.Settings
        If (s.DraggingForeColor <> Color.Empty) Then
          Return s.DraggingForeColor
        End If
      Next
      Return GlobalSetting.DraggingForeColor
    End Function
    Public Function DraggingBackColor() As Color
      For Each s In Me.Settings
        If (s.DraggingBackColor <> Color.Empty) Then
          Return s.DraggingBackColor
        End If
      Next
      Return GlobalSetting.DraggingBackColor
    End Function
    Public Function ButtonBackColor() As Color
      For Each s In Me.Settings
        If (s.ButtonBackColor <> Color.Empty) Then
          Return s.ButtonBackColor
        End If
      Next
      Return GlobalSetting.ButtonBackColor
    End Function

    ''' <summary>
    ''' The enum lookups use each enum's NONE member as "not set". A setting that holds NONE passes
    ''' the choice on to the next entry, and finally to GlobalSetting.
    ''' </summary>
    Public Function HorizontalAlignment() As EHAlign
      For Each s In Me.Settings
        If (s.HorizontalAlignment <> EHAlign.NONE) Then
          Return s.HorizontalAlignment
        End If
      Next
      Return GlobalSetting.HorizontalAlignment
    End Function
    Public Function VerticalAlignment() As EVAlign
      For Each s In Me.Settings
        If (s.VerticalAlignment <> EVAlign.NONE) Then
          Return s.VerticalAlignment
        End If
      Next
      Return GlobalSetting.VerticalAlignment
    End Function
    Public Function LeftBound() As EBound
      For Each s In Me.Settings
        If (s.LeftBound <> EBound.NONE) Then
          Return s.LeftBound
        End If
      Next
      Return GlobalSetting.LeftBound
    End Function
    Public Function TopBound() As EBound
      For Each s In Me.Settings
        If (s.TopBound <> EBound.NONE) Then
          Return s.TopBound
        End If
      Next
      Return GlobalSetting.TopBound
    End Function
    Public Function Editable() As EAllow
      For Each s In Me.Settings
        If (s.Editable <> EAllow.NONE) Then
          Return s.Editable
        End If
      Next
      Return GlobalSetting.Editable
    End Function
    Public Function TabStop() As ETabStop
      For Each s In Me.Settings
        If (s.TabStop <> ETabStop.NONE) Then
          Return s.TabStop
        End If
      Next
      ' Unlike the other lookups, TabStop does not consult GlobalSetting. When no entry sets it,
      ' the result is the fixed ETabStop.STOP.
      Return ETabStop.STOP
    End Function
    Public Function TextWrap() As ETextWrap
      For Each s In Me.Settings
        If (s.TextWrap <> ETextWrap.NONE) Then
          Return s.TextWrap
        End If
      Next
      Return GlobalSetting.TextWrap
    End Function
    Public Function StayVertical() As EStay
      For Each s In Me.Settings
        If (s.StayVertical <> EStay.NONE) Then
          Return s.StayVertical
        End If
      Next
      Return GlobalSetting.StayVertical
    End Function
    Public Function StayHorizontal() As EStay
      For Each s In Me.Settings
        If (s.StayHorizontal <> EStay.NONE) Then
          Return s.StayHorizontal
        End If
      Next
      Return GlobalSetting.StayHorizontal
    End Function
    Public Function CaptionStyle() As ECaptionStyle
      For Each s In Me.Settings
        If (s.CaptionStyle <> ECaptionStyle.NONE) Then
          Return s.CaptionStyle
        End If
      Next
      Return GlobalSetting.CaptionStyle
    End Function
    ''' <summary>
    ''' Here Nothing is the "not set" marker, so the first setting that carries a Cursor object
    ''' wins.
    ''' </summary>
    Public Function Cursor() As Cursor
      For Each s In Me.Settings
        If (s.Cursor IsNot Nothing) Then
          Return s.Cursor
        End If
      Next
      Return GlobalSetting.Cursor
    End Function
    ''' <summary>
    ''' Builds a new StringFormat on every call, and the caller owns it. Wrapping and the two
    ''' alignments come from the layered lookups above. If an alignment resolves to NONE or an
    ''' unmatched value, its Select Case does nothing and the StringFormat default stays.
    ''' </summary>
    Public Function GetStringFormat() As StringFormat
      Dim ret As New StringFormat
      ' Only NOWRAP clears wrapping. Any other TextWrap value leaves the default flags of zero, so
      ' text wraps.
      If (Me.TextWrap = ETextWrap.NOWRAP) Then
        ret.FormatFlags = StringFormatFlags.NoWrap
      End If
      Select Case (Me.HorizontalAlignment)
        Case EHAlign.LEFT
          ret.Alignment = StringAlignment.Near
        Case EHAlign.MIDDLE
          ret.Alignment = StringAlignment.Center
        Case EHAlign.RIGHT
          ret.Alignment = StringAlignment.Far
      End Select
      Select Case (Me.VerticalAlignment)
        Case EVAlign.TOP
          ret.LineAlignment = StringAlignment.Near
        Case EVAlign.MIDDLE
          ret.LineAlignment = StringAlignment.Center
        Case EVAlign.BOTTOM
          ret.LineAlignment = StringAlignment.Far
      End Select
      ' Format flags are merged, not taken from the first match: the global flags and every
      ' setting's flags are ORed together. For example, NoWrap from TextWrap plus a setting's
      ' DirectionVertical yields both.
      ret.FormatFlags = ret.FormatFlags Or GlobalSetting.StringFormatFlags
      For Each s In Me.Settings
        ret.FormatFlags = ret.FormatFlags Or s.StringFormatFlags
      Next
      Return ret
    End Function
    ''' <summary>
    ''' Button text always uses NoWrap and left (Near) alignment. Only the vertical alignment
    ''' follows the layered settings, and StringFormatFlags from the settings are not merged in.
    ''' </summary>
    Public Function GetButtonStringFormat() As StringFormat
      Dim ret As New StringFormat()
      ret.FormatFlags = StringFormatFlags.NoWrap
      ret.Alignment = StringAlignment.Near

      Select Case (Me.VerticalAlignment)
        Case EVAlign.TOP
          ret.LineAlignment = StringAlignment.Near
        Case EVAlign.MIDDLE
          ret.LineAlignment = StringAlignment.Center
        Case EVAlign.BOTTOM
          ret.LineAlignment = StringAlignment.Far
      End Select

      Return ret
    End Function

#End Region

    ''' <summary>
    ''' Fallback used only when no entry in Settings supplies a value.
    ''' </summary>
    Public GlobalSetting As CGlobalSetting
    ''' <summary>
    ''' Ordered highest priority first; the lookups stop at the first entry that has a non-empty
    ''' value.
    ''' </summary>
    Public Settings As List(Of CSetting)
  End Class
  ''' <summary>
  ''' Border counterpart of CDynamicSetting. The constructor itself gathers the layers for one
  ''' record, in priority order.
  ''' </summary>
  Public Class CDynamicBorderSetting

    Public GlobalSetting As CGlobalSetting
    Public Settings As List(Of CBorderSetting)

    ''' <summary>
    ''' Layers are added in this order: a setting supplied by the table's setup-border event
    ''' handler, the record's own setting, its content's, and then the content's record provider's.
    ''' Layers that are absent are skipped, so the list may be empty, in which case every lookup
    ''' returns the table's Setting.
    ''' </summary>
    Public Sub New(ByVal [record] As CRecord)
      Me.Settings = New List(Of CBorderSetting)()
      Dim h As CBorderSetting = Nothing
      ' h is passed to the event and is added only if the handler leaves it non-Nothing. Because
      ' it is added first, a handler's choice overrides every stored border setting.
      [record].Table().raiseSetupBorderSetting([record], h)
      If (h IsNot Nothing) Then
        Me.Settings.Add(h)
      End If
      If ([record].HasBorderSetting()) Then
        Me.Settings.Add([record].BorderSetting)
      End If
      If ([record].Content.HasBorderSetting()) Then
        Me.Settings.Add([record].Content.BorderSetting)
      End If
      If (([record].Content.RecordProvider IsNot Nothing) _
      AndAlso ([record].Content.RecordProvider.HasBorderSetting())) Then
        Me.Settings.Add([record].Content.RecordProvider.BorderSetting)
      End If
      Me.GlobalSetting = [record].Table().Setting
    End Sub

    ''' <summary>
    ''' Same first-non-empty rule as the cell lookups: Color.Empty or EBorderStyle.NONE means "defer
    ''' to the next layer".
    ''' </summary>
    Public Function BorderColor() As Color
      For Each s As CBorderSetting In Me.Settings
        If (s.BorderColor <> Color.Empty) Then
          Return s.BorderColor
        End If
      Next
      Return GlobalSetting.BorderColor
    End Function
    Public Function BorderStyle() As EBorderStyle
      For Each s As CBorderSetting In Me.Settings
        If (s.BorderStyle <> EBorderStyle.NONE) Then
          Return s.BorderStyle
        End If
      Next
      Return GlobalSetting.BorderStyle
    End Function
    Public Function CaptionBorderColor() As Color
      For Each s As CBorderSetting In Me.Settings
        If (s.CaptionBorderColor <> Color.Empty) Then
          Return s.CaptionBorderColor
        End If
      Next
      Return GlobalSetting.CaptionBorderColor
    End Function
    Public Function CaptionBorderStyle() As EBorderStyle
      For Each s As CBorderSetting In Me.Settings
        If (s.CaptionBorderStyle <> EBorderStyle.NONE) Then
          Return s.CaptionBorderStyle
        End If
      Next
      Return GlobalSetting.CaptionBorderStyle
    End Function
    Public Function RecordBorderColor() As Color
      For Each s As CBorderSetting In Me.Settings
        If (s.RecordBorderColor <> Color.Empty) Then
          Return s.RecordBorderColor
        End If
      Next
      Return GlobalSetting.RecordBorderColor
    End Function
    Public Function RecordBorderStyle() As EBorderStyle
      For Each s As CBorderSetting In Me.Settings
        If (s.RecordBorderStyle <> EBorderStyle.NONE) Then
          Return s.RecordBorderStyle
        End If
      Next
      Return GlobalSetting.RecordBorderStyle
    End Function
  End Class
  ''' <summary>
  ''' Field is Nothing when no column is sorted. CSortModify.Redo resets it to Nothing after
  ''' reordering records.
  ''' </summary>
  Public Class CSortState
    Public Field As CField = Nothing
    Public Order As EOrder = EOrder.ASCEND
    Public Enum EOrder
      ASCEND
      DESCEND
    End Enum
  End Class
  Public Class CLayoutCache
    Public ColsSize As Integer
    Public FixedColsSize As Integer
    Public SelectableCols As List(Of CGrid)
    Public SelectableColsPos As List(Of Integer)
    Public SelectableColsRev As List(Of Integer)


  End Class
  Public Class CAutoExtend
    Public Row As Boolean
    Public Col As Boolean
  End Class
  ''' <summary>
  ''' Wraps an arbitrary key so that equality and hashing follow the wrapped key, which lets two
  ''' separately created wrappers of equal keys match in a dictionary.
  ''' </summary>
  Public Class CCaptionKey
    Public key As Object

    Public Sub New(ByVal key As Object)
      Me.key = key
    End Sub

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
      If (obj Is Me) Then
        Return True
      End If
      If (Not TypeOf obj Is CCaptionKey) Then
        Return False
      End If
      ' Only another CCaptionKey can be equal. Comparing New CCaptionKey("a") with the bare string
      ' "a" returns False, because "a" fails the TypeOf check.
      Return Me.key.Equals(TryCast(obj, CCaptionKey).key)
    End Function
    Public Overrides Function GetHashCode() As Integer
      ' Equal keys still give equal hashes after XOR with the same constant, so Equals and
      ' GetHashCode stay consistent.
      Return key.GetHashCode() Xor &HF0F0
    End Function

    ''' <summary>
    ''' The mixed CCaptionKey/Object operators delegate to Equals on the CCaptionKey side, so
    ''' operand order does not change the result.
    ''' </summary>
    Public Shared Operator =(ByVal v1 As CCaptionKey, ByVal v2 As Object) As Boolean
      Return v1.Equals(v2)
    End Operator

    Public Shared Operator <>(ByVal v1 As CCaptionKey, ByVal v2 As Object) As Boolean
      Return Not v1.Equals(v2)
    End Operator

    Public Shared Operator =(ByVal v1 As Object, ByVal v2 As CCaptionKey) As Boolean
      Return v2.Equals(v1)
    End Operator

    Public Shared Operator <>(ByVal v1 As Object, ByVal v2 As CCaptionKey) As Boolean
      Return Not v2.Equals(v1)
    End Operator

    Public Shared Operator =(ByVal v1 As CCaptionKey, ByVal v2 As CCaptionKey) As Boolean
      ' CObj sends the call to the (CCaptionKey, Object) overload. Without the cast, this operator
      ' would call itself.
      Return v1 = CObj(v2)
    End Operator

    Public Shared Operator <>(ByVal v1 As CCaptionKey, ByVal v2 As CCaptionKey) As Boolean
      Return v1 <> CObj(v2)
    End Operator

  End Class


  ''' <summary>
  ''' Collects which field keys were edited in each content during one edit, plus the modify
  ''' containers to register for undo, and acts on them once when disposed.
  ''' </summary>
  Public Class CEditBlock
    Implements IDisposable
    Public Table As UTable
    Public EditedContents As New Dictionary(Of CContent, List(Of Object))()
    Public ModifyContainers As New List(Of CModifyContainer)()
    Public Sub New(ByVal ownerTable As UTable)
      Me.Table = ownerTable
    End Sub

    ''' <summary>
    ''' Keys are grouped by their field's content, and a key already recorded is not added again, so
    ''' each key is validated at most once per block.
    ''' </summary>
    Public Sub AddEditedField(ByVal field As CField)
      If (Not Me.EditedContents.ContainsKey(field.Content())) Then
        Me.EditedContents.Add(field.Content(), New List(Of Object)())
      End If
      Dim a As List(Of Object) = Me.EditedContents(field.Content())
      If (Not a.Contains(field.Key)) Then
        a.Add(field.Key)
      End If
      a = Nothing
    End Sub
    Protected Overridable Sub onDispose()
    End Sub

    ''' <summary>
    ''' Set at the start of the first Dispose, so repeated Dispose calls do nothing.
    ''' </summary>
    Public Disposing As Boolean = False
    Protected Overridable Overloads Sub Dispose(ByVal isDisposing As Boolean)
      If (Not Me.Disposing) Then
        Me.Disposing = True
        ' Validation is raised for every recorded key of every content before onDispose and before
        ' the modifies are registered.
        For Each content As CContent In Me.EditedContents.Keys
          For Each key As Object In Me.EditedContents(content)
            content.raiseValidated(key)
          Next
        Next
        Me.onDispose()
        ' An empty container list is not passed to the table, so an edit block that changed
        ' nothing adds no undo step.
        If (Me.ModifyContainers.Count > 0) Then
          Me.Table.addModify(Me.ModifyContainers)
        End If
        ' Detaches this block from its table as the final step.
        Me.Table._EditBlock = Nothing
      End If
    End Sub

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
      Me.Dispose(True)
      GC.SuppressFinalize(Me)
    End Sub
  End Class
  ''' <summary>
  ''' Wraps a modify that belongs to a record's child content. It stores only the record's index, so
  ''' on replay it targets whatever record sits at that position in the content it is given.
  ''' </summary>
  Public Class CChildModify
    Implements IModify
    Public RecordIndex As Integer
    Public ChildModify As IModify
    Public Sub New(ByVal record As CRecord, ByVal innerModify As IModify)
      RecordIndex = record.Index
      ChildModify = innerModify
    End Sub
    ''' <summary>
    ''' The inner modify is applied to the child content of the record at RecordIndex, not to the
    ''' outer content.
    ''' </summary>
    Public Sub Redo(ByVal content As teltarix.table.UTable.CContent) Implements IModify.Redo
      ChildModify.Redo(content.Records(RecordIndex).Child)
    End Sub
    Public Sub Undo(ByVal content As teltarix.table.UTable.CContent) Implements IModify.Undo
      ChildModify.Undo(content.Records(RecordIndex).Child)
    End Sub
  End Class
  ''' <summary>
  ''' Records one field's value change. New must run before the edit so it captures BakValue,
  ''' Modified runs after to capture NewValue, and SetUp stores where the field lives.
  ''' </summary>
  Public Class CFieldModify
    Implements IModify

    Public RecordIndex As Integer
    ' 変更対象のレコードのインデックス
    Public Key As Object
    ' 変更対象のキー名
    Public BakValue As Object
    ' 変更前の値
    Public NewValue As Object
    ' 変更後の値
    Public Sub New(ByVal field As CField)
      BakValue = field.Value
      ' 変更前の値を保存しておく。
    End Sub

    ''' <summary>
    ''' Tells whether the value really changed. Two Nothing values count as unchanged, Nothing to a
    ''' value counts as changed, and otherwise the old value's Equals decides, so 5 to 5 is
    ''' unchanged.
    ''' </summary>
    Public Overridable Function Modified(ByVal field As CField) As Boolean
      NewValue = field.Value
      ' 変更後の値を取得。
      If (BakValue Is Nothing) Then
        Return (NewValue IsNot Nothing)
      End If
      Return Not BakValue.Equals(NewValue)
    End Function

    ''' <summary>
    ''' Stores the record's position and the field key rather than the field object, so Redo and
    ''' Undo can find the field again in any content by position.
    ''' </summary>
    Public Sub SetUp(ByVal field As CField)
      RecordIndex = field.Record.Index()
      ' レコードのインデックスを保存しておく。
      Key = field.Key
      ' キー名を保存しておく。
    End Sub

    Public Overridable Sub Redo(ByVal content As teltarix.table.UTable.CContent) Implements IModify.Redo
      Dim field As CField = Me.getField(content)
      If (field IsNot Nothing) Then
        field.Value = NewValue
      End If
    End Sub
    Public Overridable Sub Undo(ByVal content As teltarix.table.UTable.CContent) Implements IModify.Undo
      Dim field As CField = Me.getField(content)
      If (field IsNot Nothing) Then
        field.Value = BakValue
      End If
    End Sub

    ''' <summary>
    ''' Returns Nothing, and Redo/Undo then do nothing, when RecordIndex is at or beyond the record
    ''' count or the record has no field with Key.
    ''' </summary>
    Protected Function getField(ByVal content As teltarix.table.UTable.CContent) As teltarix.table.UTable.CField
      If (Me.RecordIndex >= content.Records.Count) Then
        Return Nothing
      End If
      Dim [record] As CRecord = content.Records(Me.RecordIndex)
      If (Not [record].Fields.ContainsKey(Me.Key)) Then
        Return Nothing
      End If
      Return [record].Fields(Me.Key)
    End Function
  End Class
  ''' <summary>
  ''' Records the insertion of one blank record at RecordIndex.
  ''' </summary>
  Public Class CAddRecordModify
    Implements IModify
    Public RecordIndex As Integer
    Public Sub New(ByVal index As Integer)
      Me.RecordIndex = index
    End Sub
    Public Sub Redo(ByVal content As teltarix.table.UTable.CContent) Implements IModify.Redo
      ' The condition allows RecordIndex equal to Count, which appends. With 3 records, index 3
      ' inserts a fourth at the end.
      If (Me.RecordIndex <= content.Records.Count) Then
        content.Records.Insert(Me.RecordIndex, content.CreateRecord())
        ' Structural changes mark the top-level content's layout cache invalid so that layout is
        ' recomputed.
        content.TopLevelContent().LayoutCacheInvalid = True
      End If
    End Sub
    Public Sub Undo(ByVal content As teltarix.table.UTable.CContent) Implements IModify.Undo
      ' Undo removes only an existing position, so with 3 records, index 3 is ignored.
      If (Me.RecordIndex < content.Records.Count) Then
        content.Records.RemoveAt(Me.RecordIndex)
        content.TopLevelContent().LayoutCacheInvalid = True
      End If
    End Sub
  End Class
  ''' <summary>
  ''' Captures a record before it is removed, so Undo can rebuild it: its index, one field modify
  ''' per undo-enabled field, and a buffer of its child content.
  ''' </summary>
  Public Class CRemoveRecordModify
    Implements IModify
    Public RecordIndex As Integer
    Public Fields As New List(Of CFieldModify)()
    Public ChildBuffer As CContentModifyBuffer = Nothing
    Public Sub New(ByVal [record] As CRecord)
      RecordIndex = [record].Index
      For Each key As Object In [record].Fields.Keys
        Dim field As CField = [record].Fields(key)
        ' Only fields whose provider enables undo are saved. Each CFieldModify holds the field's
        ' value from when the modify was created, and SetUp stores the index and key.
        If (field.Desc.Provider.UndoEnabled()) Then
          Dim mod_field As CFieldModify = field.Desc.Provider.CreateModifyField(field)
          mod_field.SetUp(field)
          Fields.Add(mod_field)
        End If
      Next
      ' The whole child content is copied into a buffer so that nested records come back on Undo.
      If ([record].Child IsNot Nothing) Then
        ChildBuffer = New CContentModifyBuffer([record].Child)
      End If
    End Sub
    Public Sub Redo(ByVal content As teltarix.table.UTable.CContent) Implements IModify.Redo
      If (Me.RecordIndex < content.Records.Count) Then
        content.Records.RemoveAt(Me.RecordIndex)
        content.TopLevelContent().LayoutCacheInvalid = True
      End If
    End Sub
    ''' <summary>
    ''' Inserts a fresh record at the saved index, then restores the saved values into it.
    ''' </summary>
    Public Sub Undo(ByVal content As teltarix.table.UTable.CContent) Implements IModify.Undo
      If (Me.RecordIndex <= content.Records.Count) Then
        Dim [record] As CRecord = content.CreateRecord()
        content.Records.Insert(Me.RecordIndex, [record])
        ' Each field modify calls getField with the same RecordIndex, so it reaches the record
        ' just inserted and writes its BakValue. Keys the new record lacks are skipped.
        For Each mod_field As CFieldModify In Me.Fields
          mod_field.Undo(content)
        Next
        ' The child buffer is replayed only if the newly created record has a child content.
        If (Me.ChildBuffer IsNot Nothing) Then
          If ([record].Child IsNot Nothing) Then
            Me.ChildBuffer.Undo([record].Child)
          End If
        End If
        content.TopLevelContent().LayoutCacheInvalid = True
      End If
    End Sub
  End Class
  ''' <summary>
  ''' Records moving one record from BakRecordIndex to RecordIndex. Both indexes must be below the
  ''' current count, otherwise Redo and Undo do nothing.
  ''' </summary>
  Public Class CMoveRecordModify
    Implements IModify
    Public RecordIndex As Integer
    Public BakRecordIndex As Integer

    Public Sub New(ByVal record As CRecord, ByVal newIndex As Integer)
      Me.New(record.Index(), newIndex)
    End Sub
    Public Sub New(ByVal oldIndex As Integer, ByVal newIndex As Integer)
      Me.BakRecordIndex = oldIndex
      Me.RecordIndex = newIndex
    End Sub
    ''' <summary>
    ''' Remove first, then insert at the target index. With A,B,C,D, moving from 1 to 3 removes B,
    ''' giving A,C,D, then inserts it at 3, giving A,C,D,B.
    ''' </summary>
    Public Sub Redo(ByVal content As teltarix.table.UTable.CContent) Implements IModify.Redo
      If ((Me.RecordIndex < content.Records.Count) _
      AndAlso (Me.BakRecordIndex < content.Records.Count)) Then
        Dim [record] As CRecord = content.Records(Me.BakRecordIndex)
        content.Records.RemoveAt(Me.BakRecordIndex)
        content.Records.Insert(Me.RecordIndex, [record])
        content.TopLevelContent().LayoutCacheInvalid = True
      End If
    End Sub
    ''' <summary>
    ''' Reverses Redo: with A,C,D,B it takes B from index 3, giving A,C,D, and puts it back at 1,
    ''' giving A,B,C,D.
    ''' </summary>
    Public Sub Undo(ByVal content As teltarix.table.UTable.CContent) Implements IModify.Undo
      If ((Me.RecordIndex < content.Records.Count) _
      AndAlso (Me.BakRecordIndex < content.Records.Count)) Then
        Dim [record] As CRecord = content.Records(Me.RecordIndex)
        content.Records.RemoveAt(Me.RecordIndex)
        content.Records.Insert(Me.BakRecordIndex, [record])
        content.TopLevelContent().LayoutCacheInvalid = True
      End If
    End Sub
  End Class
  ''' <summary>
  ''' Records clearing every record of a content.
  ''' </summary>
  Public Class CClearRecordModify
    Implements IModify
    Public Buffer As CContentModifyBuffer
    ''' <summary>
    ''' Must be built before the content is cleared, because the buffer copies the records as they
    ''' are when constructed.
    ''' </summary>
    Public Sub New(ByVal content As CContent)
      Buffer = New CContentModifyBuffer(content)
    End Sub
    Public Sub Redo(ByVal content As teltarix.table.UTable.CContent) Implements IModify.Redo
      content.ClearRecord()
    End Sub
    Public Sub Undo(ByVal content As teltarix.table.UTable.CContent) Implements IModify.Undo
      ' The buffer restores the saved records. The layout cache is then invalidated, as with the
      ' other structural modifies.
      Buffer.Undo(content)
      content.TopLevelContent().LayoutCacheInvalid = True
    End Sub
  End Class
  Partial Public Class CSortModify
    Implements IModify
    ''' <summary>
    ''' One entry per new position, holding the record's old index. For A,B,C, the list [2,0,1]
    ''' produces C,A,B.
    ''' </summary>
    Public RecordIndexss As List(Of Integer)
    Public Sub New(ByVal recordIndexes As List(Of Integer))
      RecordIndexss = recordIndexes
    End Sub
    Public Sub Redo(ByVal content As teltarix.table.UTable.CContent) Implements IModify.Redo
      ' The reordering applies only when the list length matches the current record count.
      ' Otherwise Redo does nothing.
      If (RecordIndexss.Count = content.Records.Count) Then
        ' A new list replaces content.Records, and bak_records keeps the old order for the index
        ' lookups while the new list fills.
        Dim bak_records As List(Of CRecord) = content.Records
        content.Records = New List(Of CRecord)
        For Each i In RecordIndexss
          content.Records.Add(bak_records(i))
        Next
        ' After this explicit order is applied, no column counts as sorted, so the sort field is
        ' cleared.
        content.Table.SortState.Field = Nothing
        content.TopLevelContent().LayoutCacheInvalid = True
      End If
    End Sub
  End Class


End Class
