' Shared helpers for the input framework: list builders, value-type mapping, duplicate detection
' among inputs, length measurement and truncation, colour shading, control-tree flattening, a
' form-attachment check for values, and date-range expansion. Len chooses how strings are measured
' from framework settings. LenW, CharW and LenB supply the measures it picks from, and LimitStr
' trims strings against Len. The date helpers widen a period value to its first or last second, or
' to its fiscal year, and return new CValue objects. Null values and unhandled types come back
' unchanged.
Imports System.Reflection
Imports System.Xml.Serialization
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D

Public Module CommonModule

	''' <summary>
	''' Characters CharW counts as width 1; every other character counts as 2.
	''' </summary>
	Private Const SINGLE_CHARS As String = "0123456789abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZｱｲｳｴｵｶｷｸｹｺｻｼｽｾｿﾀﾁﾂﾃﾄﾅﾆﾇﾈﾉﾊﾋﾌﾍﾎﾏﾐﾑﾒﾓﾔﾕﾖﾗﾘﾙﾚﾛﾜｦﾝｧｨｩｪｫｯｬｭｮﾞﾟｰ｢｣･､｡ !@#$%^&*()_+|~-=\`{}[]:"";'<>?,./" & vbCrLf & vbTab
	''' <summary>
	''' The SINGLE_CHARS set without the half-width katakana letters (the marks ﾞﾟｰ｢｣･､｡ stay), so
	''' ContaintsMultiByteChar treats those letters as multibyte even though CharW gives them width
	''' 1.
	''' </summary>
	Private Const SINGLE_CHARS2 As String = "0123456789abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZﾞﾟｰ｢｣･､｡ !@#$%^&*()_+|~-=\`{}[]:"";'<>?,./" & vbCrLf & vbTab

	Public Function AppPath() As String
		' Falls back to the application's own directory when AppDirectory is Nothing, and always
		' appends a backslash so callers can concatenate file names.
		Return If(FrameworkSettings.MFrameworkSettings.AppDirectory, My.Application.Info.DirectoryPath) & "\"
	End Function

    Public Function LO(ByVal ParamArray objs As Object()) As List(Of Object)
        Return L(Of Object)(objs)
    End Function

	Public Function LS(ByVal ParamArray objs As String()) As List(Of String)
		Return L(Of String)(objs)
    End Function

    Public Function L(Of T)(ByVal ParamArray objs As T()) As List(Of T)
        Return New List(Of T)(objs)
    End Function

	''' <summary>
	''' For NUMBER schemas, Length grows by 2 and MaxValue gains two digits, e.g. 99 becomes
	''' (99+1)*100-1 = 9999; other value types pass through untouched.
	''' </summary>
	Public Function ToSummarySchema(ByVal schema As CInputSchema) As CInputSchema
		If schema.ValueType = MEnum.EValueType.NUMBER Then
			schema.Length += 2
			schema.MaxValue = (schema.MaxValue + 1) * 100 - 1
		End If

		Return schema
	End Function

	''' <summary>
	''' Value types not listed, such as DATEMINUTE and MINUTE, map to Object.
	''' </summary>
	Public Function ToVBType(valueType As MEnum.EValueType) As Type

		Select Case valueType
            Case MEnum.EValueType.BOOL
                Return GetType(Boolean)
            Case MEnum.EValueType.DATE _
			  , MEnum.EValueType.DATETIME, MEnum.EValueType.YEAR _
			  , MEnum.EValueType.MONTH, MEnum.EValueType.TIME
                Return GetType(DateTime)
            Case MEnum.EValueType.ID, MEnum.EValueType.NUMBER
                Return GetType(Decimal)
            Case MEnum.EValueType.STRING, MEnum.EValueType.POSTAL, MEnum.EValueType.SQL
                Return GetType(String)
            Case Else
                Return GetType(Object)

		End Select
	End Function

    ''' <summary>
    ''' Compares Value(Nothing) with = and stops at the first item that has any later match,
    ''' returning it plus every later equal item. Values A,B,A,B,A give items 0, 2 and 4, and the B
    ''' pair is not reported. Returns an empty list when nothing repeats.
    ''' </summary>
    Public Function DuplicatedList(list As IList(Of IInput)) As IList(Of IInput)
        Dim resultList As New List(Of IInput)
        For i As Integer = 0 To list.Count - 1
            For j As Integer = i + 1 To list.Count - 1
                If list(i).Value(Nothing) = list(j).Value(Nothing) Then
                    ' list(i) is added only before its first match, so it appears once.
                    If resultList.Count = 0 Then
                        resultList.Add(list(i))
                    End If
                    resultList.Add(list(j))
                End If
            Next

            If resultList.Count > 0 Then
                Return resultList
            End If
		Next

        Return resultList
    End Function

	''' <summary>
	''' Same search over rows, where two rows match only when every field at the same position is
	''' equal. The field count comes from list(i), so list(j) needs at least that many fields or
	''' indexing throws.
	''' </summary>
	Public Function DuplicatedListMultiField(list As List(Of List(Of IInput))) As List(Of List(Of IInput))
		Dim resultList As New List(Of List(Of IInput))
		For i As Integer = 0 To list.Count - 1
			For j As Integer = i + 1 To list.Count - 1
				' The loop keeps comparing after a mismatch; the outcome is the same as stopping
				' early.
				Dim isDuplicated As Boolean = True
                For k As Integer = 0 To list(i).Count - 1
                    If list(i)(k).Value(Nothing) <> list(j)(k).Value(Nothing) Then
                        isDuplicated = False
                    End If
                Next
                If isDuplicated Then
                    If resultList.Count = 0 Then
                        resultList.Add(list(i))
                    End If
                    resultList.Add(list(j))
                End If
            Next

            If resultList.Count > 0 Then
                Return resultList
            End If
		Next

        Return resultList
	End Function

    '全角と半角の考慮を可能とした[なんちゃって]LEN
    Public Function Len(ByVal s As String) As Integer
        If s IsNot Nothing Then
            If FrameworkSettings.MFrameworkSettings.LengthDisplaySize Then
                Return LenW(s)
            ElseIf FrameworkSettings.MFrameworkSettings.DataCodePage <> 0 Then
                Return LenB(s, FrameworkSettings.MFrameworkSettings.DataCodePage)
            Else
                Return s.Length
            End If
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Returns the longest prefix whose Len fits in l, trying prefixes of length 0 upward and
    ''' stopping at the first too long. In width mode with l=2, "アBC" gives "" (0), "ア" (2), then
    ''' "アB" (3) stops, returning "ア". A negative l returns Nothing.
    ''' </summary>
    Public Function LimitStr(ByVal s As String, ByVal l As Integer) As String
        If s IsNot Nothing Then
            Dim restr As String = Nothing
            For i As Integer = 0 To s.Length
                Dim tmp As String = s.Substring(0, i)
                If Len(tmp) > l Then
                    Exit For
                Else
                    restr = tmp
                End If
            Next
            Return restr
        Else
            Return Nothing
        End If
    End Function


    '全角と半角の考慮を可能としたLEN
    Public Function LenW(ByVal s As String) As Integer
        If s Is Nothing Then
            Return 0
        Else
            Dim l As Integer = 0
            For i As Integer = 0 To s.Length - 1
                Dim c As Char = s(i)
                ' A surrogate pair is counted once, through its low surrogate, as width 2.
                If Not Char.IsHighSurrogate(c) Then
                    l += CharW(c)
                End If
            Next
            Return l
        End If
    End Function

    ''' <summary>
    ''' A character outside SINGLE_CHARS, such as a full-width letter, counts 2.
    ''' </summary>
    Public Function CharW(ByVal c As Char) As Integer
        If SINGLE_CHARS.IndexOf(c) > -1 Then
            Return 1
        Else
            Return 2
        End If
    End Function

    ''' <summary>
    ''' GetEncoding throws for a code page the runtime does not know.
    ''' </summary>
    Public Function LenB(ByVal s As String, ByVal codePage As Integer) As Integer
        Return System.Text.Encoding.GetEncoding(codePage).GetByteCount(s)
    End Function

	''' <summary>
	''' Returns True at the first character outside SINGLE_CHARS2; Nothing and the empty string give
	''' False.
	''' </summary>
	Public Function ContaintsMultiByteChar(ByVal s As String) As Boolean
		If s Is Nothing Then
            Return False
        Else
            For i As Integer = 0 To s.Length - 1
                If SINGLE_CHARS2.IndexOf(s(i)) = -1 Then
                    Return True
                End If
            Next
            Return False

        End If
	End Function


    ''' <summary>
    ''' Adds d to each channel and clamps to 0..255, so (250,100,5) with d=10 becomes (255,110,15).
    ''' FromArgb(r,g,b) makes the result opaque, dropping the input's alpha.
    ''' </summary>
    Public Function GradientColor(ByVal c As Color, ByVal d As Integer) As Color
        Dim r As Integer = c.R + d
        Dim g As Integer = c.G + d
        Dim b As Integer = c.B + d

        If r > 255 Then
            r = 255
        End If

        If r < 0 Then
            r = 0
        End If

        If g > 255 Then
            g = 255
        End If

        If g < 0 Then
            g = 0
        End If

        If b > 255 Then
            b = 255
        End If

        If b < 0 Then
            b = 0
        End If

        Return Color.FromArgb(r, g, b)
    End Function

    ''' <summary>
    ''' Depth-first, each parent before its children; it does not descend into UInputBase controls,
    ''' so a composite input appears as a single entry.
    ''' </summary>
    Public Function RecursiveControls(ByVal col As Windows.Forms.Control.ControlCollection) As List(Of Windows.Forms.Control)
        Dim l As New List(Of Windows.Forms.Control)

        For Each c As Windows.Forms.Control In col
            l.Add(c)
            If Not TypeOf c Is UInputBase AndAlso c.HasChildren Then
                l.AddRange(RecursiveControls(c.Controls))
            End If
        Next

        Return l
    End Function

	''' <summary>
	''' A control-backed value is valid only while it sits under a top-level control. Wrappers are
	''' valid only if all inner values are, checked recursively, and other value types are always
	''' valid.
	''' </summary>
	Public Function IsValidValue(ByVal v As IValue) As Boolean
		If TypeOf v Is UInputBase Then
			Return DirectCast(v, UInputBase).TopLevelControl IsNot Nothing
		ElseIf TypeOf v Is CInputField Then
			' For a field, the attachment check goes through the control returned by Table().
			Return DirectCast(v, CInputField).Table().TopLevelControl IsNot Nothing
		ElseIf TypeOf v Is CWrapperInput Then
			For Each iv As IValue In DirectCast(v, CWrapperInput).InnerValues.Values
				If Not IsValidValue(iv) Then
					Return False
				End If
			Next
			Return True
		ElseIf TypeOf v Is CWrapperField Then
			For Each iv As IValue In DirectCast(v, CWrapperField).Wrapper.InnerValues.Values
				If Not IsValidValue(iv) Then
					Return False
				End If
			Next
			Return True
		Else
			Return True
		End If
	End Function

    ''' <summary>
    ''' Keeps the stored moment but retypes it as DATETIME, or TIME for MINUTE, so it can be
    ''' compared against full timestamps as a range start. Null values and other types return the
    ''' same instance.
    ''' </summary>
    Public Function ToStartDate(v As IValue) As IValue
        If Not v.IsNull() Then
            Dim d As DateTime = v.Value(Nothing)
            Select Case v.ValueType()
                Case MEnum.EValueType.DATE
                    Return New CValue(MEnum.EValueType.DATETIME, d)
                Case MEnum.EValueType.DATEMINUTE
                    Return New CValue(MEnum.EValueType.DATETIME, d)
                Case MEnum.EValueType.YEAR
                    Return New CValue(MEnum.EValueType.DATETIME, d)
                Case MEnum.EValueType.MONTH
                    Return New CValue(MEnum.EValueType.DATETIME, d)
                Case MEnum.EValueType.MINUTE
                    Return New CValue(MEnum.EValueType.TIME, d)
            End Select
        End If

        Return v
    End Function

    ''' <summary>
    ''' Moves to the last second of the period: a MONTH value on the 1st of March gives 31 March
    ''' 23:59:59, and a DATE gives that day's 23:59:59.
    ''' </summary>
    Public Function ToEndDate(v As IValue) As IValue
        If Not v.IsNull() Then
            Dim d As DateTime = v.Value(Nothing)
            Select Case v.ValueType()
                Case MEnum.EValueType.DATE
                    Return New CValue(MEnum.EValueType.DATETIME, d.AddDays(1).AddSeconds(-1))
                Case MEnum.EValueType.DATEMINUTE
                    Return New CValue(MEnum.EValueType.DATETIME, d.AddMinutes(1).AddSeconds(-1))
                Case MEnum.EValueType.YEAR
                    Return New CValue(MEnum.EValueType.DATETIME, d.AddYears(1).AddSeconds(-1))
                Case MEnum.EValueType.MONTH
                    Return New CValue(MEnum.EValueType.DATETIME, d.AddMonths(1).AddSeconds(-1))
                Case MEnum.EValueType.MINUTE
                    Return New CValue(MEnum.EValueType.TIME, d.AddMinutes(1).AddSeconds(-1))
            End Select
        End If

        Return v
    End Function

    ''' <summary>
    ''' Uses the framework-wide FiscalStartMonth.
    ''' </summary>
    Public Function ToFiscalStartDate(v As IValue) As IValue
        Return ToFiscalStartDate(v, FrameworkSettings.MFrameworkSettings.FiscalStartMonth)
    End Function

    ''' <summary>
    ''' With start month 4, a date in month 2 of year Y gives month 4 of Y-1, and month 5 gives
    ''' month 4 of Y. A YEAR value always takes its own year as the fiscal start, whatever its
    ''' month.
    ''' </summary>
    Public Function ToFiscalStartDate(v As IValue, fiscalStartMonth As Integer) As IValue
        If Not v.IsNull() Then
            Dim d As DateTime = v.Value(Nothing)
            If v.ValueType() = MEnum.EValueType.YEAR OrElse d.Month >= fiscalStartMonth Then
                Return New CValue(MEnum.EValueType.DATETIME, New DateTime(d.Year, fiscalStartMonth, 1))
            Else
                Return New CValue(MEnum.EValueType.DATETIME, New DateTime(d.Year - 1, fiscalStartMonth, 1))
            End If
        End If

        Return v
    End Function

    Public Function ToFiscalEndDate(v As IValue) As IValue
        Return ToFiscalEndDate(v, FrameworkSettings.MFrameworkSettings.FiscalStartMonth)
    End Function

    ''' <summary>
    ''' One second before the next fiscal start: with start month 4 and a date in month 5 of Y, the
    ''' result is 31 March of Y+1 at 23:59:59.
    ''' </summary>
    Public Function ToFiscalEndDate(v As IValue, fiscalStartMonth As Integer) As IValue
        If Not v.IsNull() Then
            Dim d As DateTime = v.Value(Nothing)
            If v.ValueType() = MEnum.EValueType.YEAR OrElse d.Month >= fiscalStartMonth Then
                Return New CValue(MEnum.EValueType.DATETIME, (New DateTime(d.Year + 1, fiscalStartMonth, 1).AddSeconds(-1)))
            Else
                Return New CValue(MEnum.EValueType.DATETIME, (New DateTime(d.Year, fiscalStartMonth, 1).AddSeconds(-1)))
            End If

        End If

        Return v
    End Function


End Module
