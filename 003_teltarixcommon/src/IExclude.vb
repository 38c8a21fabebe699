Imports System.Data

''' <summary>
''' 排他制御を行うための I/F
''' </summary>
''' <remarks></remarks>
Public Interface IExclude

  ''' <summary>
  ''' 原因コントロールへの参照
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Property CauseInput() As IInput

  ''' <summary>
  ''' 排他判定のため参照するコントロールを登録する
  ''' </summary>
  ''' <param name="keyInput">キーとなる参照コントロール</param>
  ''' <param name="serialNumber">シリアルナンバーコントロール値</param>
  ''' <remarks></remarks>
  Sub Add(ByVal keyInput As IInput, ByVal serialNumber As Decimal)

  ''' <summary>
  ''' 排他判定のため参照するコントロールを登録する <br />
  ''' 自身の管理しているシリアルナンバーを元にした判定を行う
  ''' </summary>
  ''' <param name="keyInput"></param>
  ''' <remarks></remarks>
  Sub Add(ByVal keyInput As IInput)

  ''' <summary>
  ''' 排他情報管理テーブルに排他制御のための参照カラムをセットする
  ''' </summary>
  ''' <param name="dml"></param>
  ''' <remarks></remarks>
  Sub Add(ByVal dml As CDBTableDML)

  ''' <summary>
  ''' シリアルナンバーを更新する
  ''' </summary>
  ''' <param name="trans">トランザクション</param>
  ''' <remarks></remarks>
  Sub UpdateSerial(ByVal trans As CTransaction)

  ''' <summary>
  ''' A-L0421-0000 ビジネスロジックでの排他判定を前提とする、<br />
  ''' 排他情報管理テーブルへの書き込み時にのみ使用する <br />
  ''' トランザクション分離レベル上書き仕様の分離レベルを返す
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Function IsolationLevel() As Data.IsolationLevel

  ''' <summary>
  ''' シリアルナンバーのバリデートを行う
  ''' </summary>
  ''' <param name="trans">トランザクション</param>
  ''' <remarks></remarks>
  Sub ValidateSerialNumber(ByVal trans As CTransaction)

  ''' <summary>
  ''' シリアルナンバーの不整合情報を受ける
  ''' </summary>
  ''' <param name="ex"></param>
  ''' <remarks></remarks>
  Sub DealExecuteException(ByVal ex As Exception)
End Interface
