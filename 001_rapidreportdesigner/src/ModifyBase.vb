Imports jp.co.teltarix.report
Imports jp.co.teltarix.report.component

''' <summary>
''' A change that is its own one-step transaction. The target is found again from the live design
''' at each Commit and Revert through a path of content indexes, so a step stays valid after the
''' design has been rebuilt and can be written to and read from a descriptor.
''' </summary>
Public MustInherit Class ModifyBase
  Implements IModify, IModifyTransaction

  Public Inner As IInnerModify
  Protected Baggage As New Hashtable
  Private _Message As String = Nothing

  Protected MustOverride Function GetTargetDesc(reportDesign As ReportDesign) As Hashtable
  Protected MustOverride Sub SelectTarget(controller As Controller, commit As Boolean)
  Protected MustOverride Function TypeName() As String
  Protected Overridable Sub AddDesc(desc As Hashtable)
  End Sub

  Public Overridable Sub Commit(controller As Controller) Implements IModify.Commit
    Inner.Commit(controller.Env.ReportDesign, GetTargetDesc(controller.Env.ReportDesign), Baggage)
    ModifyUtil.Rebuild(controller)
  End Sub

  Public Overridable Sub Revert(controller As Controller) Implements IModify.Revert
    Inner.Revert(controller.Env.ReportDesign, GetTargetDesc(controller.Env.ReportDesign), Baggage)
    ModifyUtil.Rebuild(controller)
  End Sub

  Public Sub CommitComponent(tree As UComponentTree) Implements IModify.CommitComponent
    tree.Load()
  End Sub

  Public Sub RevertComponent(tree As UComponentTree) Implements IModify.RevertComponent
    tree.Load()
  End Sub

  ''' <summary>
  ''' A change of the whole design (no inner change) leaves the property table empty until the
  ''' selection after it.
  ''' </summary>
  Public Sub CommitProperty(table As UPropertyTable) Implements IModify.CommitProperty
    If Inner IsNot Nothing Then
      Inner.CommitProperty(table, Baggage)
    Else
      table.Properties = Nothing
    End If
  End Sub

  Public Sub RevertProperty(table As UPropertyTable) Implements IModify.RevertProperty
    If Inner IsNot Nothing Then
      Inner.RevertProperty(table, Baggage)
    Else
      table.Properties = Nothing
    End If
  End Sub

  Public Sub AfterCommit(controller As Controller) Implements IModify.AfterCommit
    SelectTarget(controller, True)
    If Inner IsNot Nothing Then
      Inner.AfterCommit(controller)
    End If
  End Sub

  Public Sub AfterRevert(controller As Controller) Implements IModify.AfterRevert
    SelectTarget(controller, False)
    If Inner IsNot Nothing Then
      Inner.AfterRevert(controller)
    End If
  End Sub

  Public Function ToDesc() As Hashtable Implements IModify.ToDesc, IModifyTransaction.ToDesc
    Dim ret As New Hashtable
    ret("t") = TypeName()
    If Inner IsNot Nothing Then
      ret("m") = Inner.ToDesc()
    End If
    AddDesc(ret)
    Return ret
  End Function

  Public Function Size() As Integer Implements IModifyTransaction.Size
    Return 1
  End Function

  Public Function GetModify(i As Integer) As IModify Implements IModifyTransaction.GetModify
    Return Me
  End Function

  Public Property Message As String Implements IModifyTransaction.Message
    Get
      Return _Message
    End Get
    Set(value As String)
      _Message = value
    End Set
  End Property

End Class

''' <summary>
''' Paths of content indexes from the report's top group, and the rebuild of the design after a
''' descriptor changed.
''' </summary>
Public Module ModifyUtil

  ''' <summary>
  ''' Index of the content in its group, for each level from the top group down.
  ''' </summary>
  Public Function ContentPath(contentDesign As ContentDesign) As ArrayList
    Dim ret As New ArrayList
    Dim cd = contentDesign
    While cd IsNot Nothing
      Dim gd = cd.ParentGroupDesign
      For i = 0 To gd.ContentDesigns.Count - 1
        If gd.ContentDesigns(i) Is cd Then
          ret.Insert(0, i)
          Exit For
        End If
      Next
      cd = gd.ParentContentDesign
    End While
    Return ret
  End Function

  ''' <summary>
  ''' The path of the content that holds the group; empty for the top group.
  ''' </summary>
  Public Function GroupPath(groupDesign As GroupDesign) As ArrayList
    If groupDesign.ParentContentDesign Is Nothing Then
      Return New ArrayList
    End If
    Return ContentPath(groupDesign.ParentContentDesign)
  End Function

  Public Function FindContent(reportDesign As ReportDesign, path As IList) As ContentDesign
    Dim gd = reportDesign.GroupDesign
    Dim cd As ContentDesign = Nothing
    For Each i In path
      cd = gd.ContentDesigns(CInt(i))
      gd = cd.GroupDesign
    Next
    Return cd
  End Function

  Public Function FindGroup(reportDesign As ReportDesign, path As IList) As GroupDesign
    If path.Count = 0 Then
      Return reportDesign.GroupDesign
    End If
    Return FindContent(reportDesign, path).GroupDesign
  End Function

  ''' <summary>
  ''' Builds the ReportDesign again from the same descriptor tree. The choice of alternative
  ''' contents is carried over by path.
  ''' </summary>
  Public Sub Rebuild(controller As Controller)
    Dim env = controller.Env
    Dim chosen As New List(Of KeyValuePair(Of ArrayList, ArrayList))
    If env.AlternativeContentMap IsNot Nothing Then
      For Each kv In env.AlternativeContentMap
        chosen.Add(New KeyValuePair(Of ArrayList, ArrayList)(GroupPath(kv.Key), ContentPath(kv.Value)))
      Next
    End If
    env.ReportDesign = New ReportDesign(env.ReportDesign.Desc, env.ReportSetting)
    Dim map As New Dictionary(Of GroupDesign, ContentDesign)
    For Each kv In chosen
      Try
        Dim gd = FindGroup(env.ReportDesign, kv.Key)
        Dim cd = FindContent(env.ReportDesign, kv.Value)
        If gd IsNot Nothing AndAlso cd IsNot Nothing AndAlso cd.ParentGroupDesign Is gd Then
          map(gd) = cd
        End If
      Catch ex As ArgumentOutOfRangeException
      Catch ex As NullReferenceException
      End Try
    Next
    env.AlternativeContentMap = map
    env.CreateAlternativeContentMap()
  End Sub

  ''' <summary>
  ''' Reselects a content after a change: the elements at the given indexes if any, else the
  ''' elements the designer had selected there when they are still in the content.
  ''' </summary>
  Public Sub SelectContentAfter(controller As Controller, cd As ContentDesign, indexes As IList, previous As List(Of Hashtable))
    If cd Is Nothing Then
      controller.SelectReport()
      Exit Sub
    End If
    Dim elements As ArrayList = cd.Desc("elements")
    Dim sel As New List(Of Hashtable)
    If elements IsNot Nothing Then
      If indexes IsNot Nothing Then
        For Each i In indexes
          If CInt(i) < elements.Count Then
            sel.Add(elements(CInt(i)))
          End If
        Next
      ElseIf previous IsNot Nothing Then
        For Each e In previous
          If elements.Contains(e) Then
            sel.Add(e)
          End If
        Next
      End If
    End If
    If sel.Count = 0 Then
      controller.SelectContent(cd, True)
    Else
      controller.SelectElements(cd, sel)
    End If
  End Sub

End Module
