' Validate handler that looks up the sender's value with UPostal.GetAddress and writes the found
' address into registered address fields. The nested Factory makes one handler per input.
Imports teltarix.table
Imports System.ComponentModel

Public Class CPostalHandler
    Inherits CValidateHandler

    Public Sub New(owner As IInput)
        MyBase.New(owner)
    End Sub

    Public Overrides Sub Validating(sender As IInput, ByRef e As System.ComponentModel.CancelEventArgs)
        ' エラーを無視し、郵便番号関連処理を終了する
        Try
            ' Any failure is swallowed, including a sender value that cannot be cast to String,
            ' and e is never canceled, so a bad code never blocks leaving the input.
            Dim address As UPostal.CAddress = UPostal.GetAddress(CType(sender.Value(Nothing), String))
            If address IsNot Nothing Then
                ' Only fields registered under the MPostal address keys are written. The three
                ' parts are joined with no separator; e.g. parts "A", "B", "C" give "ABC".
                If Me.Fields.ContainsKey(Postal.MPostal.ADDRESS_KANJI) Then
                    Me.Fields(Postal.MPostal.ADDRESS_KANJI).Value(Nothing) = address.Kanji1 + address.Kanji2 + address.Kanji3
                End If
                If Me.Fields.ContainsKey(Postal.MPostal.ADDRESS_KANA) Then
                    Me.Fields(Postal.MPostal.ADDRESS_KANA).Value(Nothing) = address.Kana1 + address.Kana2 + address.Kana3
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub


    Public Class Factory
        Implements IValidateHandlerFactory
        Public Sub New()
        End Sub
        Public Function GetHandler(ByVal owner As IInput) As CValidateHandler Implements IValidateHandlerFactory.GetHandler
            Return New CPostalHandler(owner)
        End Function
    End Class
End Class
