' Builds typed input schemas, holds and normalizes typed values, groups inputs into wrappers, and
' reads and writes JSON trees. MSCM returns a new CInputSchema preset for each value type. CValue
' runs every write through Regularize so reads come back in a fixed form for their type, and
' CConstValue keeps one value and ignores writes. CWrapperInput keeps a dictionary of inner values
' and reroutes its inner inputs' validation and search events to itself; CWrapperKey builds on it
' to turn natural key fields into a surrogate ID by querying the table, and caches the last ID
' found. MJson and MJsonAux map Hashtable, ArrayList and scalar trees to and from Newtonsoft.Json,
' and MMap.Apply runs CClear or CFormClear over a collection.
Imports teltarix.table
Imports teltarix.common.Map
Imports Newtonsoft.Json

Namespace SCM
    Public Module MSCM
        ''' <summary>
        ''' Each preset gets its own Options dictionary, so adding options to one schema does not
        ''' affect another. Without a length a string takes 50 and an ID 10 (as a table schema's ID).
        ''' </summary>
        Public Function [String](Optional ByVal length As Integer = 50, Optional ByVal imeMode As System.Windows.Forms.ImeMode = System.Windows.Forms.ImeMode.Disable, Optional ByVal multiLine As Boolean = False, Optional ByVal regex As String = Nothing) As CInputSchema
            ' String defaults to input-method mode Disable, a single line and no regex pattern.
            Return New CInputSchema With {.ValueType = MEnum.EValueType.STRING, .Length = length, .ImeMode = imeMode, .MultiLine = multiLine, .Regex = regex, .Options = New System.Collections.Generic.Dictionary(Of String, String)}
        End Function

        Public Function Id(Optional ByVal length As Integer = 10, Optional ByVal zeroPadding As Boolean = False) As CInputSchema
            Return New CInputSchema With {.ValueType = MEnum.EValueType.ID, .Length = length, .ZeroPadding = zeroPadding, .Options = New System.Collections.Generic.Dictionary(Of String, String)}
        End Function

        ''' <summary>
        ''' Unlike String and Id, Number has no default length. Fraction digits, negatives, zero
        ''' padding and Camma are all off unless passed.
        ''' </summary>
        Public Function Number(ByVal length As Integer, Optional ByVal fracLength As Integer = 0, Optional ByVal allowNegative As Boolean = False, Optional ByVal zeroPadding As Boolean = False, Optional ByVal camma As Boolean = False) As CInputSchema
            Return New CInputSchema With {.ValueType = MEnum.EValueType.NUMBER, .Length = length, .FracLength = fracLength, .AllowNegative = allowNegative, .Camma = camma, .ZeroPadding = zeroPadding, .Options = New System.Collections.Generic.Dictionary(Of String, String)}
        End Function

        ''' <summary>
        ''' The date and time presets below store only ValueType and a fresh Options dictionary; no
        ''' length or format is kept in the schema.
        ''' </summary>
        Public Function [Date]() As CInputSchema
            Return New CInputSchema With {.ValueType = MEnum.EValueType.DATE, .Options = New System.Collections.Generic.Dictionary(Of String, String)}
        End Function

        Public Function DateTime() As CInputSchema
            Return New CInputSchema With {.ValueType = MEnum.EValueType.DATETIME, .Options = New System.Collections.Generic.Dictionary(Of String, String)}
        End Function

        Public Function DateMinute() As CInputSchema
            Return New CInputSchema With {.ValueType = MEnum.EValueType.DATEMINUTE, .Options = New System.Collections.Generic.Dictionary(Of String, String)}
        End Function

        Public Function Minute() As CInputSchema
            Return New CInputSchema With {.ValueType = MEnum.EValueType.MINUTE, .Options = New System.Collections.Generic.Dictionary(Of String, String)}
        End Function

        Public Function Time() As CInputSchema
            Return New CInputSchema With {.ValueType = MEnum.EValueType.TIME, .Options = New System.Collections.Generic.Dictionary(Of String, String)}
        End Function

        Public Function Month() As CInputSchema
            Return New CInputSchema With {.ValueType = MEnum.EValueType.MONTH, .Options = New System.Collections.Generic.Dictionary(Of String, String)}
        End Function

        Public Function Year() As CInputSchema
            Return New CInputSchema With {.ValueType = MEnum.EValueType.YEAR, .Options = New System.Collections.Generic.Dictionary(Of String, String)}
        End Function

        ''' <summary>
        ''' The caption is optional and stays Nothing when omitted.
        ''' </summary>
        Public Function Bool(Optional ByVal caption As String = Nothing) As CInputSchema
            Return New CInputSchema With {.ValueType = MEnum.EValueType.BOOL, .Caption = caption, .Options = New System.Collections.Generic.Dictionary(Of String, String)}
        End Function

        Public Function Postal() As CInputSchema
            Return New CInputSchema With {.ValueType = MEnum.EValueType.POSTAL, .Options = New System.Collections.Generic.Dictionary(Of String, String)}
        End Function

        ''' <summary>
        ''' DUMMY is also CValue's default type, and Regularize turns any input of that type into
        ''' Nothing.
        ''' </summary>
        Public Function Dummy() As CInputSchema
            Return New CInputSchema With {.ValueType = MEnum.EValueType.DUMMY, .Options = New System.Collections.Generic.Dictionary(Of String, String)}
        End Function

        ''' <summary>
        ''' Regularize returns OBJECT values unchanged.
        ''' </summary>
        Public Function [Object]() As CInputSchema
            Return New CInputSchema With {.ValueType = MEnum.EValueType.OBJECT, .Options = New System.Collections.Generic.Dictionary(Of String, String)}
        End Function

    End Module
End Namespace

Public Class CDefaultSelectTableBuilder
    Implements ISelectTableBuilder

    ''' <summary>
    ''' Rows come straight from the schema's DML; no filter is added here.
    ''' </summary>
    Public Function CreateSelectTable(ByVal schema As CInputSchema) As System.Data.DataTable Implements ISelectTableBuilder.CreateSelectTable
        Return schema.DML.GetDataTable
    End Function
End Class

Public Class CValue
    Implements IValue

    ''' <summary>
    ''' Clear at the end stores the regularized default, so a new CValue already holds its default
    ''' value (Nothing for DUMMY).
    ''' </summary>
    Sub New(Optional ByVal valueType As MEnum.EValueType = MEnum.EValueType.DUMMY, Optional ByVal defaultValue As Object = Nothing)
        _ValueType = valueType
        _DefaultValue = defaultValue
        Clear(Nothing)
    End Sub

    Private _Value As Object
    Private _ValueType As MEnum.EValueType
    Private _DefaultValue As Object

    ''' <summary>
    ''' True for the seven calendar and clock types; False for every other type, including POSTAL
    ''' and SQL.
    ''' </summary>
    Public Shared Function IsDateType(ByVal type As teltarix.common.MEnum.EValueType) As Boolean
        With type
            Select Case type
                Case MEnum.EValueType.DATE, MEnum.EValueType.DATETIME, MEnum.EValueType.DATEMINUTE, MEnum.EValueType.TIME, MEnum.EValueType.MINUTE, MEnum.EValueType.MONTH, MEnum.EValueType.YEAR
                    Return True
                Case Else
                    Return False
            End Select
        End With
    End Function

    ''' <summary>
    ''' Converts v to the fixed form for type. Any exception during conversion is caught and turned
    ''' into Nothing, so input that can't be converted reads as null; for example, NUMBER with "abc"
    ''' gives Nothing.
    ''' </summary>
    Public Shared Function Regularize(ByVal v As Object, ByVal type As MEnum.EValueType) As Object
        Try
            With type
                Select Case type
                    Case MEnum.EValueType.BOOL
                        ' CType(Nothing, Boolean) is False, so a BOOL value is never Nothing and
                        ' IsNull is always False for it.
                        Return CType(v, Boolean)
                    Case MEnum.EValueType.ID, MEnum.EValueType.NUMBER
                        ' For ID and NUMBER, Nothing stays Nothing instead of becoming zero.
                        If Not v Is Nothing Then
                            Return CType(v, Decimal)
                        Else
                            Return Nothing
                        End If
                    Case MEnum.EValueType.STRING, MEnum.EValueType.POSTAL, MEnum.EValueType.SQL
                        If Not v Is Nothing Then
                            Dim s As String
                            s = v.ToString()
                            ' An empty string turns into Nothing, so "" and Nothing both count as
                            ' null for the string-like types.
                            If s.Length > 0 Then
                                Return s
                            End If
                        End If
                        Return Nothing
                    Case MEnum.EValueType.[DATE] 'time parts are 0
                        If TypeOf v Is Date Then
                            Dim dt As Date = CType(v, Date)
                            ' A Date keeps only its day; a value at 14:35:20 becomes midnight of
                            ' the same day.
                            Return New System.DateTime(dt.Year, dt.Month, dt.Day, 0, 0, 0)
                        ElseIf TypeOf v Is String Then
                            ' Strings are parsed by the matching MCast helper. Any other input
                            ' type, such as a number, gives Nothing.
                            Return Cast.MCast.StrToDate(CType(v, String))
                        Else
                            Return Nothing
                        End If
                    Case MEnum.EValueType.DATETIME 'this means date,time
                        If TypeOf v Is Date Then
                            Dim dt As Date = CType(v, Date)
                            ' Milliseconds are dropped, so two values that differ only below a
                            ' second end up equal.
                            Return New System.DateTime(dt.Year, dt.Month, dt.Day, dt.Hour, dt.Minute, dt.Second)
                        ElseIf TypeOf v Is String Then
                            Return Cast.MCast.StrToDateTime(CType(v, String))
                        Else
                            Return Nothing
                        End If
                    Case MEnum.EValueType.DATEMINUTE
                        If TypeOf v Is Date Then
                            Dim dt As Date = CType(v, Date)
                            ' Seconds are zeroed: 10:42:37 becomes 10:42:00.
                            Return New System.DateTime(dt.Year, dt.Month, dt.Day, dt.Hour, dt.Minute, 0)
                        ElseIf TypeOf v Is String Then
                            Return Cast.MCast.StrToDateMinute(CType(v, String))
                        Else
                            Return Nothing
                        End If
                    Case MEnum.EValueType.TIME 'time(Date is set to 2000/1/1)
                        If TypeOf v Is Date Then
                            Dim dt As Date = CType(v, Date)
                            ' The date part is replaced by a fixed reference day, so times taken
                            ' from different days compare equal.
                            Return New System.DateTime(2000, 1, 1, dt.Hour, dt.Minute, dt.Second)
                        ElseIf TypeOf v Is String Then
                            Return Cast.MCast.StrToTime(CType(v, String))
                        Else
                            Return Nothing
                        End If
                    Case MEnum.EValueType.MINUTE 'minute(Date is set to 2000/1/1, seconds are 0)
                        If TypeOf v Is Date Then
                            Dim dt As Date = CType(v, Date)
                            ' Same fixed reference day as TIME, with seconds also zeroed.
                            Return New System.DateTime(2000, 1, 1, dt.Hour, dt.Minute, 0)
                        ElseIf TypeOf v Is String Then
                            Return Cast.MCast.StrToMinute(CType(v, String))
                        Else
                            Return Nothing
                        End If
                    Case MEnum.EValueType.MONTH 'month(the day part is set to the 1st)
                        If TypeOf v Is Date Then
                            Dim dt As Date = CType(v, Date)
                            ' The day becomes the 1st and the time becomes midnight, so any two
                            ' values in the same month are equal.
                            Return New System.DateTime(dt.Year, dt.Month, 1, 0, 0, 0)
                        ElseIf TypeOf v Is String Then
                            Return Cast.MCast.StrToMonth(CType(v, String))
                        Else
                            Return Nothing
                        End If
                    Case MEnum.EValueType.YEAR 'year(month,day are set to 1)
                        If TypeOf v Is Date Then
                            Dim dt As Date = CType(v, Date)
                            Return New System.DateTime(dt.Year, 1, 1, 0, 0, 0)
                        ElseIf TypeOf v Is String Then
                            Return Cast.MCast.StrToYear(CType(v, String))
                        Else
                            Return Nothing
                        End If
                    Case MEnum.EValueType.OBJECT
                        Return v
                    ' DUMMY and any type not listed above are always stored as Nothing.
                    Case Else
                        Return Nothing
                End Select
            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The trans argument is ignored. The setter regularizes the value, so reading it back gives
    ''' the fixed form: a DATEMINUTE set to 10:42:37 reads back as 10:42:00.
    ''' </summary>
    Public Overloads Property Value(Optional ByVal trans As CTransaction = Nothing) As Object Implements IValue.Value
        Get
            Return _Value
        End Get
        Set(ByVal value As Object)
            _Value = Regularize(value, ValueType())
        End Set
    End Property

    Public Function IsNull(Optional ByVal trans As CTransaction = Nothing) As Boolean Implements IValue.IsNull
        Return Value(trans) Is Nothing
    End Function

    Public Function ValueType() As MEnum.EValueType Implements IValue.ValueType
        Return _ValueType
    End Function

    ''' <summary>
    ''' DefaultValue is already regularized, and the setter regularizes it again, so calling Clear
    ''' twice leaves the same value.
    ''' </summary>
    Public Sub Clear(Optional ByVal trans As CTransaction = Nothing) Implements IValue.Clear
        Value(trans) = DefaultValue()
    End Sub

    Public Function DefaultValue() As Object Implements IValue.DefaultValue
        Return Regularize(_DefaultValue, ValueType)
    End Function

    ''' <summary>
    ''' Makes a detached snapshot with the same type and default. The value is read once with trans,
    ''' so later changes to v do not show in the copy, and it is regularized again on assignment.
    ''' </summary>
    Public Shared Function CreateCache(ByVal v As IValue, Optional ByVal trans As CTransaction = Nothing) As IValue
        Dim r As New CValue(v.ValueType, v.DefaultValue)
        r.Value = v.Value(trans)
        Return r
    End Function

End Class

''' <summary>
''' Holds a fixed value that is stored exactly as given, without Regularize. Clear and the Value
''' setter do nothing, and DefaultValue returns the same value.
''' </summary>
Public Class CConstValue
    Implements IValue

    Sub New(ByVal valueType As MEnum.EValueType, ByVal value As Object)
        _ValueType = valueType
        _Value = value
    End Sub

    Public Sub Clear(Optional ByVal trans As CTransaction = Nothing) Implements IValue.Clear

    End Sub

    Public Function DefaultValue() As Object Implements IValue.DefaultValue
        Return _Value
    End Function

    Public Function IsNull(Optional ByVal trans As CTransaction = Nothing) As Boolean Implements IValue.IsNull
        Return Value(trans) Is Nothing
    End Function

    Private _Value As Object

    Public Overloads Property Value(Optional ByVal trans As CTransaction = Nothing) As Object Implements IValue.Value
        Get
            Return _Value
        End Get
        Set(ByVal value As Object)
        End Set
    End Property

    Private _ValueType As MEnum.EValueType

    Public Function ValueType() As MEnum.EValueType Implements IValue.ValueType
        Return _ValueType
    End Function
End Class

''' <summary>
''' Groups several values under field-name keys. Each inner IInput's WrapperValidating and
''' WrapperSearch events are routed to this wrapper's own validation and search.
''' </summary>
Public Class CWrapperInput
    Inherits CInput

    ''' <summary>
    ''' Dictionary.Add throws on a duplicate key, so each field name can appear only once.
    ''' </summary>
    Public InnerValues As _
     New System.Collections.Generic.Dictionary(Of String, IValue)

    Public SpecificCaption As String = Nothing

    Public Sub New()

    End Sub

    Public Sub New(ByVal schema As CInputSchema)
        MyBase.New(schema)
    End Sub

    Public Sub Add(ByVal input As IInput)
        ' The key is the input's schema field name, so two inputs with the same field name cannot
        ' both be added.
        Add(input.Schema.FieldName, input)
    End Sub

    Public Sub Add(ByVal key As String, ByVal value As IValue)
        ' Only IInput values get the event handlers; plain values such as CValue or CConstValue
        ' are just stored.
        If TypeOf value Is IInput Then
            Dim i As IInput = CType(value, IInput)
            AddHandler i.WrapperValidating, AddressOf _Validating
            AddHandler i.WrapperSearch, AddressOf _Search
        End If
        InnerValues.Add(key, value)
    End Sub

    ''' <summary>
    ''' Hook that runs before the wrapper validates. CWrapperKey overrides it to drop its ID cache.
    ''' </summary>
    Protected Overridable Sub innerControlValidating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        'nop
    End Sub

    Private Sub _Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs, ByVal throwException As Boolean)
        innerControlValidating(sender, e)
        ' The wrapper's own result decides whether the inner control's validation is cancelled: a
        ' failing wrapper cancels the inner control.
        e.Cancel = Not RaiseValidate(throwException)
    End Sub

    Private Sub _Search(ByVal sender As Object)
        RaiseSearch()
    End Sub

    ''' <summary>
    ''' Searches depth-first in dictionary enumeration order. It returns the first UInputBase or
    ''' CInputField, looking inside nested CWrapperInput and CWrapperField wrappers, and returns
    ''' Nothing if there is none.
    ''' </summary>
    Public Function FindUInput() As IInput
        For Each v As IValue In InnerValues.Values
            If TypeOf v Is UInputBase Or TypeOf v Is CInputField Then
                Return CType(v, IInput)
            ElseIf TypeOf v Is CWrapperInput Then
                Dim i As IInput = CType(v, CWrapperInput).FindUInput
                If i Is Nothing Then Continue For
                Return i
            ElseIf TypeOf v Is CWrapperField Then
                Dim i As IInput = CType(v, CWrapperField).Wrapper.FindUInput
                If Not i Is Nothing Then Return i
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The form comes from the first input found, so a wrapper that holds only plain values has no
    ''' form.
    ''' </summary>
    Public Overrides Function Form() As UForm
        Dim i As IInput = FindUInput()
        If i Is Nothing Then Return Nothing
        Return i.Form
    End Function

    ''' <summary>
    ''' SpecificCaption wins when set. Otherwise the distinct non-empty inner captions are joined
    ''' with ", " in enumeration order: "Code", "Name", "Code" gives "Code, Name". The result is
    ''' Nothing when there are none.
    ''' </summary>
    Public Overrides Function Caption() As String
        If Not SpecificCaption Is Nothing Then Return SpecificCaption
        Dim captions As New List(Of String)
        For Each v As IValue In InnerValues.Values
            If TypeOf v Is IInput Then
                Dim i As IInput = CType(v, IInput)
                If Not String.IsNullOrEmpty(i.Caption) AndAlso Not captions.Contains(i.Caption) Then
                    captions.Add(i.Caption)
                End If
                i = Nothing
            End If
        Next
        Dim r As String = Nothing
        For Each c As String In captions
            ' r starts as Nothing, so no separator goes before the first caption; Nothing & "x" is
            ' "x".
            If Not r Is Nothing Then r = r & ", "
            r = r & c
        Next
        Return r
    End Function

    Public Overrides Sub [Select]()
        ' An explicit SelectTarget takes priority over the first inner input.
        If Not SelectTarget Is Nothing Then
            SelectTarget.Select()
        Else
            Dim i As IInput = FindUInput()
            If Not i Is Nothing Then
                i.Select()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Snapshot of every inner value, keyed by field name, used to compare one state with another.
    ''' </summary>
    Private Class _CLastVal
        Sub New(ByVal w As CWrapperInput)
            For Each k As String In w.InnerValues.Keys
                Key.Add(k, w.InnerValues(k).Value(Nothing))
            Next
        End Sub
        Public Key As New CSmartDictionary(Of String, Object)
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            If Not TypeOf obj Is _CLastVal Then Return False
            Dim l As _CLastVal = CType(obj, _CLastVal)
            For Each k As String In Key.Keys
                ' A Nothing in this snapshot makes Equals return False, so a snapshot with any
                ' null field never equals another, not even itself. Keys that exist only in obj
                ' are not checked.
                If Key(k) Is Nothing OrElse Not Key(k).Equals(l.Key.Get(k)) Then Return False
            Next
            l = Nothing
            Return True
        End Function
    End Class

    ''' <summary>
    ''' Returns a per-key snapshot of the inner values instead of a single value.
    ''' </summary>
    Protected Overrides Function lastVal() As Object
        Return New CWrapperInput._CLastVal(Me)
    End Function

End Class

''' <summary>
''' Wraps the natural key fields of a table. Its value is the surrogate ID of the matching row, and
''' setting an ID loads those fields from the row.
''' </summary>
Public Class CWrapperKey
    Inherits CWrapperInput

    Sub New(ByVal keyDesc As CKeyDesc)
        ' The table's surrogate key schema becomes this input's schema, and a key handler factory
        ' for the same key description is installed on it.
        MyBase.New(keyDesc.TableSchema.SurrogateKeySchema)
        Me.keyDesc = keyDesc
        Schema.KeyHandlerFactoryIs(New CKeyHandler.Factory(Me.keyDesc))
    End Sub
    Public Overloads Overrides Function Keys() As _
        Collections.Generic.Dictionary(Of String, IValue)
        ' For tables with an ID column the base keys are used; otherwise the inner field values
        ' are the key themselves.
        If keyDesc.TableSchema.hasId Then Return MyBase.Keys()
        Return InnerValues
    End Function

    Public Overloads Overrides Function PresentationKeys() As System.Collections.Generic.Dictionary(Of String, IValue)
        Return InnerValues
    End Function

    ''' <summary>
    ''' The last ID found, together with the field values used to find it.
    ''' </summary>
    Private Class CCache
        Public Id As Decimal
        Public Keys As New CSmartDictionary(Of String, Object)
    End Class

    Private cache As CCache = Nothing

    Public keyDesc As CKeyDesc

    ''' <summary>
    ''' Tables without an ID column always read Nothing.
    ''' </summary>
    Public Overloads Overrides Property Value(Optional ByVal trans As CTransaction = Nothing) As Object
        Get
            If keyDesc.TableSchema.hasId Then
                Dim t As CDBTableDML = keyDesc.TableSchema._dml(True)
                ' The cache is used only if it exists and every key field still equals its cached
                ' value; one mismatch turns it off.
                Dim useCache As Boolean = Not cache Is Nothing
                For Each k As String In keyDesc.FieldNames
                    Dim v As IValue = InnerValues(k)
                    ' Any null key field drops the cache and gives Nothing without querying.
                    If v.IsNull(trans) Then
                        cache = Nothing
                        Return Nothing
                    End If
                    If useCache AndAlso Not cache.Keys(k).Equals(v.Value(trans)) Then
                        useCache = False
                    End If
                    ' Each field is copied into the DML key filter even when the cache will
                    ' answer, because the loop checks the cache and fills the filter in the same
                    ' pass.
                    t.Keys(k) = InnerValues(k)
                Next
                If useCache Then Return cache.Id
                ' The relation condition, if there is one, is applied to the query before it runs.
                If Not Schema.Relation.Condition Is Nothing Then Schema.Relation.Condition.Set(t.Self)
                Dim dt As System.Data.DataTable = t.GetDataTable(trans)

                If dt.Rows.Count > 0 Then
                    ' Only the first matching row's ID is used; further rows are ignored. The ID
                    ' is cached against the current field values.
                    Dim id As Decimal = dt.Rows(0)("ID")
                    createCache(id, trans)
                    Return Cast.MCast.NullToNothing(id)
                Else
                    cache = Nothing
                End If
                dt = Nothing
                t = Nothing
            End If
            Return Nothing
        End Get
        Set(ByVal value As Object)
            ' For tables without an ID column the setter does nothing.
            If keyDesc.TableSchema.hasId Then
                If Not value Is Nothing Then
                    Dim t As CDBTableDML = keyDesc.TableSchema._dml(True)
                    ' Looks up the row by ID and copies each key field from it, turning database
                    ' nulls into Nothing.
                    t.Keys("ID") = Cast.MCast.ToIDValue(value)
                    Dim dt As System.Data.DataTable = t.GetDataTable(trans)
                    If dt.Rows.Count > 0 Then
                        For Each k As String In keyDesc.FieldNames
                            InnerValues(k).Value(trans) = Cast.MCast.NullToNothing(dt.Rows(0)(k))
                            If TypeOf InnerValues(k) Is IInput Then
                                ' Validation is raised on each inner input with throwException
                                ' False, and WrapperValidateCancel is set on its event args.
                                Dim e As New IInput.CStartValidateEventArgs(False)
                                e.WrapperValidateCancel = True
                                CType(InnerValues(k), IInput).RaiseValidate(False, e)
                            End If
                        Next
                        createCache(value, trans)
                        Return
                    End If
                    dt = Nothing
                End If
                ' Reached for Nothing or for an ID with no row: all key fields are cleared,
                ' revalidated the same way, and the cache is dropped.
                For Each k As String In keyDesc.FieldNames
                    InnerValues(k).Value(trans) = Nothing
                    If TypeOf InnerValues(k) Is IInput Then
                        Dim e As New IInput.CStartValidateEventArgs(False)
                        e.WrapperValidateCancel = True
                        CType(InnerValues(k), IInput).RaiseValidate(False, e)
                    End If
                Next
                cache = Nothing
            End If
        End Set
    End Property

    ''' <summary>
    ''' Any inner validation may have changed a field, so the next read queries the table again.
    ''' </summary>
    Protected Overrides Sub innerControlValidating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        cache = Nothing
    End Sub

    ''' <summary>
    ''' Sets the condition on the schema and returns this wrapper so calls can be chained.
    ''' </summary>
    Public Function ConditionIs(ByVal cond As ICondition) As CWrapperKey
        Schema.ConditionIs(cond)
        Return Me
    End Function

    Public Sub ClearCache()
        cache = Nothing
    End Sub

    ''' <summary>
    ''' The cache is kept only if every key field is non-null. With two fields where the second is
    ''' null, the early Return leaves cache as Nothing because it was cleared first.
    ''' </summary>
    Private Sub createCache(ByVal id As Object, ByVal trans As CTransaction)
        Dim c As New CCache
        cache = Nothing
        ' CType throws if id can't be converted to Decimal; cache is already Nothing at that
        ' point.
        c.Id = CType(id, Decimal)
        For Each k As String In keyDesc.FieldNames
            Dim v As Object = InnerValues(k).Value(trans)
            If v Is Nothing Then Return
            c.Keys.Add(k, v)
        Next
        cache = c
    End Sub

    ''' <summary>
    ''' The cache is dropped before the base class marks the input obsolete.
    ''' </summary>
    Public Overrides Sub Obsolete()
        cache = Nothing
        MyBase.Obsolete()
    End Sub

    ''' <summary>
    ''' Builds a CWrapperKey from a list of inner values and a condition.
    ''' </summary>
    Class Factory
        Implements IWrapperFactory

        Sub New(ByVal keyDesc As CKeyDesc)
            Me.KeyDesc = keyDesc
        End Sub

        Public KeyDesc As CKeyDesc

        Public Function GetKey() As Object Implements IWrapperFactory.GetKey
            Return KeyDesc.TableSchema.SurrogateKeySchema.Key
        End Function

        Public Function GetWrapper(ByVal insides As System.Collections.Generic.List(Of IValue), ByVal condition As ICondition) As CWrapperInput Implements IWrapperFactory.GetWrapper
            Dim w As CWrapperKey = New CWrapperKey(KeyDesc)
            ' insides is paired with FieldNames by position. It needs at least as many items as
            ' there are field names, or indexing fails; extra items are ignored.
            For i As Integer = 0 To KeyDesc.FieldNames.Count - 1
                w.Add(KeyDesc.FieldNames(i), insides(i))
            Next
            w.Schema.ConditionIs(condition)
            Return w
        End Function
    End Class

End Class

Namespace Json
    ''' <summary>
    ''' Objects map to Hashtable, arrays to ArrayList, and everything else to scalar values.
    ''' </summary>
    Public Module MJson
        Public Sub WriteTree(ByVal data As Object, ByVal path As String)
            ' The defaults are indented output and property names without quotes.
            WriteTree(data, path, True, False)
        End Sub

        Public Sub WriteTree(ByVal data As Object, ByVal path As String, ByVal indented As Boolean, ByVal quoteName As Boolean)
            ' StreamWriter replaces an existing file at path.
            Using writer As New System.IO.StreamWriter(path)
                WriteTree(data, writer, indented, quoteName)
            End Using
        End Sub

        Public Sub WriteTree(ByVal data As Object, ByVal writer As  _
          System.IO.TextWriter)
            WriteTree(data, writer, True, False)
        End Sub

        Public Sub WriteTree(ByVal data As Object, ByVal writer As  _
          System.IO.TextWriter, ByVal indented As Boolean,  _
          ByVal quoteName As Boolean)
            ' Disposing the JsonTextWriter also closes the TextWriter passed in, because
            ' Newtonsoft's CloseOutput defaults to True.
            Using jsonOut As New JsonTextWriter(writer)
                If indented Then jsonOut.Formatting = Formatting.Indented
                jsonOut.QuoteName = quoteName
                WriteTree(data, jsonOut)
            End Using
        End Sub

        Public Sub WriteTree(ByVal data As Object, ByVal writer As  _
          JsonWriter)
            aux.MJsonAux.WriteNode(data, writer)
        End Sub

        ''' <summary>
        ''' Throws InvalidCastException if the top-level value is an array or a scalar. Empty input
        ''' gives Nothing.
        ''' </summary>
        Public Function MakeHash(ByVal path As String) As Hashtable
            Return CType(MakeTree(path), Hashtable)
        End Function

        Public Function MakeHash(ByVal reader As System.IO.TextReader) _
          As Hashtable
            Return CType(MakeTree(reader), Hashtable)
        End Function

        Public Function MakeHash(ByVal reader As JsonReader) As Hashtable
            Return CType(MakeTree(reader), Hashtable)
        End Function

        ''' <summary>
        ''' Throws InvalidCastException if the top-level value is an object or a scalar.
        ''' </summary>
        Public Function MakeArray(ByVal path As String) As ArrayList
            Return CType(MakeTree(path), ArrayList)
        End Function

        Public Function MakeArray(ByVal reader As System.IO.TextReader) _
          As ArrayList
            Return CType(MakeTree(reader), ArrayList)
        End Function

        Public Function MakeArray(ByVal reader As JsonReader) As ArrayList
            Return CType(MakeTree(reader), ArrayList)
        End Function

        Public Function MakeTree(ByVal path As String) As Object
            Using reader As New System.IO.StreamReader(path)
                Return MakeTree(reader)
            End Using
        End Function

        Public Function MakeTree(ByVal reader As System.IO.TextReader) As _
          Object
            ' The JsonTextReader wraps the caller's reader and is not disposed here.
            Return MakeTree(New JsonTextReader(reader))
        End Function

        Public Function MakeTree(ByVal reader As JsonReader) As Object
            ' Moves the reader to the first token before building the node. Input with no tokens
            ' gives Nothing.
            If (reader.Read) Then Return (aux.MJsonAux.MakeNode(reader))
            Return Nothing
        End Function

    End Module
End Namespace

Namespace Json.aux
    Public Module MJsonAux
        ''' <summary>
        ''' Only Hashtable and ArrayList are treated as containers. Anything else goes to
        ''' WriteValue, which accepts only types Newtonsoft.Json can write as a single value.
        ''' </summary>
        Public Sub WriteNode(ByVal data As Object, ByVal writer As JsonWriter)
            If TypeOf data Is Hashtable Then
                WriteHash(CType(data, Hashtable), writer)
            ElseIf TypeOf data Is ArrayList Then
                WriteArray(CType(data, ArrayList), writer)
            ElseIf data Is Nothing Then
                writer.WriteNull()
            Else        'simple data types
                writer.WriteValue(data)
            End If
        End Sub

        Public Sub WriteHash(ByVal data As Hashtable, ByVal writer As JsonWriter)
            writer.WriteStartObject()

            ' Every key must be a String or the loop throws InvalidCastException. Properties come
            ' out in Hashtable enumeration order, which is unspecified.
            For Each key As String In data.Keys
                writer.WritePropertyName(key)
                WriteNode(data(key), writer)
            Next

            writer.WriteEndObject()
        End Sub

        Public Sub WriteArray(ByVal data As ArrayList, ByVal writer As JsonWriter)
            writer.WriteStartArray()

            For Each innerData As Object In data
                WriteNode(innerData, writer)
            Next

            writer.WriteEndArray()
        End Sub

        ''' <summary>
        ''' The reader must already sit on the node's first token. A scalar returns reader.Value,
        ''' and a JSON null gives Nothing.
        ''' </summary>
        Public Function MakeNode(ByVal reader As JsonReader) As Object
            Select Case reader.TokenType
                Case JsonToken.StartObject
                    Return (MakeHash(reader))
                Case JsonToken.StartArray
                    Return (MakeArray(reader))
                Case Else     'simple data types
                    Return reader.Value
            End Select
        End Function

        ''' <summary>
        ''' Starts just after StartArray and returns at the matching EndArray. If the input ends
        ''' early, the items read so far are returned.
        ''' </summary>
        Public Function MakeArray(ByVal reader As JsonReader) As ArrayList
            Dim data As ArrayList = New ArrayList()

            Do While reader.Read
                If reader.TokenType = JsonToken.EndArray Then Return data
                data.Add(MakeNode(reader))
            Loop

            Return data
        End Function

        ''' <summary>
        ''' Starts just after StartObject. Each PropertyName token is followed by a Read to its
        ''' value. A repeated property name makes Hashtable.Add throw.
        ''' </summary>
        Public Function MakeHash(ByVal reader As JsonReader) As Hashtable
            Dim data As Hashtable = New Hashtable()

            Do While reader.Read
                Dim key As Object = Nothing

                If reader.TokenType = JsonToken.EndObject Then Return data
                If reader.TokenType = JsonToken.PropertyName Then
                    key = reader.Value
                    reader.Read()
                End If
                data.Add(key, MakeNode(reader))
            Loop

            Return data
        End Function
    End Module
End Namespace

Namespace Map
    Public Module MMap
        ''' <summary>
        ''' Calls proc once for each element, in the collection's enumeration order.
        ''' </summary>
        Public Sub Apply(ByVal list As System.Collections.ICollection, ByVal proc As IProcedure)
            For Each v As Object In list
                proc.Proc(v)
            Next
        End Sub
    End Module
End Namespace

''' <summary>
''' Clears any IClearable element and ignores all others.
''' </summary>
Friend Class CClear
    Implements IProcedure

    Sub Proc(ByVal obj As Object) Implements IProcedure.Proc
        If TypeOf obj Is IClearable Then
            CType(obj, IClearable).Clear()
        End If
    End Sub
End Class

''' <summary>
''' Inputs are reset to their default unless they are a UInputBase with ClearOnFormClear off. Only a
''' UInputBase with RaiseValidateOnFormClear is validated afterwards. Other IClearable objects are
''' simply cleared.
''' </summary>
Friend Class CFormClear
    Implements IProcedure
    Sub Proc(ByVal obj As Object) Implements IProcedure.Proc
        If TypeOf obj Is IInput Then
            If Not TypeOf obj Is UInputBase OrElse CType(obj, UInputBase).ClearOnFormClear Then
                With CType(obj, IInput)
                    .Value = .DefaultValue()
                End With
                If TypeOf obj Is UInputBase Then
                    If CType(obj, UInputBase).RaiseValidateOnFormClear Then
                        CType(obj, UInputBase).RaiseValidate()
                    End If
                End If
            End If
        ElseIf TypeOf obj Is IClearable Then
            CType(obj, IClearable).Clear()
        End If
    End Sub
End Class
