Imports jp.co.teltarix.report

''' <summary>
''' Replaces the whole report descriptor (e.g. after a unit conversion); the one it replaced is
''' loaded back on Revert.
''' </summary>
Public Class ModifyEntire
  Inherits ModifyBase

  Public Desc As Hashtable

  Public Sub New(desc As Hashtable)
    Me.Desc = desc
  End Sub

  Protected Overrides Function GetTargetDesc(reportDesign As ReportDesign) As Hashtable
    Return reportDesign.Desc
  End Function

  Public Overrides Sub Commit(controller As Controller)
    Baggage("old") = controller.Env.ReportDesign.Desc
    controller.Env.Load(Desc)
  End Sub

  Public Overrides Sub Revert(controller As Controller)
    controller.Env.Load(Baggage("old"))
  End Sub

  Protected Overrides Sub SelectTarget(controller As Controller, commit As Boolean)
    controller.SelectReport()
  End Sub

  Protected Overrides Function TypeName() As String
    Return "entire"
  End Function

  Protected Overrides Sub AddDesc(desc As Hashtable)
    desc("d") = Me.Desc
  End Sub

End Class
