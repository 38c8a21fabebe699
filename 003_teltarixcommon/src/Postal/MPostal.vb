' Shared string constants that name the kanji and kana address keys.
Namespace Postal

  Public Module MPostal

    Public Const ADDRESS_KANJI As String = "ADDR_KANJI"
    Public Const ADDRESS_KANA As String = "ADDR_KANA"
  End Module

End Namespace
