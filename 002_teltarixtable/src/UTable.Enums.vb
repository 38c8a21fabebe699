Imports System.ComponentModel

''' <summary>
''' Sides of a field's border, as bit flags. The values match CBorder._T, _B, _L and _R.
''' </summary>
Public Enum EBorder
    ''' <summary>
    ''' Combined with Or, these values form a side mask. TOP Or LEFT is 5, the same number
    ''' CBorder.Fill reads as _T Or _L: it draws the top and left lines and sets the bottom and
    ''' right to NONE.
    ''' </summary>
    TOP = 1
    BOTTOM = 2
    LEFT = 4
    RIGHT = 8
End Enum

Partial Public Class UTable
    Inherits Control

#Region "Enums"
    ''' <summary>
    ''' NONE (and its other names DEFAULT, INHERIT) means "not set here": the next setting layer,
    ''' or the table's global setting, decides.
    ''' </summary>
    Public Enum EAllow
        ''' <summary>
        ''' Several names share each value, so comparisons go by number. A field whose Editable is
        ''' ENABLE still passes the Equals(EAllow.ALLOW) checks in NextEditableField and
        ''' ClipboardPaste.
        ''' </summary>
        NONE = 0
        [DEFAULT] = 0
        INHERIT = 0
        ALLOW = 1
        ENABLE = 1
        ENABLED = 1
        ''' <summary>
        ''' Four names share 2, the refusing choice, as opposed to 0, which leaves the decision to
        ''' the next setting layer.
        ''' </summary>
        DENY = 2
        DISABLE = 2
        DISABLED = 2
        NO = 2
    End Enum

    ''' <summary>
    ''' Four names share 0, meaning no alignment is set here. MIDDLE and CENTER are both 2, so
    ''' either name compares equal to the other.
    ''' </summary>
    Public Enum EHAlign
        NONE = 0
        [DEFAULT] = 0
        NOSPEC = 0
        default_ = 0
        LEFT = 1
        MIDDLE = 2
        CENTER = 2
        RIGHT = 3
    End Enum

    ''' <summary>
    ''' Only two names share 0 here, and there is no CENTER alias for the middle value 2.
    ''' </summary>
    Public Enum EVAlign
        NONE = 0
        default_ = 0
        TOP = 1
        MIDDLE = 2
        BOTTOM = 3
    End Enum

    ''' <summary>
    ''' NONE and default_ are the same value 0, and the line styles number upward from 1.
    ''' </summary>
    Public Enum EBorderStyle
        NONE = 0
        default_ = 0
        SOLID = 1
        DOT = 2
        DASH = 3
        DASHDOT = 4
        DASHDOTDOT = 5
        BOLD = 6
    End Enum

    ''' <summary>
    ''' The numbering has three states, like EAllow: 0 is unset under two names, 1 is the positive
    ''' choice and 2 is the negative one.
    ''' </summary>
    Public Enum EBound
        NONE = 0
        default_ = 0
        BOUND = 1
        NOT_BOUND = 2
    End Enum

    ''' <summary>
    ''' This uses the same three-state numbering as EBound.
    ''' </summary>
    Public Enum EStay
        NONE = 0
        default_ = 0
        STAY = 1
        NOT_STAY = 2
    End Enum

    ''' <summary>
    ''' GRADIENT and GRADATION are one value, 2, so code that checks for either also matches the
    ''' other.
    ''' </summary>
    Public Enum ECaptionStyle
        NONE = 0
        default_ = 0
        METALLIC = 1
        GRADIENT = 2
        GRADATION = 2
        FLAT = 3
    End Enum

    ''' <summary>
    ''' Unlike the enums above, this has no default_ name, so NONE alone is 0.
    ''' </summary>
    Public Enum ETextWrap
        NONE = 0
        WRAP = 1
        NOWRAP = 2
    End Enum

    ''' <summary>
    ''' NextField and PrevField stop only where TabStop() equals STOP. Normal is the same value and
    ''' stops too, while NONE and NOSTOP are passed over.
    ''' </summary>
    Public Enum ETabStop
        NONE = 0
        [STOP] = 1
        Normal = 1
        NOSTOP = 2
    End Enum

    ''' <summary>
    ''' No values are given, so these number 0 to 3 in order, and inserting a member shifts the
    ''' numbers of those after it.
    ''' </summary>
    Public Enum ECompareNullRule
        ASCEND
        DESCEND
        ASCEND_ALWAYS
        DESCEND_ALWAYS
    End Enum

    ''' <summary>
    ''' What ScrollTo brings into view: the field alone, or its whole record.
    ''' </summary>
    Public Enum EScrollUnit
        ''' <summary>
        ''' FIELD is 0, so a variable of this type that was never assigned means FIELD.
        ''' </summary>
        FIELD
        RECORD
    End Enum
#End Region

#Region "Event handlers"
    Public Delegate Sub RecordCreatedEventHandler(ByVal record As CRecord)
    Public Delegate Sub RecordAddedEventHandler(ByVal record As CRecord)
    Public Delegate Sub RecordMovedEventHandler(ByVal record As CRecord)
    Public Delegate Sub RecordRemovedEventHandler(ByVal record As CRecord)
    Public Delegate Sub RecordEnterEventHandler(ByVal record As CRecord)
    Public Delegate Sub ContentValidatedEventHandler(ByVal content As CContent, ByVal key As Object)
    Public Delegate Sub ContentEnterEventHandler(ByVal content As CContent)
    Public Delegate Sub SortedEventHandler(ByVal content As CContent, ByVal key As Object)
    ''' <summary>
    ''' SetValueIfValidated hands these args to the table's Validating handlers. If Cancel comes
    ''' back True, it skips Validated and drops the buffered value.
    ''' </summary>
    Public Delegate Sub FieldValidatingEventHandler(ByVal field As CField, ByVal e As CancelEventArgs)
    Public Delegate Sub FieldValidatedEventHandler(ByVal field As CField)
    Public Delegate Sub FieldValueChangedEventHandler(ByVal field As CField)
    ''' <summary>
    ''' Parameters marked ByRef here (cancel, handled, editable, rect, break and the settings) are
    ''' shared with the raiser, so a handler's assignment is what the raiser reads back afterwards.
    ''' </summary>
    Public Delegate Sub FieldEnteringEventHandler(ByVal field As CField, ByRef cancel As Boolean)
    Public Delegate Sub FieldEnterEventHandler(ByVal field As CField)
    Public Delegate Sub FieldLeaveEventHandler(ByVal field As CField)
    Public Delegate Sub FieldMouseDownEventHandler(ByVal field As CField, ByVal location As Point, ByVal e As MouseEventArgs)
    Public Delegate Sub FieldMouseUpEventHandler(ByVal field As CField, ByVal location As Point, ByVal e As MouseEventArgs)
    Public Delegate Sub FieldMouseMoveEventHandler(ByVal field As CField, ByVal location As Point, ByVal e As MouseEventArgs)
    Public Delegate Sub FieldClickEventHandler(ByVal field As CField, ByVal location As Point, ByVal e As MouseEventArgs)
    Public Delegate Sub FieldDoubleClickEventHandler(ByVal field As CField, ByVal location As Point, ByVal e As MouseEventArgs)
    Public Delegate Sub FieldKeyDownEventHandler(ByVal field As CField, ByVal e As KeyEventArgs)
    Public Delegate Sub FieldKeyPressEventHandler(ByVal field As CField, ByVal e As KeyPressEventArgs)
    Public Delegate Sub FieldKeyUpEventHandler(ByVal field As CField, ByVal e As KeyEventArgs)
    Public Delegate Sub FieldSelectedEventHandler(ByVal field As CField, ByRef handled As Boolean)
    Public Delegate Sub FieldButtonClickEventHandler(ByVal field As CField)
    Public Delegate Sub EditStartingEventHandler(ByVal field As CField, ByRef editable As EAllow)
    Public Delegate Sub EditStartEventHandler(ByVal field As CField, ByVal editor As IEditor)
    Public Delegate Sub EditLeavingEventHandler(ByVal field As CField, ByVal direction As String, ByRef cancel As Boolean)
    Public Delegate Sub EditFinishedEventHandler(ByVal field As CField)
    Public Delegate Sub EditorValueChangedEventHandler(ByVal field As CField)
    Public Delegate Sub InitializeEditorEventHandler(ByVal field As CField, ByVal editor As IEditor)
    Public Delegate Sub LayoutUpdatingEventHandler(ByVal table As UTable)
    Public Delegate Sub DecideScrollRectEventHandler(ByVal field As CField, ByRef rect As Rectangle)
    Public Delegate Sub FocusNextFieldEventHandler(ByVal field As CField, ByVal forward As Boolean, ByRef handled As Boolean)
    Public Delegate Sub FocusNextControlEventHandler(ByVal field As CField, ByVal forward As Boolean, ByRef handled As Boolean)
    Public Delegate Sub CreatingCaptionEventHandler(ByVal key As Object, ByVal desc As CFieldDesc, ByRef handled As Boolean)
    Public Delegate Sub DraggingScrollEventHandler(ByVal table As UTable, ByVal dx As Integer, ByVal dy As Integer)
    Public Delegate Sub VerticalMergingBreakEventHandler(ByVal field1 As CField, ByVal field2 As CField, ByRef break As Boolean)
    Public Delegate Sub UserResizeStartingEventHandler(ByVal table As UTable, ByVal col As Integer, ByVal location As Point, ByRef cancel As Boolean)
    Public Delegate Sub RecordDragStartingEventHandler(ByVal record As CRecord, ByRef cancel As Boolean)
    Public Delegate Sub RecordDraggingEventHandler(ByVal record As CRecord, ByVal index As Integer)
    Public Delegate Sub RecordDragFinishedEventHandler(ByVal record As CRecord)
    ''' <summary>
    ''' AddRecord, InsertRecord and RemoveRecord make an undo entry only while UndoBufferEnabled is
    ''' True.
    ''' </summary>
    Public Delegate Sub UndoFinishedEventHandler(ByVal table As UTable, ByVal modifyContainers As List(Of CModifyContainer))
    Public Delegate Sub RedoFinishedEventHandler(ByVal table As UTable, ByVal modifyContainers As List(Of CModifyContainer))
    Public Delegate Sub SetupSettingEventHandler(ByVal field As CField, ByRef fieldSetting As CSetting)
    ''' <summary>
    ''' Border settings are set up per record, while SetupSetting on the line above works per field.
    ''' </summary>
    Public Delegate Sub SetupBoderSettingEventHandler(ByVal record As CRecord, ByRef borderSetting As CBorderSetting)
#End Region

End Class
