#Region "Imports"

Imports System.Windows.Forms
Imports teltarix.table
Imports teltarix.common.CommonMessage

#End Region

Namespace Validation

  ''' <summary>
  ''' 入力チェックを定義しておくモジュール
  ''' </summary>
  Public Module MValidate

    ''' <summary>
    ''' 必須項目検証
    ''' </summary>
    ''' <param name="input">検証対象コントロール</param>
    Public Sub Required(ByVal input As IInput)
      ' Uses the shared required-field message; pass a message ID to the other overload to report
      ' a different one.
      Required(input, ERR_REQUIRED)
    End Sub

    ''' <summary>
    ''' 必須項目検証
    ''' </summary>
    ''' <param name="input">検証対象コントロール</param>
    ''' <param name="messageId">メッセージID</param>
    Public Sub Required(ByVal input As IInput, ByVal messageId As Object)
      ' A failed check throws rather than returning a value. An input that holds a value passes
      ' silently.
      If input.IsNull Then
        ' The caption goes through LS so the message names the field as the user sees it.
        Throw CValidateException.Get(messageId, input, LS(input.Caption))
      End If
    End Sub

    ''' <summary>
    ''' 値重複項目検証
    ''' </summary>
    ''' <param name="list">検証対象項目リスト</param>
    Public Sub Unique(ByVal list As List(Of IInput))
      ' Uses the shared duplicated-value message.
      Unique(list, MCommonMessage.ERR_DUPLICATED)
    End Sub

    ''' <summary>
    ''' 値重複項目検証
    ''' </summary>
    ''' <param name="list">検証対象項目リスト</param>
    ''' <param name="messageId">メッセージID</param>
    Public Sub Unique(ByVal list As List(Of IInput), ByVal messageId As Object)
      Dim dups As IList(Of IInput) = DuplicatedList(list)
      ' An empty duplicate list means every value is distinct, and the method returns without
      ' throwing.
      If dups.Count <> 0 Then
        Throw CValidateException.Get(messageId, dups(1), LS(dups(1).Caption))
      End If
    End Sub

    ''' <summary>
    ''' 複数項目の値重複検証
    ''' </summary>
    ''' <param name="list">検証対象複数項目リストのリスト</param>
    ''' <param name="focusIndex">フォーカス項目</param>
    Public Sub UniqueMultiField(ByVal list As List(Of List(Of IInput)), Optional ByVal focusIndex As Integer = 0)
      ' focusIndex 0 sends the error focus to the first input of the reported group.
      UniqueMultiField(list, MCommonMessage.ERR_DUPLICATED, focusIndex)
    End Sub

    ''' <summary>
    ''' 複数項目の値重複検証
    ''' </summary>
    ''' <param name="list">検証対象複数項目リストのリスト</param>
    ''' <param name="messageId">メッセージID</param>
    ''' <param name="focusIndex">フォーカス項目</param>
    Public Sub UniqueMultiField(ByVal list As List(Of List(Of IInput)), ByVal messageId As Object, ByVal focusIndex As Integer)
      Dim dups As List(Of List(Of IInput)) = DuplicatedListMultiField(list)
      If dups.Count <> 0 Then
        ' Starts as Nothing so the first caption is appended without a separator. For example,
        ' captions "Code" and "Branch" give "Code, Branch".
        Dim caption As String = Nothing  '表示用項目名称文字列

        For Each input As IInput In dups(1)
          If Not String.IsNullOrEmpty(caption) Then caption &= ", "
          caption &= input.Caption()
        Next

        ' focusIndex picks which input of the reported group takes the error. It must be below
        ' that group's count, or indexing fails before the validation exception is built.
        Throw CValidateException.Get(messageId, dups(1)(focusIndex), LS(caption))
      End If

    End Sub

    ''' <summary>
    ''' レコード存在検証
    ''' </summary>
    ''' <param name="input">検証対象コントロール</param>
    Public Sub RecordMustExist(ByVal input As IInput)
      RecordMustExist(input, MCommonMessage.ERR_NOT_EXIST)
    End Sub

    ''' <summary>
    ''' レコード存在検証
    ''' </summary>
    ''' <param name="input">検証対象コントロール</param>
    ''' <param name="messageId">メッセージID</param>
    Public Sub RecordMustExist(ByVal input As IInput, ByVal messageId As Object)
      ' KeyHandler is used without a Nothing check. IInput allows Nothing when the input has no
      ' key function, so only pass inputs that have a key handler.
      If Not input.KeyHandler.IsExist() Then
        Throw CValidateException.Get(messageId, input, LS(input.Caption))
      End If
    End Sub

    ''' <summary>
    ''' レコード存在検証
    ''' </summary>
    ''' <param name="input">検証対象コントロール</param>
    Public Sub RecordMustNotExist(ByVal input As IInput)
      ' Uses the shared already-exists message.
      RecordMustNotExist(input, MCommonMessage.ERR_ALREADY_EXIST)
    End Sub

    ''' <summary>
    ''' レコード存在検証
    ''' </summary>
    ''' <param name="input">検証対象コントロール</param>
    ''' <param name="messageId">メッセージID</param>
    Public Sub RecordMustNotExist(ByVal input As IInput, ByVal messageId As Object)
      ' This is the inverse of RecordMustExist: it throws when the key already matches a record.
      If input.KeyHandler.IsExist() Then
        Throw CValidateException.Get(messageId, input, LS(input.Caption))
      End If
    End Sub

    ''' <summary>
    ''' SmartValidate
    ''' </summary>
    ''' <param name="input"></param>
    ''' <remarks></remarks>
    Public Sub RaiseValidate(ByVal input As IInput)
      ' Passing True makes a failed smart validation throw. IInput.RaiseValidate defaults to False
      ' and would only return False.
      input.RaiseValidate(True)
    End Sub

    ''' <summary>
    ''' 排他制御時の排他チェックを行う
    ''' </summary>
    ''' <param name="exclude">排他制御インスタンス</param>
    ''' <remarks></remarks>
    Public Sub Exclude(ByVal exclude As IExclude)

      '排他制御を行っていない場合、終了
      If exclude Is Nothing Then Exit Sub

      ' Nothing is passed as the transaction, so the serial number is checked outside any caller
      ' transaction.
      exclude.ValidateSerialNumber(Nothing)
    End Sub

    ''' <summary>
    ''' 参照データ存在チェック
    ''' </summary>
    ''' <param name="input">自身のコントロール</param>
    ''' <param name="dbSchema">データベース定義</param>
    ''' <param name="referredTarget">判定対象インターフェース(在れば)</param>
    ''' <remarks>
    ''' 自身が参照しているデータを先に削除する必要を考慮するケース向けの検証処理
    ''' DB自体では RESTRICT していていても、テーブル設計上で ON DELETE CASCADE している場合には以下の特性が利用できる
    ''' </remarks>
    Public Sub IsNotReferred(ByVal input As IInput, ByVal dbSchema As CDBSchema, Optional ByVal referredTarget As IReferrdTarget = Nothing)
      ' Uses the shared referred-record message.
      IsNotReferred(input, dbSchema, ERR_REFERRED, referredTarget)
    End Sub

    ''' <summary>
    ''' 参照データ存在チェック
    ''' </summary>
    ''' <param name="input">自身のコントロール</param>
    ''' <param name="dbSchema">データベース定義</param>
    ''' <param name="messageId">エラーメッセージ識別子</param>
    ''' <param name="referredTarget">判定対象インターフェース(在れば)</param>
    ''' <remarks>
    ''' 自身が参照しているデータを先に削除する必要を考慮するケース向けの検証処理
    ''' DB自体では RESTRICT していていても、テーブル設計上で ON DELETE CASCADE している場合には以下の特性が利用できる
    ''' </remarks>
    Public Sub IsNotReferred(ByVal input As IInput, ByVal dbSchema As CDBSchema, ByVal messageId As Object, Optional ByVal referredTarget As IReferrdTarget = Nothing)
      ' An empty key cannot be referred to, so no query is issued and the check passes.
      If input.IsNull Then Exit Sub
      ' Every table in the schema is scanned. Each matching column costs one SELECT, so the cost
      ' grows with the number of referring columns.
      For Each referringTable As CDBTableSchema In dbSchema.Values
        '自初見テーブルスキーマは自動以外に参照されているだけなので自身の存在を気にする必要はない
        If input.Schema.TableSchema Is referringTable Then Continue For

        ' Only columns whose relation names this input's table, by table-name string, and this
        ' input's field count as references. Columns with Belong set are skipped.
        For Each fieldName As String In referringTable.FieldNames
          Dim referringSchema As CInputSchema = referringTable.Schemas(fieldName)
          If referringSchema.Relation.TableSchema.TableName.Equals(input.Schema.TableSchema.TableName) _
                  AndAlso referringSchema.Relation.FieldName.Equals(input.Schema.FieldName) AndAlso Not referringSchema.Belong Then
            '被参照判定インターフェースが未指定、または被参照カラムについて削除すべきカラムであることが判断できた場合に判断を行う
            If referredTarget Is Nothing OrElse referredTarget.IsTarget(input, referringSchema) Then
              '自身を参照しているカラムがテーブルスキーマのみの定義の場合、そもそもレコードが存在していない可能性が高い、まず DML の作成を試みる
              '（実際にSELECT SQLを実行して大量のレコードを連続して移送するような必要はないので）
              Dim dml As CDBTableDML = referringTable._DML(True)
              '自身がキーであるカラムで検索する
              dml.Keys(fieldName) = input
              ' The Using blocks dispose the SQL and the reader even when the exception below is
              ' thrown.
              Using sql As CSQL = dml.SelectSQL()
                Using reader As IDataReader = sql.GetReader()
                  '常に１件読み込む事を試みて、読み込めたのなら外部キー制約条件に違反している状態
                  If reader.Read() Then
                    ' The referring table's caption is passed with the input caption, so the
                    ' message can name the table that still refers to the record.
                    Throw CValidateException.Get(messageId, input, LS(input.caption, referringTable.Caption))
                  End If
                End Using
              End Using
            End If
          End If
        Next
      Next
    End Sub

    ''' <summary>
    ''' IsNotReferred で判定追加的なインターフェース
    ''' </summary>
    ''' <remarks></remarks>
    Public Interface IReferrdTarget
      ''' <summary>
      ''' 判定対象のコントロールまたはスキーマの場合真
      ''' </summary>
      ''' <param name="input">検査対象の主キーを保持している入力コントロール</param>
      ''' <param name="targetSchema">検査対象のスキーマ情報(カラム)</param>
      ''' <returns>IsNotReferred の値に対する</returns>
      ''' <remarks></remarks>
      Function IsTarget(ByVal input As IInput, ByVal targetSchema As CInputSchema) As Boolean
    End Interface

  End Module

End Namespace
