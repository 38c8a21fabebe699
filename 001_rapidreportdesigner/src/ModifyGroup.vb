Imports jp.co.teltarix.report
Imports jp.co.teltarix.report.component

''' <summary>
''' A change to one group's descriptor; the group is found through the path of the content that
''' holds it (empty for the top group).
''' </summary>
Public Class ModifyGroup
  Inherits ModifyBase

  Public Path As ArrayList

  Public Sub New(groupDesign As GroupDesign, modify As IInnerModify)
    Me.Path = ModifyUtil.GroupPath(groupDesign)
    Me.Inner = modify
  End Sub

  Friend Sub New(path As ArrayList, modify As IInnerModify)
    Me.Path = path
    Me.Inner = modify
  End Sub

  Protected Overrides Function GetTargetDesc(reportDesign As ReportDesign) As Hashtable
    Return ModifyUtil.FindGroup(reportDesign, Path).Desc
  End Function

  Protected Overrides Sub SelectTarget(controller As Controller, commit As Boolean)
    controller.SelectGroup(ModifyUtil.FindGroup(controller.Env.ReportDesign, Path))
  End Sub

  Protected Overrides Function TypeName() As String
    Return "group"
  End Function

  Protected Overrides Sub AddDesc(desc As Hashtable)
    desc("p") = Path
  End Sub

End Class
