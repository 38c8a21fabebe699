Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Data

''' <summary>
''' 入力系コントロールの内部で利用可能なコントロールの定義
''' </summary>
Public Interface IInnerControl

  ''' <summary>
  ''' 内包する入力要素をすべてロードする
  ''' コントロールプロバイダがテーブルプロバイダの場合、この処理は実行されない
  ''' </summary>
  ''' <param name="provider"></param>
  ''' <param name="selectTable"></param>
  ''' <remarks></remarks>
  Sub Load(ByVal provider As IInputProvider, ByVal selectTable As DataTable)

  ''' <summary>
  ''' コントロールが内包するコントロールに対する個別バリデート
  ''' </summary>
  ''' <param name="input"></param>
  ''' <param name="causeError"></param>
  ''' <remarks></remarks>
  Sub ControlValidation(ByVal input As IInput, ByVal causeError As Boolean)

  ''' <summary>
  ''' フィールドごとのスタイル情報より自身へスタイルを設定する
  ''' </summary>
  ''' <param name="entry"></param>
  ''' <remarks></remarks>
  Sub ApplyStyle(ByVal entry As Hashtable)

  ''' <summary>
  ''' 自身のコントロールに自身が包含する入力系コントロールを含む場合、
  ''' 自身のコントロールに含まれる表示コントロール以外の部分がクリックされた場合の振る舞いを定義する
  ''' </summary>
  ''' <remarks></remarks>
  Sub ExteriorClicked()

  ''' <summary>
  ''' Windows コントロールを返す
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Function Control() As Control
  ''' <summary>
  ''' Inner コントロールがフォーカス可能かに応答する
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Function Focusable() As Boolean

  ''' <summary>
  ''' Value is untyped, so implementers and callers must agree on the stored type.
  ''' </summary>
  Property Value() As Object

  ''' <summary>
  ''' Every event passes sender, so one handler can serve several inner controls.
  ''' </summary>
  Event ValueChanged(ByVal sender As Object)
  ''' <summary>
  ''' A handler can set e.Cancel to True to reject the value, following the standard
  ''' CancelEventArgs contract.
  ''' </summary>
  Event Validating(ByVal sender As Object, ByVal e As CancelEventArgs)
  ''' <summary>
  ''' Handlers return the answer through the ByRef value parameter.
  ''' </summary>
  Event IsInputKey(ByVal sender As Object, ByVal key As Keys, ByRef value As Boolean)
  ''' <summary>
  ''' Handlers set the ByRef handled parameter to True when they consume the key.
  ''' </summary>
  Event ProcessDialogKey(ByVal sender As Object, ByVal key As Keys, ByRef handled As Boolean)
  Event Fill(ByVal sender As Object)
End Interface
