' Records the designer's edit history as a list of transactions, with Index pointing at the last
' applied one (-1 means none) and SavedIndex marking the saved state. A tour is a recorded history
' replayed by Redo: TourBuff keeps the full recording and TourHeadIndex counts how many of its
' steps are still intact at the head of Buff. ToDesc and FromDesc serialize the base description
' and the applied transactions for tour files.
Imports jp.co.teltarix.common
Imports jp.co.teltarix.tab

Public Class UndoBuffer
  Public Const TOUR_START_MESSAGE = "学習ツアーを開始します。" & vbCrLf &
                                    "「やり直し（Ctrl+Y）」を繰り返し実行することで、サンプル帳票を作成する手順を再生できます。" & vbCrLf &
                                    "途中で帳票に編集を加えることもできますが、その場合はツアーが中断されます。" & vbCrLf &
                                    vbCrLf &
                                    "「ツール」＞「プレビュー」を表示しながら実行すると、帳票の出力イメージを確認しながら進めることができます。" & vbCrLf &
                                    "プレビュー画面でデータを編集しても、ツアーが中断することはありません。"

  Public BaseDesc As Hashtable = Nothing
  Public Buff As List(Of IModifyTransaction)
  Public Index As Integer
  ''' <summary>
  ''' -1 means the base description is the saved state; -2 can never match Index.
  ''' </summary>
  Public SavedIndex As Integer

  Public TourBuff As List(Of IModifyTransaction) = Nothing
  ''' <summary>
  ''' -1 when no tour is set up.
  ''' </summary>
  Public TourHeadIndex As Integer

  Public Sub Clear(baseDesc As Hashtable, baseModified As Boolean)
    Me.BaseDesc = DirectCast(DesignerUtil.CloneDesc(baseDesc), Hashtable)
    Me.Buff = New List(Of IModifyTransaction)
    Me.TourBuff = Nothing
    Me.Index = -1
    If baseModified Then
      Me.SavedIndex = -2
    Else
      Me.SavedIndex = -1
    End If
    Me.TourHeadIndex = -1
  End Sub

  ''' <summary>
  ''' Pushing discards any redo tail. When the user edits during a tour, the new transaction marks
  ''' where the history diverged. Example: a 10-step tour at Index 3 truncates Buff to 4 entries,
  ''' adds the edit at 4, and sets TourHeadIndex to 4.
  ''' </summary>
  Public Sub Push(trans As IModifyTransaction)
    If Index < Buff.Count - 1 Then
      Buff.RemoveRange(Index + 1, Buff.Count - (Index + 1))
    End If
    Buff.Add(trans)
    Index = Buff.Count - 1
    If Index < TourHeadIndex Then
      TourHeadIndex = Index
    End If
  End Sub

  Public Function UndoEnabled() As Boolean
    Return Index >= 0
  End Function
  Public Function RedoEnabled() As Boolean
    Return Index < Buff.Count - 1
  End Function
  ''' <summary>
  ''' Disabled while SavedIndex is -2.
  ''' </summary>
  Public Function ReturnToSavePointEnabled() As Boolean
    Return SavedIndex >= -1 And Index <> SavedIndex
  End Function
  Public Function UndoAllEnabled() As Boolean
    Return Index > -1
  End Function
  Public Function RedoAllEnabled() As Boolean
    Return Index < Buff.Count - 1
  End Function
  Public Function SaveTourEnabled() As Boolean
    Return BaseDesc IsNot Nothing AndAlso Index >= 0
  End Function
  Public Function ReturnToTourEnabled() As Boolean
    ' True only after the user has diverged from the tour, since SetUpTour sets TourHeadIndex to
    ' the full count.
    Return TourBuff IsNot Nothing AndAlso TourHeadIndex < TourBuff.Count
  End Function
  Public Function OnTour() As Boolean
    ' With no tour TourHeadIndex is -1, so this is never true.
    Return Index < TourHeadIndex - 1
  End Function

  Public Function Undo() As IModifyTransaction
    Dim ret = Buff(Index)
    Index -= 1
    Return ret
  End Function
  Public Function Redo() As IModifyTransaction
    Dim ret = Buff(Index + 1)
    Index += 1
    Return ret
  End Function
  Public Sub SetSavePoint()
    SavedIndex = Index
  End Sub
  Public Function Modified() As Boolean
    ' While still inside the tour's intact prefix, replaying recorded steps does not count as a
    ' modification.
    If TourHeadIndex >= 0 And Index < TourHeadIndex Then
      Return False
    Else
      Return Not (SavedIndex = Index)
    End If
  End Function
  Public Function HasMessage() As Boolean
    If Index >= 0 Then
      Return Buff(Index).Message IsNot Nothing
    Else
      Return False
    End If
  End Function
  Public Sub ClearMessage()
    If Index >= 0 Then
      Buff(Index).Message = Nothing
    End If
  End Sub
  ''' <summary>
  ''' Returns the nearest message at or before Index. The setter stores "" for Nothing, which hides
  ''' earlier messages, whereas ClearMessage lets them show again.
  ''' </summary>
  Public Property Message As String
    Get
      For i = Index To 0 Step -1
        If Buff(i).Message IsNot Nothing Then
          Return Buff(i).Message
        End If
      Next
      If TourBuff IsNot Nothing Then
        Return TOUR_START_MESSAGE
      Else
        Return Nothing
      End If
    End Get
    Set(value As String)
      If value Is Nothing Then
        value = ""
      End If
      If Index >= 0 Then
        Buff(Index).Message = value
      End If
    End Set
  End Property

  Public Sub SetUpTour()
    TourBuff = New List(Of IModifyTransaction)
    TourBuff.AddRange(Buff)
    TourHeadIndex = Buff.Count
  End Sub
  ''' <summary>
  ''' Replaces everything from the divergence point with the tour's remaining recorded steps.
  ''' Callers must first move Index before TourHeadIndex, as Controller.ReturnToTour does.
  ''' </summary>
  Public Sub ReturnToTour()
    If TourHeadIndex < Buff.Count Then
      Buff.RemoveRange(TourHeadIndex, Buff.Count - TourHeadIndex)
    End If
    If TourHeadIndex < TourBuff.Count Then
      Buff.AddRange(TourBuff.GetRange(TourHeadIndex, TourBuff.Count - TourHeadIndex))
    End If
    TourHeadIndex = TourBuff.Count
  End Sub

  ''' <summary>
  ''' Only transactions up to Index are written, so the redo tail is lost, and empty messages are
  ''' omitted.
  ''' </summary>
  Public Function ToDesc() As Hashtable
    Dim ret = New Hashtable
    ret("lt") = True
    ret("bs") = BaseDesc
    Dim lines As New ArrayList
    For i = 0 To Index
      Dim trans = Buff(i)
      Dim desc = trans.ToDesc()
      If Not String.IsNullOrEmpty(trans.Message) Then
        desc("msg") = trans.Message
      End If
      lines.Add(desc)
    Next
    ret("md") = lines
    Return ret
  End Function

  ''' <summary>
  ''' Index starts at -1 with nothing applied, so the caller replays the steps via Redo.
  ''' </summary>
  Public Shared Function FromDesc(d As Hashtable) As UndoBuffer
    Dim ret = New UndoBuffer
    ret.BaseDesc = d("bs")
    ret.Buff = New List(Of IModifyTransaction)
    For Each desc As Hashtable In d("md")
      Dim trans = DescToModify.GetModifyTransaction(desc)
      trans.Message = desc("msg")
      ret.Buff.Add(trans)
    Next
    ret.Index = -1
    ret.SavedIndex = -1
    Return ret
  End Function

End Class
