#Region "存在型インターフェース"

''' <summary>
''' 振る舞いが初期化可能なインターフェース
''' </summary>
Public Interface IInitializable

  '初期化
  Sub Initialize()
End Interface

''' <summary>
''' 値を保持するインターフェース
''' </summary>
Public Interface IValue
  ''' <summary>
  ''' The transaction defaults to Nothing, so callers outside a transaction can call Clear() with no
  ''' argument; Value and IsNull follow the same pattern.
  ''' </summary>
  Sub Clear(Optional ByVal trans As CTransaction = Nothing)

  Function ValueType() As EValueType

  Function DefaultValue() As Object

  ''' <summary>
  ''' Value is a parameterized property, so reads and writes may take a transaction, and plain Value
  ''' access passes Nothing.
  ''' </summary>
  Property Value(Optional ByVal trans As CTransaction = Nothing) As Object

  Function IsNull(Optional ByVal trans As CTransaction = Nothing) As Boolean
End Interface

#End Region

''' <summary>
''' Enums nested in a Module are promoted to the enclosing namespace, which is why IValue and other
''' files use EValueType with no MEnum prefix.
''' </summary>
Public Module MEnum

  Public Enum EComboDisplayRule
    UNI = 0
    ALL = 1
    NONE = 2
    SELECT_ONLY = 3
  End Enum

  Public Enum EComboKeyRule
    VALUE = 0
    DROPDOWN = 1
    VALUE_DROPDOWN = 2
    DROPDOWN_VALUE = 3
  End Enum

  ''' <summary>
  ''' NONE repeats 0 (DEFAULT) and COMBOBOX repeats 4 (COMBO), so each pair is one value:
  ''' EControlType.NONE = EControlType.DEFAULT is True.
  ''' </summary>
  Public Enum EControlType
    [DEFAULT] = 0
    TEXT = 1
    NUMBER = 2
    [DATE] = 3
    COMBO = 4
    LABEL = 5
    CHECK = 6
    POSTAL = 7
    NONE = 0
    COMBOBOX = 4
  End Enum

  Public Enum EDateFormatPattern
    YEAR4 = 0
    YEAR2 = 1
    YEAR4K = 2
    YEAR2K = 3
    JAPANESE = 4
  End Enum

  Public Enum EDropDownValidateMode
    CHANGE_VALUE = 0
    DECIDE = 1
    LEAVE = 2
    MANUAL = 3
  End Enum

  Public Enum EHAlign
    [DEFAULT] = 0
    LEFT = 1
    MIDDLE = 2
    RIGHT = 3
  End Enum

  Public Enum EKeyBehavior
    NONE = 0
    NEXT_CONTROL = 1
    [FUNCTION] = 2
  End Enum

  Public Enum ELikeMatch
    BROAD = 0
    BEGIN = 1
    [END] = 2
  End Enum

  Public Enum ELoadBehavior
    NONE = 0
    LOAD = 1
    LOAD_NOVALIDATE = 2
  End Enum

  Public Enum EMergeType
    NONE = 0
    INSERT = 1
    UPDATE = 2
  End Enum

  Public Enum EStoreBehavior
    NONE = 0
    MERGE = 1
    INSERT = 2
    UPDATE = 3
  End Enum

  Public Enum EValueType
    DUMMY = 0
    [STRING] = 1
    ID = 2
    NUMBER = 3
    BOOL = 4
    [DATE] = 5
    DATETIME = 6
    DATEMINUTE = 7
    MONTH = 8
    YEAR = 9
    TIME = 10
    MINUTE = 11
    POSTAL = 12
    SQL = 13
    [OBJECT] = 14
  End Enum

End Module
