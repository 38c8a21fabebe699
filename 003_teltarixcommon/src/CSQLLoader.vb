' Fills a CSQL from an NVelocity template. Values and condition evaluators are put into a
' VelocityContext, the template is rendered, and the resulting text is appended to the builder.
' Conditions use a small prefix syntax without outer parentheses, such as "and (eq NAME) (like
' CODE)", which Parse turns into a CExp tree. That tree is evaluated against a CBind of named
' inputs, and custom IOperation handlers take precedence over the built-in operators.
Imports NVelocity.App
Imports log4net
Imports NVelocity
Imports System.IO

Public Class CSQLLoader
    ''' <summary>
    ''' Shared by every loader, so Velocity.Init runs on the first construction only.
    ''' </summary>
    Private Shared _initialized As Boolean = False
    Private Shared _Logger As Object = LogManager.GetLogger("teltarix.common.sqlloader")
    Public VC As New VelocityContext
    Public Sql As CSQL
    ''' <summary>
    ''' Placed in the template context so that the template can call cond(script). That call renders
    ''' the condition against this loader's CSQL.
    ''' </summary>
    Public Class CEvaluator
        Public _cond As CCondition, s As CSQL
        Public Sub New(ByVal s As CSQL, ByVal cond As CCondition)
            Me.s = s
            _cond = cond
        End Sub
        Public Function cond(ByVal script As String) As String
            Return _cond.Eval(script, s)
        End Function
    End Class
    Public Sub New(ByVal s As CSQL)
        If Not _initialized Then
            Velocity.Init()
            _initialized = True
        End If
        Me.Sql = s
    End Sub
    Public Function AddCond(ByVal key As String) As CCondition
        Return AddCond(key, New CCondition)
    End Function
    ''' <summary>
    ''' The evaluator is stored under key, and the same CCondition is returned so that the caller
    ''' can still fill its Bind and Operations afterwards.
    ''' </summary>
    Public Function AddCond(ByVal key As String, ByVal cond As CCondition) As CCondition
        Dim eval As CEvaluator
        eval = New CEvaluator(Me.Sql, cond)
        Me.VC.Put(key, eval)
        Return cond
    End Function
    ''' <summary>
    ''' The value is converted to SQL literal text first, so the template inserts it already quoted.
    ''' Put stores the object unchanged.
    ''' </summary>
    Public Sub PutValue(ByVal key As String, ByVal value As IValue)
        Put(key, Me.Sql.ToSql(value))
    End Sub
    Public Sub Put(ByVal key As String, ByVal value As Object)
        Me.VC.Put(key, value)
    End Sub
    ''' <summary>
    ''' logTag only labels this template in Velocity's log output. The whole rendered text is added
    ''' to Sql in one piece.
    ''' </summary>
    Public Sub Fill(ByVal reader As TextReader, ByVal logTag As String)
        Dim w As New StringWriter
        Velocity.Evaluate(Me.VC, w, logTag, reader)
        Me.Sql.Add(w.ToString)
    End Sub
    Public Sub Fill(ByVal path As String)
        Using reader As New StreamReader(path)
            Fill(reader, path)
        End Using
    End Sub

    Public Class CCondition
        Public Class CBind
            Inherits Dictionary(Of String, Object)
            Public Sub New()
                MyBase.New()
            End Sub
            ''' <summary>
            ''' Entries are keyed by the input's schema key; adding a second input with the same key
            ''' throws, as Dictionary.Add does.
            ''' </summary>
            Public Overloads Sub Add(ByVal input As IInput)
                MyBase.Add(input.Schema.Key, input)
            End Sub

            ''' <summary>
            ''' Looks up the exact key first, then the text after the first dot. For example,
            ''' "T.NAME" falls back to "NAME". If neither is present, the miss is logged and an
            ''' exception is thrown.
            ''' </summary>
            Public Function [Get](ByVal key As String) As Object
                If MyBase.ContainsKey(key) Then
                    Return Item(key)
                End If
                Dim index As Integer = key.IndexOf(".")
                If 0 <= index Then
                    Dim l2Key As String = key.Substring(index + 1, key.Length - index - 1)
                    If MyBase.ContainsKey(l2Key) Then
                        Return Item(l2Key)
                    End If
                End If
                _Logger.Error("not found: " + key)
                Throw New Exception("not found: " + key)
            End Function
        End Class
        Public Class CExp
            Public Enum EType
                PROCEDURE
                PARAM
            End Enum
            Public Op As String
            Public Params As New List(Of CExp)
            ''' <summary>
            ''' Params(0).Op is the field name and Key() is the bind key. Registered operations win
            ''' over the built-in names below, even for the same name.
            ''' </summary>
            Public Function Eval(ByVal bind As CBind, ByVal s As CSQL, ByVal operations As Dictionary(Of String, IOperation)) As String
                If operations.ContainsKey(Me.Op) Then
                    Return operations(Me.Op).Eval(Me, bind, s)
                End If
                Select Case Me.Op
                    Case "=" : Return s.ToSql(bind.Get(Me.Params(0).Op))
                    Case "eq" : Return s.Eq(Me.Params(0).Op, bind.Get(Me.Key()))
                    Case "neq" : Return s.NotEq(Me.Params(0).Op, bind.Get(Me.Key()))
                    Case "less" : Return s.Less(Me.Params(0).Op, bind.Get(Me.Key()))
                    Case "lesseq" : Return s.LessEq(Me.Params(0).Op, bind.Get(Me.Key()))
                    Case "larger" : Return s.Larger(Me.Params(0).Op, bind.Get(Me.Key()))
                    Case "largereq" : Return s.LargerEq(Me.Params(0).Op, bind.Get(Me.Key()))
                    Case "exist" : Return s.Exist(Me.Params(0).Op, bind.Get(Me.Key()))
                    ' Range operators bind two entries: "between AMT" reads AMT_S and AMT_E.
                    Case "between" : Return s.Between(Me.Params(0).Op, bind.Get(Me.Key() + "_S"), bind.Get(Me.Key() + "_E"))
                    Case "like" : Return s.Like(Me.Params(0).Op, bind.Get(Me.Key()))
                    Case "likeb" : Return s.Like(Me.Params(0).Op, bind.Get(Me.Key()), MEnum.ELikeMatch.BEGIN)
                    Case "likee" : Return s.Like(Me.Params(0).Op, bind.Get(Me.Key()), MEnum.ELikeMatch.END)
                    Case "fyeq" : Return s.FYEq(Me.Params(0).Op, bind.Get(Me.Key()))
                    Case "fylesseq" : Return s.FYLessEq(Me.Params(0).Op, bind.Get(Me.Key()))
                    Case "fylargereq" : Return s.FYLargerEq(Me.Params(0).Op, bind.Get(Me.Key()))
                    Case "fybetween" : Return s.FYBetween(Me.Params(0).Op, bind.Get(Me.Key() + "_S"), bind.Get(Me.Key() + "_E"))
                    ' All sub-expressions are evaluated, but only the first result is negated.
                    Case "not" : Return s.Not(Me.EvalParams(Me.Params, bind, s, operations)(0))
                    Case "in" : Return s.In(Me.Params(0).Op, bind.Get(Me.Key()))
                    Case "and" : Return s.And(Me.EvalParams(Me.Params, bind, s, operations))
                    Case "or" : Return s.Or(Me.EvalParams(Me.Params, bind, s, operations))
                    Case "ortrue" : Return s.OrTrue(Me.EvalParams(Me.Params, bind, s, operations))
                End Select
                ' An unknown operator is logged and contributes an empty string to the SQL,
                ' without throwing.
                _Logger.Error("operation not found: " + Op)
                Return ""
            End Function

            ''' <summary>
            ''' "eq T.NAME IN_NAME" compares field T.NAME with bind key IN_NAME; "eq NAME" uses NAME
            ''' for both.
            ''' </summary>
            Public Function Key() As String
                If 2 <= Me.Params.Count Then
                    Return Me.Params(1).Op
                End If
                Return Me.Params(0).Op
            End Function

            Public Function EvalParams(ByVal params As List(Of CExp), ByVal bind As CBind, ByVal s As CSQL, ByVal operations As Dictionary(Of String, IOperation)) As String()
                Dim lst As New List(Of String)
                For Each p As CExp In params
                    lst.Add(p.Eval(bind, s, operations))
                Next
                Return lst.ToArray
            End Function
        End Class
        Public Bind As New CBind
        Public Operations As New Dictionary(Of String, IOperation)
        Public Function Eval(ByVal script As String, ByVal s As CSQL) As String
            Return Parse(script).Eval(Me.Bind, s, Me.Operations)
        End Function
        ''' <summary>
        ''' The script must not carry its own outer parentheses. For example, "(eq A)" becomes "((eq
        ''' A))", whose single token "(eq A)" is then treated as an unknown operator.
        ''' </summary>
        Public Function Parse(ByVal script As String) As CExp
            Return parse_aux("(" + script.Trim + ")")
        End Function

        ''' <summary>
        ''' For "(and (eq A) (like B))", the loop skips the outer parentheses and splits on spaces
        ''' only at depth 0. This gives the tokens "and", "(eq A)" and "(like B)". The first token
        ''' is the operator and the rest are parsed recursively. Tokens must be separated by single
        ''' spaces.
        ''' </summary>
        Private Function parse_aux(ByVal script As String) As CExp
            Dim e As New CExp
            If script.Substring(0, 1).Equals("(") Then
                Dim params As New List(Of String)
                Dim level As Integer = 0, param As String = ""
                For i As Integer = 1 To script.Length - 2
                    Dim ch As String = script.Substring(i, 1)
                    If ch.Equals(" ") And level = 0 Then
                        params.Add(param)
                        param = ""
                    Else
                        param += ch
                        If ch.Equals("(") Then
                            level += 1
                        ElseIf ch.Equals(")") Then
                            level -= 1
                        End If
                    End If
                Next
                params.Add(param)
                e.Op = params(0).Trim
                For i As Integer = 1 To params.Count - 1
                    e.Params.Add(parse_aux(params(i).Trim))
                Next
            Else
                ' A token with no parenthesis becomes a leaf whose Op is the raw text, such as a
                ' field name or bind key.
                e.Op = script
            End If
            Return e
        End Function
    End Class

    ''' <summary>
    ''' Custom handlers receive the whole expression, the bindings and the builder, so they can read
    ''' any parameter and build the fragment themselves.
    ''' </summary>
    Public Interface IOperation
        Function Eval(ByVal exp As CCondition.CExp, ByVal bind As CCondition.CBind, ByVal s As CSQL) As Object
    End Interface
End Class
