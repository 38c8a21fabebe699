Imports jp.co.teltarix.report

''' <summary>
''' A change to the report's own descriptor (caption, paper, font, comment...).
''' </summary>
Public Class ModifyReport
  Inherits ModifyBase

  Public Sub New(modify As IInnerModify)
    Me.Inner = modify
  End Sub

  Protected Overrides Function GetTargetDesc(reportDesign As ReportDesign) As Hashtable
    Return reportDesign.Desc
  End Function

  Protected Overrides Sub SelectTarget(controller As Controller, commit As Boolean)
    controller.SelectReport()
  End Sub

  Protected Overrides Function TypeName() As String
    Return "report"
  End Function

End Class
