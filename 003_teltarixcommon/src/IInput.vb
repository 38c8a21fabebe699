Imports System.ComponentModel
Imports teltarix.table
Imports teltarix.common.CommonUtil
Imports System.Data
Imports teltarix.common.Validation

#Region "入力コントロールへの要求仕様の定義"

''' <summary>
''' 入力系コントロールの定義
''' </summary>
Public Interface IInput
  Inherits IValue

#Region "イベントの定義群"

  ''' <summary>
  ''' allblockType バリデートの開始しての通知
  ''' </summary>
  ''' <param name="sender"></param>
  ''' <param name="e"></param>
  ''' <remarks></remarks>
  Event StartValidating(ByVal sender As Object, ByVal e As CStartValidateEventArgs, ByVal blocks As List(Of IDisposable))

  ''' <summary>
  ''' バリデートの準備を通知する
  ''' </summary>
  ''' <param name="sender"></param>
  ''' <param name="e"></param>
  ''' <remarks></remarks>
  Event PrepareValidating(ByVal sender As Object, ByVal e As CStartValidateEventArgs, ByVal blocks As List(Of IDisposable))

  ''' <summary>
  ''' スマートバリデートの開始を通知する
  ''' </summary>
  ''' <param name="sender"></param>
  ''' <param name="e"></param>
  ''' <remarks></remarks>
  Event SmartValidating(ByVal sender As Object, ByVal e As CancelEventArgs)

  ''' <summary>
  ''' スマートバリデートの完了を通知する
  ''' </summary>
  ''' <param name="sender"></param>
  ''' <remarks></remarks>
  Event SmartValidated(ByVal sender As Object)

  ''' <summary>
  ''' 実行されているDML作成オーバーライド
  ''' </summary>
  ''' <param name="sender"></param>
  ''' <param name="dml"></param>
  ''' <remarks></remarks>
  Event DMLCreating(ByVal sender As Object, ByVal dml As CDBTableDML)

  ''' <summary>
  ''' ControlValidation の前に PreparedValue からコントロールへのセットを終えた後に発生します<br/>
  ''' 可能であれば DataRowLoaded の置換として利用できるものです
  ''' </summary>
  ''' <param name="sender"></param>
  ''' <param name="row"></param>
  ''' <remarks></remarks>
  Event DataRowLoading(ByVal sender As Object, ByVal row As DataRow, ByRef cancel As Boolean)

  ''' <summary>
  ''' データ行のロードを通知する
  ''' </summary>
  ''' <param name="sender"></param>
  ''' <param name="row"></param>
  ''' <remarks></remarks>
  Event DataRowLoaded(ByVal sender As Object, ByVal row As DataRow)

  ''' <summary>
  ''' 検索ハンドラの挙動を設定する
  ''' </summary>
  ''' <param name="sender"></param>
  ''' <param name="handler"></param>
  ''' <remarks></remarks>
  Event SetUpSearchHandler(ByVal sender As Object, ByRef handler As CSearchHandlerBase)

  ''' <summary>
  ''' 検索開始を通知するイベント
  ''' </summary>
  ''' <param name="sender"></param>
  ''' <param name="e"></param>
  ''' <remarks></remarks>
  Event StartSearch(ByVal sender As Object, ByVal e As CStartSearchEventArgs, ByVal blocks As List(Of IDisposable))

  '''検索要求発生を通知する
  Event Search(ByVal sender As Object)

  ''' <summary>
  ''' ラップしている場合の Search 通知
  ''' </summary>
  ''' <param name="sender"></param>
  ''' <remarks></remarks>
  Event WrapperSearch(ByVal sender As Object)

  ''' <summary>
  ''' バリデートハンドラの挙動を設定する
  ''' </summary>
  ''' <param name="sender"></param>
  ''' <param name="handler"></param>
  ''' <remarks></remarks>
  Event SetUpValidateHandler(ByVal sender As Object, ByRef handler As CValidateHandler)

  ''' <summary>
  ''' キーハンドラの挙動を設定する
  ''' </summary>
  ''' <param name="sender"></param>
  ''' <param name="handler"></param>
  ''' <remarks></remarks>
  Event SetUpKeyHandler(ByVal sender As Object, ByRef handler As CKeyHandler)

  ''' <summary>
  ''' ラッパーのバリデート通知
  ''' </summary>
  ''' <remarks></remarks>
  Event WrapperValidating As WrapperValidatingEventHandler
  Delegate Sub WrapperValidatingEventHandler(ByVal sender As Object, ByVal e As CancelEventArgs, ByVal throwException As Boolean)
#End Region

#Region "必要とする処理群"

  '''SmartValidateの結果を戻す
  ''' <param name="throwException">バリデータ例外送出の有無</param>
  Function RaiseValidate(Optional ByVal throwException As Boolean = False, Optional ByVal startArgs As CStartValidateEventArgs = Nothing) As Boolean

  ''' <summary>
  ''' 検索を発生させます
  ''' </summary>
  ''' <param name="startArgs">検索開始イベント通知の結果を調査するオブジェクト</param>
  ''' <remarks></remarks>
  Sub RaiseSearch(Optional ByVal startArgs As CStartSearchEventArgs = Nothing)

  ''' <summary>
  ''' フォーカス
  ''' </summary>
  ''' <remarks></remarks>
  Sub [Select]()

  ''' <summary>
  ''' トリガーとなるコントロールを追加する
  ''' </summary>
  ''' <param name="trigger"></param>
  ''' <remarks></remarks>
  Sub AddTrigger(ByVal trigger As IInput)

  ''' <summary>
  ''' ロードデータ削除予定通知
  ''' </summary>
  ''' <remarks></remarks>
  Sub Obsolete()
  Sub ExteriorClicked()

  '''自身が保持するスキーマオブジェクト
  Property Schema() As CInputSchema

#Region "準必須処理"

  ''' <summary>
  ''' キーハンドラを返す
  ''' 機能を持たない場合 NULL を返す
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Function KeyHandler() As CKeyHandler

  ''' <summary>
  ''' バリデートハンドラを返す
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Function ValidateHandler() As CValidateHandler

  ''' <summary>
  ''' 検索ハンドラを返す
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Function SearchHandler() As CSearchHandlerBase

  '''表示上のキャプションテキスト
  Function Caption() As String

#End Region

#End Region

#Region "利用可能プロパティ群 (std)"

  '''ユーザー編集による変更があった場合、バリデートハンドラ等へ要求する
  Property IsChanged() As Boolean
  ''' <summary>
  ''' ユーザー編集による変更
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Property IsEdited() As Boolean

  ''' <summary>
  ''' 編集を行わせたくない場合、または処理的に真を返す場合
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Property Locked() As Boolean

  ''' <summary>
  ''' 排他制御インスタンス
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Property Exclude() As IExclude

  ''' <summary>
  ''' 取得した行を保持する。 <br />
  ''' LastLoadedRow プロパティの Setter は SetUpValidateHandler イベントを発生させます。<br />
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Property LastLoadedRow() As DataRow

  ''' <summary>
  ''' 編集不能にロックする
  ''' </summary>
  ''' <remarks></remarks>
  Function LockBlock() As CLockBlock

#End Region

#Region "利用可能プロパティ群 (advance)"

  ''' <summary>
  ''' 自分に何らかのトリガーを持つ場合、真
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Function HasTrigger() As Boolean

#End Region

#Region "利用可能プロパティ群 (framework)"

  ''' <summary>
  ''' 包含するフォームを取得する
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Function Form() As UForm

#End Region

#Region "便利処理"

  ''' <summary>
  ''' キーの値一覧を返す
  ''' </summary>
  ''' <returns>key がフィールド名value がカラムバリューの Dictionary</returns>
  ''' <remarks></remarks>
  Function Keys() As Dictionary(Of String, IValue)

  ''' <summary>
  ''' 表示用キーの値一覧を返す
  ''' </summary>
  ''' <returns>key がフィールド名value がカラムバリューの Dictionary</returns>
  ''' <remarks></remarks>
  Function PresentationKeys() As Dictionary(Of String, IValue)

#End Region

#Region "準必須処理"

  '''オーバーライドインターフェースとしてのDMLCreatingを発生させる
  Sub RaiseDMLCreating(ByVal dml As CDBTableDML)

  ''' <summary>
  ''' データ行のロードを通知する
  ''' </summary>
  ''' <param name="row">ロードされるデータ行</param>
  ''' <param name="cancel">ロードをキャンセルする場合 True</param>
  ''' <remarks></remarks>
  Sub RaiseDataRowLoading(ByVal row As DataRow, ByRef cancel As Boolean)

  '''データ行ロードを通知するイベント
  Sub RaiseDataRowLoaded(ByVal row As DataRow)

#End Region

  ''' <summary>
  ''' ValidatingEventArgs を拡張する
  ''' </summary>
  ''' <remarks></remarks>
  Class CStartValidateEventArgs
    ''' <summary>
    ''' Instances are passed to StartValidating and PrepareValidating together with a list of
    ''' IDisposable blocks. Cancel defaults to False, so validation goes ahead unless a caller or
    ''' handler sets it. The stage flags below always start False and are separate fields, so one
    ''' stage can be skipped without cancelling the whole validation.
    ''' </summary>
    Public Sub New(Optional ByVal cancel As Boolean = False)
      Me.Cancel = cancel
    End Sub

    ''' <summary>
    ''' バリデート処理をキャンセルできるオプション
    ''' </summary>
    ''' <remarks></remarks>
    Public Cancel As Boolean

    ''' <summary>
    ''' 個別コントロールへのバリデートをキャンセルする場合に真にする
    ''' </summary>
    ''' <remarks></remarks>
    Public ControlValidateCancel As Boolean = False

    ''' <summary>
    ''' バリデートハンドラーによる判定結果
    ''' </summary>
    ''' <remarks></remarks>
    Public ValidateHandlerCancel As Boolean = False

    ''' <summary>
    ''' キーハンドラーによる判定結果
    ''' </summary>
    ''' <remarks></remarks>
    Public KeyHandlerCancel As Boolean = False

    ''' <summary>
    ''' スマートバリデートを行う場合に真
    ''' </summary>
    ''' <remarks></remarks>
    Public SmartValidateCancel As Boolean = False

    ''' <summary>
    ''' Follows the same pattern as the other stage flags and starts False.
    ''' </summary>
    Public WrapperValidateCancel As Boolean = False
  End Class

  ''' <summary>
  ''' There is no constructor, so every flag starts False. Search goes ahead unless a StartSearch
  ''' handler sets Cancel or a stage flag.
  ''' </summary>
  Class CStartSearchEventArgs
    ''' <summary>
    ''' 検索をキャンセルする場合に真にする
    ''' </summary>
    Public Cancel As Boolean = False

    ''' <summary>
    ''' 検索ハンドラでキャンセルされている場合
    ''' </summary>
    ''' <remarks></remarks>
    Public SearchHandlerCancel As Boolean = False

    ''' <summary>
    ''' 検索が行われた場合
    ''' </summary>
    ''' <remarks></remarks>
    Public SearchCancel As Boolean = False

    ''' <summary>
    ''' ラッパーに通知した場合
    ''' </summary>
    ''' <remarks></remarks>
    Public WrapperSearchCancel As Boolean = False
  End Class
End Interface

#End Region
