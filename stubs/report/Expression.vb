' Stand-in for the outside report engine library (jp.co.teltarix.report.expression, .method,
' .operator, .textformatter, .elementpreprocessor): a plain expression language.
'
' Expressions:
'   .name                 the field "name" of the current record ('quoted name' for any text)
'   method.param          a method of ReportSetting.MethodMap with a parameter (sum.amount)
'   method@scope.param:unit   the same with a scope and a unit handed to the method
'   (op arg1 arg2 ...)    an operator of ReportSetting.OperatorMap on its arguments
'   123  1.5  'text'  "text"  true  false  null
' In element texts, #{exp} is replaced by the value of exp; #{exp,mock} gives a sample value
' that only the designer shows.
Imports System.Globalization
Imports System.Text
Imports jp.co.teltarix.report.expression

Namespace jp.co.teltarix.report.expression

    Public Interface IExpression
        Function Eval(ByVal evaluator As Evaluator) As Object
    End Interface

    ''' <summary>The records an element's values are taken from: From .. [To).</summary>
    Public Class Scope
        Public DataFrom As Integer
        Public DataTo As Integer

        Public Sub New(ByVal dataFrom As Integer, ByVal dataTo As Integer)
            Me.DataFrom = dataFrom
            Me.DataTo = dataTo
        End Sub
    End Class

    Public Class Literal
        Implements IExpression
        Public Value As Object

        Public Sub New(ByVal value As Object)
            Me.Value = value
        End Sub

        Public Function Eval(ByVal evaluator As Evaluator) As Object Implements IExpression.Eval
            Return Me.Value
        End Function
    End Class

    Public Class MethodCall
        Implements IExpression
        Public Key As String
        Public Scope As String
        Public Param As String
        Public Unit As String

        Public Function Eval(ByVal evaluator As Evaluator) As Object Implements IExpression.Eval
            Dim map = evaluator.Report.Design.Setting.MethodMap
            If Not map.ContainsKey(Me.Key) Then Throw New EvalException("メソッドがありません: " & Me.Key)
            Return map(Me.Key).Exec(evaluator, Me.Param, Me.Scope, Me.Unit)
        End Function
    End Class

    Public Class OperatorCall
        Implements IExpression
        Public Key As String
        Public Params As New List(Of IExpression)

        Public Function Eval(ByVal evaluator As Evaluator) As Object Implements IExpression.Eval
            Dim map = evaluator.Report.Design.Setting.OperatorMap
            If Not map.ContainsKey(Me.Key) Then Throw New EvalException("演算子がありません: " & Me.Key)
            Return map(Me.Key).Exec(evaluator, Me.Params)
        End Function
    End Class

    Public Class EvalException
        Inherits Exception
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    ''' <summary>Reads expression text into IExpression trees.</summary>
    Public Class Parser
        Private _s As String
        Private _p As Integer

        Private Shared ReadOnly _Cache As New Dictionary(Of String, IExpression)

        ''' <summary>Parsed trees are kept by text (they do not change), since pages are evaluated at each drawing.</summary>
        Public Shared Function Parse(ByVal text As String) As IExpression
            SyncLock _Cache
                If _Cache.ContainsKey(text) Then Return _Cache(text)
            End SyncLock
            Dim p As New Parser With {._s = text, ._p = 0}
            Dim e As IExpression = p._Read()
            p._SkipSpace()
            If p._p < p._s.Length Then Throw New EvalException("式の書式が不正です: " & text)
            SyncLock _Cache
                If _Cache.Count > 10000 Then _Cache.Clear()
                _Cache(text) = e
            End SyncLock
            Return e
        End Function

        Private Sub _SkipSpace()
            While _p < _s.Length AndAlso Char.IsWhiteSpace(_s(_p))
                _p += 1
            End While
        End Sub

        Private Function _IsDelimiter(ByVal c As Char) As Boolean
            Return Char.IsWhiteSpace(c) OrElse c = "("c OrElse c = ")"c
        End Function

        Private Function _ReadQuoted() As String
            Dim q As Char = _s(_p)
            Dim sb As New StringBuilder
            _p += 1
            While _p < _s.Length
                If _s(_p) = q Then
                    If _p + 1 < _s.Length AndAlso _s(_p + 1) = q Then
                        sb.Append(q)
                        _p += 2
                        Continue While
                    End If
                    _p += 1
                    Return sb.ToString()
                End If
                sb.Append(_s(_p))
                _p += 1
            End While
            Throw New EvalException("文字列が閉じられていません: " & _s)
        End Function

        Private Function _ReadWord(ByVal stops As String) As String
            Dim st As Integer = _p
            While _p < _s.Length AndAlso Not _IsDelimiter(_s(_p)) AndAlso stops.IndexOf(_s(_p)) < 0
                _p += 1
            End While
            Return _s.Substring(st, _p - st)
        End Function

        Private Function _Read() As IExpression
            _SkipSpace()
            If _p >= _s.Length Then Throw New EvalException("式がありません")
            Dim c As Char = _s(_p)
            If c = "("c Then
                _p += 1
                _SkipSpace()
                Dim op As New OperatorCall With {.Key = _ReadWord("")}
                Do
                    _SkipSpace()
                    If _p >= _s.Length Then Throw New EvalException("括弧が閉じられていません: " & _s)
                    If _s(_p) = ")"c Then
                        _p += 1
                        Exit Do
                    End If
                    op.Params.Add(_Read())
                Loop
                Return op
            End If
            If c = "'"c OrElse c = """"c Then Return New Literal(_ReadQuoted())
            Dim word As String
            If c = "."c OrElse c = "@"c Then
                word = ""
            Else
                word = _ReadWord(".@:")
                Dim d As Decimal
                If (_p >= _s.Length OrElse _s(_p) <> "."c) AndAlso Decimal.TryParse(word, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then
                    Return New Literal(d)
                End If
                If _p < _s.Length AndAlso _s(_p) = "."c AndAlso word.Length > 0 AndAlso Char.IsDigit(word(word.Length - 1)) _
                    AndAlso _p + 1 < _s.Length AndAlso Char.IsDigit(_s(_p + 1)) Then
                    ' 1.5: the dot belongs to the number.
                    Dim st As Integer = _p - word.Length
                    _p += 1
                    _ReadWord("")
                    Return New Literal(Decimal.Parse(_s.Substring(st, _p - st), NumberStyles.Float, CultureInfo.InvariantCulture))
                End If
                Select Case word
                    Case "true"
                        Return New Literal(True)
                    Case "false"
                        Return New Literal(False)
                    Case "null"
                        Return New Literal(Nothing)
                End Select
            End If
            Dim m As New MethodCall With {.Key = word}
            If _p < _s.Length AndAlso _s(_p) = "@"c Then
                _p += 1
                m.Scope = _ReadWord(".:")
            End If
            If _p < _s.Length AndAlso _s(_p) = "."c Then
                _p += 1
                If _p < _s.Length AndAlso (_s(_p) = "'"c OrElse _s(_p) = """"c) Then
                    m.Param = _ReadQuoted()
                Else
                    m.Param = _ReadWord(":")
                End If
            End If
            If _p < _s.Length AndAlso _s(_p) = ":"c Then
                _p += 1
                m.Unit = _ReadWord("")
            End If
            Return m
        End Function

        ''' <summary>Splits "exp,mock" at the first comma outside quotes and brackets.</summary>
        Public Shared Sub SplitMock(ByVal text As String, ByRef exp As String, ByRef mock As String)
            Dim depth As Integer = 0
            Dim quote As Char = Nothing
            For i As Integer = 0 To text.Length - 1
                Dim c As Char = text(i)
                If quote <> Nothing Then
                    If c = quote Then quote = Nothing
                ElseIf c = "'"c OrElse c = """"c Then
                    quote = c
                ElseIf c = "("c Then
                    depth += 1
                ElseIf c = ")"c Then
                    depth -= 1
                ElseIf c = ","c AndAlso depth = 0 Then
                    exp = text.Substring(0, i).Trim()
                    mock = text.Substring(i + 1).Trim()
                    If mock.Length >= 2 AndAlso mock.StartsWith("'") AndAlso mock.EndsWith("'") Then
                        mock = RegularExpressions.Regex.Replace(mock.Substring(1, mock.Length - 2), "\\(.)", "$1")
                    End If
                    Return
                End If
            Next
            exp = text.Trim()
            mock = Nothing
        End Sub

        ''' <summary>
        ''' Calls f for each part of a text: literal runs with isExp False, the insides of #{...}
        ''' with isExp True. Inside single quotes "}" does not end the part, and "\" makes the next
        ''' character literal.
        ''' </summary>
        Public Shared Function ExpandText(ByVal text As String, ByVal f As Func(Of String, Boolean, String)) As String
            Dim sb As New StringBuilder
            Dim i As Integer = 0
            While i < text.Length
                Dim st As Integer = text.IndexOf("#{", i)
                If st < 0 Then
                    sb.Append(f(text.Substring(i), False))
                    Exit While
                End If
                If st > i Then sb.Append(f(text.Substring(i, st - i), False))
                Dim en As Integer = st + 2
                Dim inQuote As Boolean = False
                While en < text.Length AndAlso (inQuote OrElse text(en) <> "}"c)
                    If inQuote AndAlso text(en) = "\"c Then
                        en += 1
                    ElseIf text(en) = "'"c Then
                        inQuote = Not inQuote
                    End If
                    en += 1
                End While
                en = Math.Min(en, text.Length)
                sb.Append(f(text.Substring(st + 2, en - st - 2), True))
                i = en + 1
            End While
            Return sb.ToString()
        End Function
    End Class

    ''' <summary>Evaluates expressions for one placed element: its records, its page.</summary>
    Public Class Evaluator
        Public Report As Report
        Public Scope As Scope
        ''' <summary>0-based page index; -1 when no page is known yet.</summary>
        Public PageIndex As Integer
        Public PageTotal As Integer

        Public Sub New(ByVal report As Report, ByVal scope As Scope, ByVal pageIndex As Integer, ByVal pageTotal As Integer)
            Me.Report = report
            Me.Scope = scope
            Me.PageIndex = pageIndex
            Me.PageTotal = pageTotal
        End Sub

        Public Function Eval(ByVal exp As IExpression) As Object
            Return exp.Eval(Me)
        End Function

        Public Function Eval(ByVal exp As String) As Object
            If String.IsNullOrEmpty(exp) Then Return Nothing
            Return Parser.Parse(exp).Eval(Me)
        End Function

        Public Function EvalText(ByVal text As String) As String
            If text Is Nothing Then Return Nothing
            Return Parser.ExpandText(text,
                Function(part As String, isExp As Boolean) As String
                    If Not isExp Then Return part
                    Dim exp As String = Nothing, mock As String = Nothing
                    Parser.SplitMock(part, exp, mock)
                    Return Me.Format(Me.Eval(exp), Nothing)
                End Function)
        End Function

        Public Function Format(ByVal value As Object, ByVal formatterDesc As Hashtable) As String
            Dim type As String = "default"
            If formatterDesc IsNot Nothing AndAlso formatterDesc("type") IsNot Nothing Then type = formatterDesc("type")
            Dim map = Me.Report.Design.Setting.TextFormatterMap
            Dim f As textformatter.ITextFormatter
            If map.ContainsKey(type) Then
                f = map(type)
            Else
                f = New textformatter.DefaultTextFormatter()
            End If
            Return f.Format(value, formatterDesc)
        End Function

        ''' <summary>The value of a field in record i; Nothing outside the data.</summary>
        Public Function GetValue(ByVal i As Integer, ByVal key As String) As Object
            Dim ds = Me.Report.DataSource
            If ds Is Nothing OrElse key Is Nothing OrElse i < 0 OrElse i >= ds.Size() Then Return Nothing
            Return ds.Get(i, key)
        End Function

        ''' <summary>The values of a field over the scope's records.</summary>
        Public Function GetValues(ByVal key As String) As List(Of Object)
            Dim ret As New List(Of Object)
            If Me.Scope Is Nothing Then Return ret
            For i As Integer = Me.Scope.DataFrom To Me.Scope.DataTo - 1
                ret.Add(Me.GetValue(i, key))
            Next
            Return ret
        End Function
    End Class

End Namespace

Namespace jp.co.teltarix.report.method

    Public Interface IMethod
        Function Exec(ByVal evaluator As Evaluator, ByVal param As String, ByVal scope As String, ByVal unit As String) As Object
        Function GetAvaliableContext() As Report.EEvalContext
    End Interface

    ''' <summary>
    ''' Built-in methods: "" (field of the current record), sum, count, avg, max, min (over the
    ''' records of the element's scope), page_count (page number; .total the number of pages),
    ''' global (a value of Report.GlobalScope).
    ''' </summary>
    Public Class BuiltinMethods
        Implements IMethod

        Public Key As String

        Public Sub New(ByVal key As String)
            Me.Key = key
        End Sub

        Public Shared Function Create() As Dictionary(Of String, IMethod)
            Dim ret As New Dictionary(Of String, IMethod)
            For Each k As String In {"", "sum", "count", "avg", "max", "min", "page_count", "global"}
                ret.Add(k, New BuiltinMethods(k))
            Next
            Return ret
        End Function

        Public Shared Function ToNumber(ByVal v As Object) As Object
            If v Is Nothing OrElse TypeOf v Is DBNull Then Return Nothing
            If TypeOf v Is Decimal Then Return v
            If TypeOf v Is Boolean OrElse TypeOf v Is DateTime Then Return Nothing
            Dim d As Decimal
            If IsNumeric(v) AndAlso Decimal.TryParse(Convert.ToString(v, Globalization.CultureInfo.InvariantCulture), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d) Then Return d
            Return Nothing
        End Function

        Public Function Exec(ByVal evaluator As Evaluator, ByVal param As String, ByVal scope As String, ByVal unit As String) As Object Implements IMethod.Exec
            Select Case Me.Key
                Case ""
                    If evaluator.Scope Is Nothing OrElse evaluator.Scope.DataFrom >= evaluator.Scope.DataTo Then Return Nothing
                    Return evaluator.GetValue(evaluator.Scope.DataFrom, param)
                Case "page_count"
                    If param = "total" Then Return CDec(evaluator.PageTotal)
                    Return CDec(evaluator.PageIndex + 1)
                Case "global"
                    If param IsNot Nothing AndAlso evaluator.Report.GlobalScope.ContainsKey(param) Then Return evaluator.Report.GlobalScope(param)
                    Return Nothing
            End Select
            If Me.Key = "count" AndAlso param Is Nothing Then
                ' count alone: the number of records.
                If evaluator.Scope Is Nothing Then Return 0D
                Return CDec(Math.Max(0, evaluator.Scope.DataTo - evaluator.Scope.DataFrom))
            End If
            Dim nums As New List(Of Decimal)
            Dim count As Integer = 0
            For Each v As Object In evaluator.GetValues(param)
                If v IsNot Nothing Then count += 1
                Dim n As Object = ToNumber(v)
                If n IsNot Nothing Then nums.Add(n)
            Next
            Select Case Me.Key
                Case "sum"
                    Return nums.Sum()
                Case "count"
                    Return CDec(count)
                Case "avg"
                    If nums.Count = 0 Then Return If(Report.Compatibility._4_13_2_AverageZero, 0D, Nothing)
                    Return nums.Average()
                Case "max"
                    If nums.Count = 0 Then Return Nothing
                    Return nums.Max()
                Case "min"
                    If nums.Count = 0 Then Return Nothing
                    Return nums.Min()
            End Select
            Return Nothing
        End Function

        Public Function GetAvaliableContext() As Report.EEvalContext Implements IMethod.GetAvaliableContext
            Select Case Me.Key
                Case "page_count"
                    Return Report.EEvalContext.PAGE
                Case "sum", "count", "avg", "max", "min"
                    Return Report.EEvalContext.CONTENT
            End Select
            Return 0
        End Function
    End Class

End Namespace

Namespace jp.co.teltarix.report.operator

    Public Interface IOperator
        Function Exec(ByVal evaluator As Evaluator, ByVal params As List(Of IExpression)) As Object
    End Interface

    ''' <summary>
    ''' Built-in operators: + - * / (numbers), &amp; (joins texts), = != &lt; &gt; &lt;= &gt;=,
    ''' and or not, if (cond then else), nvl (first value not null).
    ''' </summary>
    Public Class BuiltinOperators
        Implements IOperator

        Public Key As String

        Public Sub New(ByVal key As String)
            Me.Key = key
        End Sub

        Public Shared Function Create() As Dictionary(Of String, IOperator)
            Dim ret As New Dictionary(Of String, IOperator)
            For Each k As String In {"+", "-", "*", "/", "&", "=", "!=", "<", ">", "<=", ">=", "and", "or", "not", "if", "nvl"}
                ret.Add(k, New BuiltinOperators(k))
            Next
            Return ret
        End Function

        Public Shared Function Compare(ByVal a As Object, ByVal b As Object) As Integer
            If a Is Nothing OrElse b Is Nothing Then Return If(a Is Nothing, 0, 1) - If(b Is Nothing, 0, 1)
            Dim na = method.BuiltinMethods.ToNumber(a), nb = method.BuiltinMethods.ToNumber(b)
            If na IsNot Nothing AndAlso nb IsNot Nothing Then Return Decimal.Compare(na, nb)
            If TypeOf a Is DateTime AndAlso TypeOf b Is DateTime Then Return DateTime.Compare(a, b)
            Return String.CompareOrdinal(a.ToString(), b.ToString())
        End Function

        Public Function Exec(ByVal evaluator As Evaluator, ByVal params As List(Of IExpression)) As Object Implements IOperator.Exec
            Select Case Me.Key
                Case "if"
                    If params.Count < 2 Then Throw New EvalException("if には2つ以上の引数が必要です")
                    If CBool(If(evaluator.Eval(params(0)), False)) Then Return evaluator.Eval(params(1))
                    If params.Count > 2 Then Return evaluator.Eval(params(2))
                    Return Nothing
                Case "and"
                    For Each p In params
                        If Not CBool(If(evaluator.Eval(p), False)) Then Return False
                    Next
                    Return True
                Case "or"
                    For Each p In params
                        If CBool(If(evaluator.Eval(p), False)) Then Return True
                    Next
                    Return False
                Case "nvl"
                    For Each p In params
                        Dim v = evaluator.Eval(p)
                        If v IsNot Nothing Then Return v
                    Next
                    Return Nothing
            End Select
            Dim vals As New List(Of Object)
            For Each p In params
                vals.Add(evaluator.Eval(p))
            Next
            Select Case Me.Key
                Case "not"
                    Return Not CBool(If(vals(0), False))
                Case "&"
                    Return String.Concat(vals.Select(Function(v) If(v Is Nothing, "", v.ToString())))
                Case "=", "!=", "<", ">", "<=", ">="
                    Dim c As Integer = Compare(vals(0), vals(1))
                    Select Case Me.Key
                        Case "=" : Return c = 0
                        Case "!=" : Return c <> 0
                        Case "<" : Return c < 0
                        Case ">" : Return c > 0
                        Case "<=" : Return c <= 0
                        Case Else : Return c >= 0
                    End Select
            End Select
            Dim ret As Object = Nothing
            For Each v In vals
                Dim n = method.BuiltinMethods.ToNumber(v)
                If n Is Nothing Then Continue For
                If ret Is Nothing Then
                    ret = n
                    If Me.Key = "-" AndAlso vals.Count = 1 Then ret = -CDec(n)
                Else
                    Select Case Me.Key
                        Case "+" : ret = CDec(ret) + CDec(n)
                        Case "-" : ret = CDec(ret) - CDec(n)
                        Case "*" : ret = CDec(ret) * CDec(n)
                        Case "/"
                            If CDec(n) = 0 Then Return Nothing
                            ret = CDec(ret) / CDec(n)
                    End Select
                End If
            Next
            Return ret
        End Function
    End Class

End Namespace

Namespace jp.co.teltarix.report.textformatter

    Public Interface ITextFormatter
        ''' <summary>The text of a value; desc is the element's "formatter" table (may be Nothing).</summary>
        Function Format(ByVal value As Object, ByVal desc As Hashtable) As String
    End Interface

    ''' <summary>Numbers and dates with desc("format") as a .NET format string; others as text.</summary>
    Public Class DefaultTextFormatter
        Implements ITextFormatter

        Public Function Format(ByVal value As Object, ByVal desc As Hashtable) As String Implements ITextFormatter.Format
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return ""
            Dim fmt As String = Nothing
            If desc IsNot Nothing Then fmt = desc("format")
            If TypeOf value Is DateTime Then
                If String.IsNullOrEmpty(fmt) Then Return DirectCast(value, DateTime).ToString("yyyy/MM/dd")
                Return DirectCast(value, DateTime).ToString(fmt)
            End If
            If Not String.IsNullOrEmpty(fmt) Then
                Dim n = method.BuiltinMethods.ToNumber(value)
                If n IsNot Nothing Then Return CDec(n).ToString(fmt)
            End If
            If TypeOf value Is Decimal Then Return DirectCast(value, Decimal).ToString("0.############")
            Return value.ToString()
        End Function
    End Class

End Namespace

Namespace jp.co.teltarix.report.elementpreprocessor

    ''' <summary>Turns one element into the elements placed instead of it (at fill time).</summary>
    Public Interface IElementPreprocessor
        Function Preprocess(ByVal evaluator As Evaluator, ByVal desc As Hashtable) As ArrayList
    End Interface

End Namespace
