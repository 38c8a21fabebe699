''' <summary>
''' Reads back a step written by ModifyBase.ToDesc (UndoBuffer.ToDesc / FromDesc).
''' </summary>
Public Class DescToModify

  Public Shared Function GetModifyTransaction(desc As Hashtable) As IModifyTransaction
    ' "t" selects the change kind. "p" is copied as the path and "m" as the modification, and "s"
    ' holds selection indexes for content changes only. "entire" carries the whole description in
    ' "d", and any other kind throws.
    Select Case CStr(desc("t"))
      Case "content"
        Dim m As New ModifyContent(New ArrayList(DirectCast(desc("p"), IList)), Modify.FromDesc(desc("m")))
        If desc.ContainsKey("s") AndAlso desc("s") IsNot Nothing Then
          m.SelectIndexes = New ArrayList(DirectCast(desc("s"), IList))
        End If
        Return m
      Case "group"
        Return New ModifyGroup(New ArrayList(DirectCast(desc("p"), IList)), Modify.FromDesc(desc("m")))
      Case "report"
        Return New ModifyReport(Modify.FromDesc(desc("m")))
      Case "entire"
        Return New ModifyEntire(desc("d"))
      Case Else
        Throw New ArgumentException("不明な変更です: " & CStr(desc("t")))
    End Select
  End Function

End Class
