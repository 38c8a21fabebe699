Imports jp.co.teltarix.report

''' <summary>
''' One key of one descriptor set to a new value (Nothing removes the key). The value it replaced
''' is kept in the baggage, so Revert puts it back.
''' </summary>
Public Class Modify
  Implements IInnerModify

  ''' <summary>
  ''' The descriptor key this change sets or removes.
  ''' </summary>
  Public Key As String
  Public Value As Object

  Public Sub New(key As String, value As Object)
    Me.Key = key
    Me.Value = value
  End Sub

  ''' <summary>
  ''' "has" is needed because the Hashtable indexer returns Nothing for a missing key, so "old"
  ''' alone cannot tell a missing key from a key stored with Nothing. Revert must receive the same
  ''' baggage table.
  ''' </summary>
  Public Sub Commit(reportDesign As ReportDesign, desc As Hashtable, baggage As Hashtable) Implements IInnerModify.Commit
    baggage("has") = desc.ContainsKey(Key)
    baggage("old") = desc(Key)
    If Value Is Nothing Then
      desc.Remove(Key)
    Else
      desc(Key) = Value
    End If
  End Sub

  Public Sub Revert(reportDesign As ReportDesign, desc As Hashtable, baggage As Hashtable) Implements IInnerModify.Revert
    ' Restores the old value, or removes the key again if it did not exist before Commit.
    If baggage("has") Then
      desc(Key) = baggage("old")
    Else
      desc.Remove(Key)
    End If
  End Sub

  ''' <summary>
  ''' The property, after-commit and after-revert hooks are empty; this change touches only the
  ''' descriptor Hashtable.
  ''' </summary>
  Public Sub CommitProperty(table As UPropertyTable, baggage As Hashtable) Implements IInnerModify.CommitProperty
  End Sub

  Public Sub RevertProperty(table As UPropertyTable, baggage As Hashtable) Implements IInnerModify.RevertProperty
  End Sub

  Public Sub AfterCommit(controller As Controller) Implements IInnerModify.AfterCommit
  End Sub

  Public Sub AfterRevert(controller As Controller) Implements IInnerModify.AfterRevert
  End Sub

  ''' <summary>
  ''' Stores only the key and the new value under "k" and "v"; FromDesc reads them back. A Nothing
  ''' value round-trips and still removes the key.
  ''' </summary>
  Public Function ToDesc() As Hashtable Implements IInnerModify.ToDesc
    Dim ret As New Hashtable
    ret("k") = Key
    ret("v") = Value
    Return ret
  End Function

  Public Shared Function FromDesc(desc As Hashtable) As Modify
    Return New Modify(desc("k"), desc("v"))
  End Function

End Class
