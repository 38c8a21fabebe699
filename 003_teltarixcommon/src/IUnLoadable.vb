''' <summary>
''' UnLoad 処理の定義
''' </summary>
Public Interface IUnLoadable

  ''' <summary>
  ''' Called with no arguments, so an implementer must keep whatever it needs to release.
  ''' </summary>
  Sub UnLoad()
End Interface
