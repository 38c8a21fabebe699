Imports jp.co.teltarix.report

''' <summary>
''' What the text, expression and sort-key editors may offer: the methods and operators of the
''' environment with their help, and the fields of the data source.
''' </summary>
Public Class EditContext

    Public Enum EFieldType
        FIELD
        DERIVED_VAL
    End Enum

    Public Controller As Controller
    ''' <summary>
    ''' The context the expression is evaluated in. 0 accepts every method.
    ''' </summary>
    Public EvalContext As Report.EEvalContext = 0

    Public Sub New(ByVal controller As Controller)
        Me.Controller = controller
    End Sub

    Public Sub New(ByVal controller As Controller, ByVal evalContext As Report.EEvalContext)
        Me.Controller = controller
        Me.EvalContext = evalContext
    End Sub

    ''' <summary>
    ''' The columns of the data source, followed by the names the report's expressions read
    ''' through "." or a field accessor method and that the data source does not have.
    ''' </summary>
    Public Function CollectFields() As FieldHelpSet
        Dim ret As New FieldHelpSet
        If Me.Controller.FmDesigner IsNot Nothing AndAlso Me.Controller.FmDesigner.Runner IsNot Nothing _
            AndAlso Me.Controller.FmDesigner.Runner.Instance IsNot Nothing _
            AndAlso Me.Controller.FmDesigner.Runner.Instance.Cols IsNot Nothing Then
            For Each col As Fetch.Col In Me.Controller.FmDesigner.Runner.Instance.Cols
                ret.Put(New FieldHelp(col.Name, EFieldType.FIELD, col.Caption))
            Next
        End If
        If Me.Controller.Env.ReportDesign IsNot Nothing Then
            _CollectDerived(Me.Controller.Env.ReportDesign.Desc, ret)
        End If
        Return ret
    End Function

    Private Sub _CollectDerived(ByVal desc As Object, ByVal ret As FieldHelpSet)
        If TypeOf desc Is Hashtable Then
            For Each k As Object In DirectCast(desc, Hashtable).Keys
                Dim v As Object = DirectCast(desc, Hashtable)(k)
                If TypeOf v Is String AndAlso (k = "exp" Or k = "text") Then
                    _CollectFromExp(DirectCast(v, String), ret)
                Else
                    _CollectDerived(v, ret)
                End If
            Next
        ElseIf TypeOf desc Is ArrayList Then
            For Each v As Object In DirectCast(desc, ArrayList)
                _CollectDerived(v, ret)
            Next
        End If
    End Sub

    ''' <summary>
    ''' ".name" reads a field of the current record; "sum.name" and the like read it through a
    ''' field accessor method. Names found this way that the data source lacks are derived values.
    ''' </summary>
    Private Sub _CollectFromExp(ByVal exp As String, ByVal ret As FieldHelpSet)
        Dim accessors As New List(Of String)
        If Me.Controller.Env.FieldAccessors IsNot Nothing Then
            accessors.AddRange(Me.Controller.Env.FieldAccessors)
        End If
        For Each m As System.Text.RegularExpressions.Match In _
            System.Text.RegularExpressions.Regex.Matches(exp, "([A-Za-z_][A-Za-z0-9_]*)?\.([^\s\.\(\)\[\]\{\},'""+\-*/=<>!&|#]+)")
            Dim method As String = m.Groups(1).Value
            If method = "" OrElse accessors.Contains(method) Then
                Dim name As String = m.Groups(2).Value
                If Not ret.Map.ContainsKey(name) Then
                    ret.Put(New FieldHelp(name, EFieldType.DERIVED_VAL, Nothing))
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Fields in the order they were put; a key is held once.
    ''' </summary>
    Public Class FieldHelpSet
        Public List As New List(Of FieldHelp)
        Public Map As New Dictionary(Of String, FieldHelp)
        Public Sub Put(ByVal help As FieldHelp)
            If Me.Map.ContainsKey(help.Key) Then
                Me.List.Remove(Me.Map(help.Key))
            End If
            Me.Map(help.Key) = help
            Me.List.Add(help)
        End Sub
    End Class

    Public Class FieldHelp
        Public Key As String
        Public Type As EFieldType
        Public Caption As String
        Public Sub New(ByVal key As String, ByVal type As EFieldType, ByVal caption As String)
            Me.Key = key
            Me.Type = type
            Me.Caption = caption
        End Sub
    End Class

    ''' <summary>
    ''' Method help by key. SetUp sorts the keys once everything has been put.
    ''' </summary>
    Public Class MethodHelpSet
        Public Map As New Dictionary(Of String, MethodHelp)
        Public List As New List(Of MethodHelp)
        Public Sub Put(ByVal help As MethodHelp)
            Me.Map(help.Key) = help
        End Sub
        Public Sub SetUp()
            Me.List = New List(Of MethodHelp)(Me.Map.Values)
            Me.List.Sort(Function(a, b) String.CompareOrdinal(a.Key, b.Key))
        End Sub
        ''' <summary>
        ''' The methods an expression evaluated in evalContext may call. Context 0 on either side
        ''' accepts everything.
        ''' </summary>
        Public Function GetAvailable(ByVal evalContext As Report.EEvalContext) As List(Of MethodHelp)
            Dim ret As New List(Of MethodHelp)
            If Me.List.Count <> Me.Map.Count Then SetUp()
            For Each h As MethodHelp In Me.List
                If evalContext = 0 OrElse h.Context = 0 OrElse h.Context = evalContext Then
                    ret.Add(h)
                End If
            Next
            Return ret
        End Function
    End Class

    Public Class MethodHelp
        Public Key As String
        Public Context As Report.EEvalContext
        Public GroupLayoutOnly As Boolean
        Public Details As New List(Of MethodHelpDetail)
        Public Sub New(ByVal key As String, ByVal context As Report.EEvalContext, ByVal groupLayoutOnly As Object)
            Me.Key = key
            Me.Context = context
            ' A missing group_layout_only reads as Nothing and counts as False.
            Me.GroupLayoutOnly = (groupLayoutOnly IsNot Nothing AndAlso CBool(groupLayoutOnly))
        End Sub
        Public Sub AddDetail(ByVal detail As MethodHelpDetail)
            Me.Details.Add(detail)
        End Sub
        Public Sub ClearDetails()
            Me.Details.Clear()
        End Sub
        ''' <summary>
        ''' One line per detail: "key(param) help", or "key help" for a detail without a parameter.
        ''' </summary>
        Public Function GetHelp() As String
            Dim sb As New StringBuilder
            For Each d As MethodHelpDetail In Me.Details
                If d.Param IsNot Nothing Then
                    sb.Append(Me.Key & "(" & d.Param & ")")
                Else
                    sb.Append(Me.Key)
                End If
                If d.Help IsNot Nothing Then sb.Append("  " & d.Help)
                sb.AppendLine()
            Next
            Return sb.ToString()
        End Function
    End Class

    Public Class MethodHelpDetail
        Public Param As String
        Public Help As String
        Public Sub New(ByVal param As String, ByVal help As String)
            Me.Param = param
            Me.Help = help
        End Sub
    End Class

    Public Class OperatorHelpSet
        Public Map As New Dictionary(Of String, OperatorHelp)
        Public List As New List(Of OperatorHelp)
        Public Sub Put(ByVal help As OperatorHelp)
            If Me.Map.ContainsKey(help.Key) Then
                Me.List.Remove(Me.Map(help.Key))
            End If
            Me.Map(help.Key) = help
            Me.List.Add(help)
        End Sub
    End Class

    Public Class OperatorHelp
        Public Key As String
        Public Help As String
        Public Sub New(ByVal key As String, ByVal help As String)
            Me.Key = key
            Me.Help = help
        End Sub
    End Class

End Class
