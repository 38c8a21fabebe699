Imports jp.co.teltarix.report
Imports jp.co.teltarix.report.expression

''' <summary>
''' Method "greet": greet.name gives "Hello, name".
''' </summary>
Public Class GreetMethod
    Implements method.IMethod

    Public Function Exec(evaluator As Evaluator, param As String, scope As String, unit As String) As Object Implements method.IMethod.Exec
        Return "Hello, " & param
    End Function

    Public Function GetAvaliableContext() As Report.EEvalContext Implements method.IMethod.GetAvaliableContext
        Return 0
    End Function
End Class

''' <summary>
''' Operator "twice": (twice x) gives x written two times.
''' </summary>
Public Class TwiceOperator
    Implements [operator].IOperator

    Public Function Exec(evaluator As Evaluator, params As List(Of IExpression)) As Object Implements [operator].IOperator.Exec
        Dim v As String = CStr(params(0).Eval(evaluator))
        Return v & v
    End Function
End Class
