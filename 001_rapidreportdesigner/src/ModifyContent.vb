Imports jp.co.teltarix.report
Imports jp.co.teltarix.report.component

''' <summary>
''' A change to one content's descriptor. SelectIndexes names the elements to select after commit
''' and revert (Nothing keeps the designer's selection where it still exists).
''' </summary>
Public Class ModifyContent
  Inherits ModifyBase

  ''' <summary>
  ''' Path is kept instead of the ContentDesign because Commit rebuilds ReportDesign, so the old
  ''' object would no longer be part of the live design.
  ''' </summary>
  Public Path As ArrayList
  Public SelectIndexes As IList = Nothing
  ''' <summary>
  ''' Holds the designer's selection taken just before a Commit or Revert. SelectContentAfter keeps
  ''' only the entries still in the content's element list.
  ''' </summary>
  Private _Previous As List(Of Hashtable) = Nothing

  Public Sub New(contentDesign As ContentDesign, modify As IInnerModify)
    Me.Path = ModifyUtil.ContentPath(contentDesign)
    Me.Inner = modify
  End Sub

  ''' <summary>
  ''' Takes a ready-made path, so no live ContentDesign is needed to build the step.
  ''' </summary>
  Friend Sub New(path As ArrayList, modify As IInnerModify)
    Me.Path = path
    Me.Inner = modify
  End Sub

  Public Sub New(contentDesign As ContentDesign, modify As IInnerModify, selectIndexes As IList)
    Me.New(contentDesign, modify)
    Me.SelectIndexes = selectIndexes
  End Sub

  Protected Overrides Function GetTargetDesc(reportDesign As ReportDesign) As Hashtable
    Return ModifyUtil.FindContent(reportDesign, Path).Desc
  End Function

  Public Overrides Sub Commit(controller As Controller)
    ' The selection is read before MyBase.Commit rebuilds the design. With no Designer it stays
    ' Nothing, and only SelectIndexes or the content itself can be selected.
    _Previous = If(controller.Designer IsNot Nothing, controller.Designer.SelectedElements, Nothing)
    MyBase.Commit(controller)
  End Sub

  Public Overrides Sub Revert(controller As Controller)
    _Previous = If(controller.Designer IsNot Nothing, controller.Designer.SelectedElements, Nothing)
    MyBase.Revert(controller)
  End Sub

  Protected Overrides Sub SelectTarget(controller As Controller, commit As Boolean)
    ' With SelectIndexes {0, 2} and two elements, only element 0 is selected. If none is valid,
    ' the whole content is selected.
    ModifyUtil.SelectContentAfter(controller, ModifyUtil.FindContent(controller.Env.ReportDesign, Path), SelectIndexes, _Previous)
  End Sub

  Protected Overrides Function TypeName() As String
    Return "content"
  End Function

  Protected Overrides Sub AddDesc(desc As Hashtable)
    desc("p") = Path
    If SelectIndexes IsNot Nothing Then
      ' Copied into a new ArrayList, so the descriptor holds a list whatever IList type was
      ' passed.
      desc("s") = New ArrayList(SelectIndexes)
    End If
  End Sub

End Class
