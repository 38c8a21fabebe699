' Describes one input item: its field, value type, length and range limits, display, combo and
' drop-down behavior, and handler factories. Many defaults are read from FrameworkSettings
' whenever an instance is created. The chained setters each return Me, and most of them write to
' the schema held in Relation, which starts as the instance itself; once Relation points
' elsewhere, those setters configure that other schema. IsValid and Regularize check and normalize
' values by Relation's settings, and DML builds from Relation's table and condition. Clone copies
' the Relation chain so that a copy can be reconfigured apart from its source.
Imports System.Windows.Forms

''' <summary>
'''入力項目定義クラス
''' </summary>
''' <remarks>
'''<p>入力項目の基本的な属性、入力規則、表示制御を定義したもの</p>
'''<p>１つの<see cref="CInputSchema">入力項目定義クラス</see>に対して複数の<see cref="CInput">入力項目管理クラス</see>を作る</p>
''' </remarks>
Public Class CInputSchema
    Implements ICloneable

#Region "プロパティの定義"

    ''' <summary>当項目の所属するテーブル定義</summary>
    ''' <remarks>入力項目が属するテーブル定義を格納する。</remarks>
    Public TableSchema As CDBTableSchema

    ''' <summary>フィールド名</summary>
    ''' <remarks>DBテーブルのフィールド名と一致する必要がある。</remarks>
    Public FieldName As String = Nothing

    ''' <summary>検索時のキー</summary>
    Public Key As String = Nothing

    ''' <summary>画面などに表示するときのフィールド名のタイトル</summary>
    Public Caption As String = Nothing

    ''' <summary>入出力の型</summary>
    Public ValueType As MEnum.EValueType = EValueType.DUMMY

    ''' <summary>コントロールの型</summary>
    Public ControlType As MEnum.EControlType = EControlType.DEFAULT

    ''' <summary>自動発番設定</summary>
    ''' <remarks>自動発番処理時に使われる。</remarks>
    Public IsAutoId As Boolean = False

    ''' <summary>最大桁数</summary>
    ''' <remarks>
    ''' <p><list>
    ''' 型が浮動小数点数の場合、小数点を除いた桁数を表す。0は制限なし。
    ''' 小数点を含める場合はマスクで設定する。
    ''' </list></p>
    ''' </remarks>
    Public Length As Integer = 0

    ''' <summary>小数点以下の桁数</summary>
    ''' <remarks>型が浮動小数点数の時に有効</remarks>
    Public FracLength As Integer = 0

    ''' <summary>最大値</summary>
    ''' <remarks>省略可</remarks>
    Public MaxValue As Object = Nothing

    ''' <summary>最小値</summary>
    ''' <remarks>省略可</remarks>
    Public MinValue As Object = Nothing

    ''' <summary>負の数入力許容フラグ</summary>
    ''' <remarks>浮動小数点数の時のみ有効</remarks>
    Public AllowNegative As Boolean = False

    ''' <summary>先頭をゼロで補間</summary>
    Public ZeroPadding As Boolean = False

    ''' <summary>小数点以下のゼロを省略して表示</summary>
    Public TrimFrac As Boolean = False

    ''' <summary>カンマ区切り表示</summary>
    Public Camma As Boolean = False

    ''' <summary>複数行入力許容フラグ</summary>
    Public MultiLine As Boolean = False

    ''' <summary>IME制御設定</summary>
    ''' <remarks>フォーカス取得時に設定される。</remarks>
    Public ImeMode As ImeMode = ImeMode.Disable

    ''' <summary>正規表現で入力スキーマを定義する</summary>
    Public Regex As String = Nothing

    ''' <summary>半角入力限定</summary>
    ''' <remarks>Regexの姉妹プロパティ。両方設定されていれば、両方チェックする。</remarks>
    Public SingleByteOnly As Boolean = False

    ''' <summary>デフォルト値</summary>
    Public DefaultValue As Object = Nothing

    ''' <summary>値の表示部分の水平寄せ方法</summary>
    ''' <remarks>整数、小数、日付は通常右寄せ。他、左寄せ、中央がある。</remarks>
    Public HAlign As EHAlign = EHAlign.DEFAULT

    ''' <summary>IValueControlインタフェースのTextTrimプロパティを制御する</summary>
    Public TextTrim As Boolean = FrameworkSettings.TextTrim

    ''' <summary>MaskedTextBoxのMaskが[<![CDATA[>L]]>]の時の動作を制御する</summary>
    Public WideChar As Boolean = False

    ''' <summary>パスワード入力を制御する</summary>
    Public PasswordChar As Char = Nothing

    ''' <summary>マスク入力を制御する</summary>
    Public Mask As String = Nothing

    ''' <summary>DateControlの動作を制御する</summary>
    Public DateFormatterFactory As IDateFormatterFactory = FrameworkSettings.DateFormatterFactory

    ''' <summary>DateControlの動作を制御する</summary>
    Public DateCommandSelectionEnd As Boolean = FrameworkSettings.DateCommandSelectionEnd

    ''' <summary>DateControlの動作を制御する</summary>
    Public DateCompleteLenient As Boolean = FrameworkSettings.DateCompleteLenient

    ''' <summary>コンボボックスの自動ドロップダウンを制御する</summary>
    Public AutoDropDown As Boolean = FrameworkSettings.AutoDropDown

    ''' <summary>
    ''' テキスト編集中にドロップダウンを表示するか制御する。visualじゃなければ無視。
    ''' </summary>
    ''' <value>Booleanデフォルト: <see cref="FrameworkSettings.DropDownOnEditing">デフォルト値</see></value>
    Public DropDownOnEditing As Boolean = FrameworkSettings.DropDownOnEditing

    ''' <summary>
    ''' ドロップダウンのフィールド定義
    ''' </summary>
    ''' <remarks>
    ''' <list type="bullet">
    ''' <item>null: 使用なし</item>
    ''' <item>List: ドロップダウンで使用するフィールドの<see cref="CInput">入力項目管理クラス</see>を格納した<see cref="List(Of CInputSchema)">リスト</see></item>
    ''' </list>
    ''' </remarks>
    Public DropDownFields As List(Of CInputSchema) = Nothing

    ''' <summary>
    ''' ドロップダウンにキーをともなって表示するか制御する
    ''' </summary>
    ''' <value>Booleanデフォルト: <see cref="FrameworkSettings.DropDownWithValue">デフォルト値</see></value>
    Public DropDownWithValue As Boolean = FrameworkSettings.DropDownWithValue

    ''' <summary>
    ''' ドロップダウンの選択肢にないものは入力できないよう制御する
    ''' </summary>
    ''' <value>Booleanデフォルト: <see cref="FrameworkSettings.DropDownSelectValueStrict">デフォルト値</see></value>
    Public DropDownSelectValueStrict As Boolean = FrameworkSettings.DropDownSelectValueStrict

    ''' <summary>
    ''' コンボボックスの表示
    ''' </summary>
    ''' <remarks>
    ''' <list type="bullet">
    ''' <item>null: フィールド名を表示する</item>
    ''' <item>List: コンボボックスで使用するフィールドの<see cref="CInput">入力項目管理クラス</see>を格納した<see cref="List(Of CInputSchema)">リスト</see></item>
    ''' </list>
    ''' </remarks>
    Public ComboDisplayFields As List(Of CInputSchema) = Nothing

    ''' <summary>
    ''' コンボボックスの項目にキーを含んで表示するか制御する
    ''' </summary>
    ''' <value>Booleanデフォルト: <see cref="FrameworkSettings.ComboDisplayWithValue">デフォルト値</see></value>
    Public ComboDisplayWithValue As Boolean = FrameworkSettings.ComboDisplayWithValue

    ''' <summary>
    ''' コンボボックスの表示する項目の値をキーにするための定義方法
    ''' </summary>
    ''' <remarks>
    ''' <list type="bullet">
    ''' <item>null: キーにしない</item>
    ''' <item>List: 複数行テーブルの場合、特定の値もしくは特定の複数のカラムの組でレコードを探し、選択されたレコードの値をキーにする</item>
    ''' </list>
    ''' </remarks>
    Public ComboKeyFields As List(Of String) = Nothing

    ''' <summary>
    ''' フリーコンボボックスが選択されていないとき、nullを返し、入力されていないものとして扱う。<br />falseの時は、blankに相当する値を返す。
    ''' </summary>
    ''' <value>Booleanデフォルト: true</value>
    Public ComboAllowNull As Boolean = True

    ''' <summary>
    ''' コンボボックスの先頭にnullの項目を表示する
    ''' </summary>
    ''' <value>Booleanデフォルト: <see cref="FrameworkSettings.ComboNullItem">デフォルト値</see></value>
    Public ComboNullItem As Boolean = FrameworkSettings.ComboNullItem

    ''' <summary>コンボボックスキーのルール</summary>
    Public ComboKeyRule As EComboKeyRule = FrameworkSettings.ComboKeyRule

    ''' <summary>コンボボックス表示の方法</summary>
    Public ComboDisplayRule As EComboDisplayRule = FrameworkSettings.ComboDisplayRule

    ''' <summary>コンボボックスの連結時の区切り文字</summary>
    Public ComboSplitString As String = FrameworkSettings.ComboSplitString

    ''' <summary>コンボボックスの検索文字列のクリップボードキー</summary>
    Public ComboClipboardKey As String = Nothing

    ''' <summary>コンボボックスの値バリデート方法</summary>
    Public DropDownValidateMode As EDropDownValidateMode = FrameworkSettings.DropDownValidateMode

    ''' <summary>
    ''' サジェスト機能を使用するか否か
    ''' </summary>
    ''' <value>Booleanデフォルト: false</value>
    ''' <remarks>
    ''' テーブルのサジェスト機能はSuggestTableBuilderの設定があれば有効となる。
    ''' このフラグがtrueの時、テキストボックス入力時サジェストを表示する。
    ''' </remarks>
    Public AutoSuggest As Boolean = False

    ''' <summary>キーイベントハンドラファクトリー</summary>
    Public KeyHandlerFactory As IKeyHandlerFactory = Nothing

    ''' <summary>バリデートハンドラファクトリー</summary>
    Public ValidateHandlerFactory As IValidateHandlerFactory = Nothing

    ''' <summary>検索ハンドラファクトリー</summary>
    Public SearchHandlerFactory As ISearchHandlerFactory = Nothing

    ''' <summary>入力項目に選択テーブル</summary>
    ''' <remarks>
    ''' <list type="bullet">
    ''' <item>null: 選択テーブルなし</item>
    ''' <item>notNull: 選択テーブルの仮想テーブルを入力するデリゲート</item>
    ''' </list>
    ''' </remarks>
    Public SelectTableBuilder As ISelectTableBuilder = Nothing

    ''' <summary>サジェストテーブルビルダー</summary>
    ''' <remarks>主に関連項目のルックアップ時のサジェストフォームを生成する</remarks>
    Public SuggestTableBuilder As ISuggestTableBuilder = Nothing

    ''' <summary>コンボエラーを起こすか否か</summary>
    Public CauseComboError As Boolean = FrameworkSettings.CauseComboError

    ''' <summary>日付エラーを起こすか否か</summary>
    ''' <remarks>日付が無効の時、ダイアログでユーザに確認するか、強制的にエラーを発生させるか</remarks>
    Public CauseDateError As Boolean = FrameworkSettings.CauseDateError
#End Region

#Region "関連項目"

    ''' <summary>関連項目への参照</summary>
    Public Relation As CInputSchema = Me

    ''' <summary>項目を所有する参照</summary>
    Public Belong As Boolean = False

    ''' <summary>レコード特定条件</summary>
    Public Condition As ICondition = Nothing

    ''' <summary>NULL不可フラグ</summary>
    Public NotNull As Boolean = False

    ''' <summary>オプション</summary>
    Public Options As Dictionary(Of String, String) = Nothing

#End Region

#Region "リレーションを設定する"

    ''' <summary>
    ''' フルーエントなプログラミングのためのメソッド
    ''' </summary>
    ''' <returns>自分自身への参照</returns>
    Public Function [Self]() As CInputSchema
        ' Returns this instance unchanged, so a chain can be started or continued from any
        ' expression that yields a schema.
        Return Me
    End Function
    'To Begin

    Public Function KeyIs(ByVal _Key As String) As CInputSchema
        ' Key is written on this instance rather than on Relation, so schemas that share one
        ' related schema each keep their own Key.
        Me.Key = _Key
        Return Me
    End Function

    ''' <summary>
    '''項目のフィールド名を設定する
    ''' </summary>
    ''' <param name="_FieldName">フィールド名</param>
    ''' <returns>自分自身への参照</returns>
    Public Function FieldNameIs(ByVal _FieldName As String) As CInputSchema
        ' Written through Relation. While Relation is this instance the name lands here. When
        ' Relation points at another schema, that schema's field is renamed, and this instance's
        ' own FieldName, which IsID reads, stays as it was.
        Relation.FieldName = _FieldName
        Return Me
    End Function

    ''' <summary>
    '''項目のキャプション（フィールドタイトル）を設定する
    ''' </summary>
    ''' <param name="_Caption">キャプション</param>
    ''' <returns>自分自身への参照</returns>
    Public Function CaptionIs(ByVal _Caption As String) As CInputSchema
        ' Caption stays on this instance like Key, so two schemas that share one Relation can
        ' still carry different captions.
        Caption = _Caption
        Return Me
    End Function

    ''' <summary>
    '''項目の値の型を設定する
    ''' </summary>
    ''' <param name="_ValueType">型</param>
    ''' <returns>自分自身への参照</returns>
    Public Function ValueTypeIs(ByVal _ValueType As EValueType) As CInputSchema
        ' IsValid and Regularize read this type through Relation, but DefaultControlType reads
        ' this instance's own ValueType; the two agree only while Relation is this instance.
        Relation.ValueType = _ValueType
        Return Me
    End Function

    ''' <summary>
    '''項目のコントロールタイプを設定する
    ''' </summary>
    ''' <param name="_ControlType">コントロールタイプ</param>
    ''' <remarks>
    ''' 設定値: Framework.EControlType型のメンバ
    ''' </remarks>
    ''' <returns>自分自身への参照</returns>
    Public Function ControlTypeIs(ByVal _ControlType As EControlType) As CInputSchema
        ' ActualControlType reads this instance's ControlType, so it sees this setting only while
        ' Relation is this instance. Setting DEFAULT hands the choice back to DefaultControlType.
        Relation.ControlType = _ControlType
        Return Me
    End Function

    ''' <summary>
    '''項目がオートナンバーフィールドのときはTrueを設定する
    ''' </summary>
    ''' <param name="_IsAutoId">オートナンバーフィールド</param>
    ''' <remarks>
    ''' 設定値: true|false
    ''' </remarks>
    ''' <returns>自分自身への参照</returns>
    Public Function IsAutoIdIs(ByVal _IsAutoId As Boolean) As CInputSchema
        Relation.IsAutoId = _IsAutoId
        Return Me
    End Function

    ''' <summary>
    '''項目の最大桁数を設定する
    ''' </summary>
    ''' <param name="_Length">最大桁数</param>
    ''' <returns>自分自身への参照</returns>
    Public Function LengthIs(ByVal _Length As Integer) As CInputSchema
        ' For NUMBER and ID, Length is the total digit count that IsValid limits, with FracLength
        ' of those digits being decimals. For STRING it is the character limit applied in
        ' Regularize. A value of 0 turns both limits off.
        Relation.Length = _Length
        Return Me
    End Function

    ''' <summary>
    '''項目の小数部の表示桁数を設定する
    ''' </summary>
    ''' <param name="_FracLength">小数部の表示桁数</param>
    ''' <remarks>
    ''' 設定値: 正の整数。整数の場合は0を設定する。<br></br>
    ''' Lengthの桁数を越える数の設定を行っても、実際は表示幅はLengthが優先される。
    ''' </remarks>
    ''' <returns>自分自身への参照</returns>
    Public Function FracLengthIs(ByVal _FracLength As Integer) As CInputSchema
        ' FracLength narrows the integer part that IsValid allows and is passed, negated, to the
        ' rounding in Regularize. Example: Length 5 and FracLength 2 leave 3 integer digits, so
        ' IsValid accepts absolute values below 1000.
        Relation.FracLength = _FracLength
        Return Me
    End Function

    ''' <summary>
    '''項目の最大値を設定する
    ''' </summary>
    ''' <param name="_MaxValue">最大値</param>
    ''' <remarks>
    ''' 設定値: 項目の型に適合した値。nullでもよい。
    ''' </remarks>
    ''' <returns>自分自身への参照</returns>
    Public Function MaxValueIs(ByVal _MaxValue As Object) As CInputSchema
        ' IsValid compares against the bounds with strict < and >, so MaxValue 100 accepts 100 but
        ' rejects 100.5. For NUMBER and ID, a bound left as Nothing means no limit.
        Relation.MaxValue = _MaxValue
        Return Me
    End Function

    ''' <summary>
    '''項目の最小値を設定する
    ''' </summary>
    ''' <param name="_MinValue">最小値</param>
    ''' <remarks>
    ''' 設定値: 項目の型に適合した値。nullでもよい。
    ''' </remarks>
    ''' <returns>自分自身への参照</returns>
    Public Function MinValueIs(ByVal _MinValue As Object) As CInputSchema
        ' The bound must be comparable with the item's values by late binding. When the comparison
        ' throws, IsValid catches the exception and returns False instead of raising it.
        Relation.MinValue = _MinValue
        Return Me
    End Function

    ''' <summary>
    '''項目が負の数を許可するならTrueを設定する
    ''' </summary>
    ''' <param name="_AllowNegative">負の数を許可するならTrue</param>
    ''' <remarks>
    ''' 設定値: true|false
    ''' </remarks>
    ''' <returns>自分自身への参照</returns>
    Public Function AllowNegativeIs(ByVal _AllowNegative As Boolean) As CInputSchema
        ' Unless this is True, IsValid rejects any NUMBER or ID value below 0, and it does so
        ' before looking at MaxValue or MinValue, so a negative MinValue has no effect.
        Relation.AllowNegative = _AllowNegative
        Return Me
    End Function

    ''' <summary>
    '''項目の表示を左ゼロ埋めするならTrueを設定する
    ''' </summary>
    ''' <param name="_ZeroPadding">左ゼロ埋めならTrue</param>
    ''' <remarks>
    ''' 設定値: true|false
    ''' </remarks>
    ''' <returns>自分自身への参照</returns>
    Public Function ZeroPaddingIs(ByVal _ZeroPadding As Boolean) As CInputSchema
        Relation.ZeroPadding = _ZeroPadding
        Return Me
    End Function

    ''' <summary>
    '''項目の表示から小数部の末尾の0を省略するならTrueを設定する
    ''' </summary>
    ''' <param name="_TrimFrac">省略するならTrue</param>
    ''' <remarks>
    ''' 設定値: true|false
    ''' </remarks>
    ''' <returns>自分自身への参照</returns>
    Public Function TrimFracIs(ByVal _TrimFrac As Boolean) As CInputSchema
        Relation.TrimFrac = _TrimFrac
        Return Me
    End Function

    ''' <summary>
    '''項目の値を３桁ごとコンマ区切りするならTrueを設定する
    ''' </summary>
    ''' <param name="_Camma">コンマ区切りするならTrue</param>
    ''' <remarks>
    ''' 設定値: true|false
    ''' </remarks>
    ''' <returns>自分自身への参照</returns>
    Public Function CammaIs(ByVal _Camma As Boolean) As CInputSchema
        Relation.Camma = _Camma
        Return Me
    End Function

    ''' <summary>
    '''１行テキストか複数行テキストかを設定する
    ''' </summary>
    ''' <param name="_MultiLine">複数行テキストならTrue</param>
    ''' <remarks>
    ''' 設定値: true|false
    ''' </remarks>
    ''' <returns>自分自身への参照</returns>
    Public Function MultiLineIs(ByVal _MultiLine As Boolean) As CInputSchema
        ' This flag also decides, in Regularize, whether line breaks survive in STRING values.
        Relation.MultiLine = _MultiLine
        Return Me
    End Function


    ''' <summary>
    '''項目のＩＭＥモードを設定する
    ''' </summary>
    ''' <param name="_ImeMode">ＩＭＥモード</param>
    ''' <remarks>
    ''' 設定値: Windows.Forms.ImeMode列挙体のメンバ
    ''' </remarks>
    ''' <returns>自分自身への参照</returns>
    Public Function ImeModeIs(ByVal _ImeMode As ImeMode) As CInputSchema
        Relation.ImeMode = _ImeMode
        Return Me
    End Function

    ''' <summary>
    ''' 正規表現に一致した値のみ入力可の項目に設定する
    ''' </summary>
    ''' <param name="_Regex">項目の正規表現</param>
    ''' <remarks>
    ''' 設定値： 正規表現
    ''' </remarks>
    ''' <returns>自分自身への参照</returns>
    Public Function RegexIs(ByVal _Regex As String) As CInputSchema
        Relation.Regex = _Regex
        Return Me
    End Function

    ''' <summary>
    ''' 半角のみ入力可の項目に設定する
    ''' </summary>
    ''' <param name="_SingleByteOnly">半角のみならTrue</param>
    ''' <remarks>
    ''' 設定値： true|false
    ''' </remarks>
    ''' <returns>自分自身への参照</returns>
    Public Function SingleByteOnlyIs(ByVal _SingleByteOnly As Boolean) As CInputSchema
        Relation.SingleByteOnly = _SingleByteOnly
        Return Me
    End Function

    ''' <summary>
    ''' フォーム表示初期化時に自動的に設定されるデフォルト値を設定する
    ''' </summary>
    ''' <param name="_DefaultValue">デフォルト値</param>
    ''' <remarks>
    ''' 設定値： 項目の型に合わせた値
    ''' </remarks>
    ''' <returns>自分自身への参照</returns>
    Public Function DefaultValueIs(ByVal _DefaultValue As Object) As CInputSchema
        Relation.DefaultValue = _DefaultValue
        Return Me
    End Function

    ''' <summary>
    ''' 項目の表示を水平にどのように寄せるか設定する
    ''' </summary>
    ''' <param name="_HAlign">寄せ方</param>
    ''' <returns>自分自身への参照</returns>
    Public Function HAlignIs(ByVal _HAlign As EHAlign) As CInputSchema
        Relation.HAlign = _HAlign
        Return Me
    End Function

    ''' <summary>
    ''' 日付の表示フォーマットを設定する
    ''' </summary>
    ''' <param name="_DateFormatPattern">表示フォーマット</param>
    ''' <param name="withDayOfWeek">曜日を付記するならTrue</param>
    ''' <returns>自分自身への参照</returns>
    Public Function DateFormatPatternIs(ByVal _DateFormatPattern As EDateFormatPattern, Optional ByVal withDayOfWeek As Boolean = False) As CInputSchema
        ' Wraps the pattern in a new CDateFormatterFactory and delegates to
        ' DateFormatterFactoryIs, so it too writes to Relation and replaces whatever factory was
        ' there, including the FrameworkSettings default.
        Return DateFormatterFactoryIs(New CDateFormatterFactory(_DateFormatPattern, withDayOfWeek, Nothing))
    End Function

    ''' <summary>
    ''' 日付の表示フォーマットを設定する
    ''' </summary>
    ''' <param name="_DateFormatterFactory">表示フォーマッターファクトリ</param>
    ''' <returns>自分自身への参照</returns>
    Public Function DateFormatterFactoryIs(ByVal _DateFormatterFactory As IDateFormatterFactory) As CInputSchema
        Relation.DateFormatterFactory = _DateFormatterFactory
        Return Me
    End Function

    ''' <summary>
    ''' 日付の項目のコマンド選択をテキスト末尾で行うか設定する
    ''' </summary>
    ''' <param name="_DateCommandSelectionEnd">末尾ならTrue</param>
    ''' <returns>自分自身への参照</returns>
    Public Function DateCommandSelectionEndIs(ByVal _DateCommandSelectionEnd As Boolean) As CInputSchema
        Relation.DateCommandSelectionEnd = _DateCommandSelectionEnd
        Return Me
    End Function

    ''' <summary>
    ''' あいまい入力を許容するか設定する
    ''' </summary>
    ''' <param name="_DateCompleteLenient">許容するならTrue</param>
    ''' <returns>自分自身への参照</returns>
    Public Function DateCompleteLenientIs(ByVal _DateCompleteLenient As Boolean) As CInputSchema
        Relation.DateCompleteLenient = _DateCompleteLenient
        Return Me
    End Function

    ''' <summary>
    ''' This setter and the similar combo and drop-down setters below store their value on Relation
    ''' and return Me; nothing else in this class reads those settings.
    ''' </summary>
    Public Function ComboAllowNullIs(ByVal _ComboAllowNull As Boolean) As CInputSchema
        Relation.ComboAllowNull = _ComboAllowNull
        Return Me
    End Function
    Public Function ComboNullItemIs(ByVal _ComboNullItem As Boolean) As CInputSchema
        Relation.ComboNullItem = _ComboNullItem
        Return Me
    End Function
    Public Function ComboDisplayWithValueIs(ByVal _ComboDisplayValue As Boolean) As CInputSchema
        Relation.ComboDisplayWithValue = _ComboDisplayValue
        Return Me
    End Function
    Public Function DropDownWithValueIs(ByVal _DropDownWithValue As Boolean) As CInputSchema
        Relation.DropDownWithValue = _DropDownWithValue
        Return Me
    End Function
    Public Function DropDownSelectValueStrictIs(ByVal _DropDownSelectValueStrict As Boolean) As CInputSchema
        Relation.DropDownSelectValueStrict = _DropDownSelectValueStrict
        Return Me
    End Function
    Public Function ComboKeyRuleIs(ByVal _ComboKeyRule As EComboKeyRule) As CInputSchema
        Relation.ComboKeyRule = _ComboKeyRule
        Return Me
    End Function
    Public Function ComboDisplayRuleIs(ByVal _ComboDisplayRule As EComboDisplayRule) As CInputSchema
        Relation.ComboDisplayRule = _ComboDisplayRule
        Return Me
    End Function
    Public Function ComboSplitStringIs(ByVal _ComboSplitString As String) As CInputSchema
        Relation.ComboSplitString = _ComboSplitString
        Return Me
    End Function
    Public Function ComboClipboardKeyIs(ByVal _ComboClipbardKey As String) As CInputSchema
        Relation.ComboClipboardKey = _ComboClipbardKey
        Return Me
    End Function
    Public Function AutoDropDownIs(ByVal _AutoDropDown As Boolean) As CInputSchema
        Relation.AutoDropDown = _AutoDropDown
        Return Me
    End Function

    ''' <summary>
    ''' スキーマの<see cref="DropDownOnEditing">DropDownOnEditing</see>プロパティを設定します。
    ''' </summary>
    ''' <param name="_DropDownOnEditing">DropDownOnEditingの設定値</param>
    ''' <returns>自分自身への参照</returns>
    Public Function DropDownOnEditingIs(ByVal _DropDownOnEditing As Boolean) As CInputSchema
        Relation.DropDownOnEditing = _DropDownOnEditing
        Return Me
    End Function
    ''' <summary>
    ''' Unlike the settings around it, TextTrim also affects Regularize, where STRING values are
    ''' trimmed before the length cut.
    ''' </summary>
    Public Function TextTrimIs(ByVal _TextTrim As Boolean) As CInputSchema
        Relation.TextTrim = _TextTrim
        Return Me
    End Function
    ''' <summary>
    ''' WideChar also changes how Regularize cuts an over-long STRING: it uses a plain character cut
    ''' instead of LimitStr.
    ''' </summary>
    Public Function WideCharIs(ByVal _WideChar As Boolean) As CInputSchema
        Relation.WideChar = _WideChar
        Return Me
    End Function
    Public Function PasswordCharIs(ByVal _PasswordChar As Char) As CInputSchema
        Relation.PasswordChar = _PasswordChar
        Return Me
    End Function
    Public Function MaskIs(ByVal _Mask As String) As CInputSchema
        Relation.Mask = _Mask
        Return Me
    End Function
    ''' <summary>
    ''' The handler factories and table builders are stored as given; passing Nothing removes one.
    ''' </summary>
    Public Function KeyHandlerFactoryIs(ByVal _KeyHandlerFactory As IKeyHandlerFactory) As CInputSchema
        Relation.KeyHandlerFactory = _KeyHandlerFactory
        Return Me
    End Function
    Public Function ValidateHandlerFactoryIs(ByVal _ValidateHandlerFactory As IValidateHandlerFactory) As CInputSchema
        Relation.ValidateHandlerFactory = _ValidateHandlerFactory
        Return Me
    End Function
    Public Function SearchHandlerFactoryIs(ByVal _SearchHandlerFactory As ISearchHandlerFactory) As CInputSchema
        Relation.SearchHandlerFactory = _SearchHandlerFactory
        Return Me
    End Function
    Public Function SelectTableBuilderIs(ByVal _SelectTableBuilder As ISelectTableBuilder) As CInputSchema
        Relation.SelectTableBuilder = _SelectTableBuilder
        Return Me
    End Function
    Public Function SuggestTableBuilderIs(ByVal _SuggestTableBuilder As ISuggestTableBuilder) As CInputSchema
        Relation.SuggestTableBuilder = _SuggestTableBuilder
        Return Me
    End Function
    Public Function ConditionIs(ByVal _Condition As ICondition) As CInputSchema
        Relation.Condition = _Condition
        Return Me
    End Function
    ''' <summary>
    ''' The ParamArray form copies the given schemas into a new list, whereas DropDownFieldsIs
    ''' stores the caller's list itself, so later changes to that list show through in the schema.
    ''' Calling this with no arguments leaves an empty list rather than Nothing.
    ''' </summary>
    Public Function DropDownFieldsAre(ByVal ParamArray fields As CInputSchema()) As CInputSchema
        Relation.DropDownFields = New List(Of CInputSchema)(fields)
        Return Me
    End Function
    ''' <summary>
    ''' Passing Nothing here clears the setting, unlike calling the ParamArray form with no
    ''' arguments.
    ''' </summary>
    Public Function DropDownFieldsIs(ByVal fields As List(Of CInputSchema)) As CInputSchema
        Relation.DropDownFields = fields
        Return Me
    End Function
    ''' <summary>
    ''' The same copy-versus-share difference applies as for DropDownFieldsAre and DropDownFieldsIs.
    ''' </summary>
    Public Function ComboDisplayFieldsAre(ByVal ParamArray fields As CInputSchema()) As CInputSchema
        Relation.ComboDisplayFields = New List(Of CInputSchema)(fields)
        Return Me
    End Function
    Public Function ComboDisplayFieldsIs(ByVal fields As List(Of CInputSchema)) As CInputSchema
        Relation.ComboDisplayFields = fields
        Return Me
    End Function
    ''' <summary>
    ''' The same difference applies again; this list holds field names rather than schemas.
    ''' </summary>
    Public Function ComboKeyFieldsAre(ByVal ParamArray fields As String()) As CInputSchema
        Relation.ComboKeyFields = New List(Of String)(fields)
        Return Me
    End Function
    Public Function ComboKeyFieldsIs(ByVal fields As List(Of String)) As CInputSchema
        Relation.ComboKeyFields = fields
        Return Me
    End Function

    ''' <summary>ドロップダウンの値バリデートモードを設定する</summary>
    ''' <param name="_dropDwonValidateMode">値バリデートモード</param>
    ''' <returns>自分自身への参照<see cref="CInputSchema">CInputSchema</see>。</returns>
    Public Function DropDownValidateModeIs(ByVal _dropDwonValidateMode As EDropDownValidateMode) As CInputSchema
        Relation.DropDownValidateMode = _dropDwonValidateMode
        Return Me
    End Function

    ''' <summary>サジェストモードを設定する</summary>
    ''' <param name="_autoSuggest">サジェストモード</param>
    ''' <returns>自分自身への参照<see cref="CInputSchema">CInputSchema</see>。</returns>
    Public Function AutoSuggestIs(ByVal _autoSuggest As Boolean) As CInputSchema
        Relation.AutoSuggest = _autoSuggest
        Return Me
    End Function

    Public Function CauseComboErrorIs(ByVal _causeComboError As Boolean) As CInputSchema
        Relation.CauseComboError = _causeComboError
        Return Me
    End Function
    Public Function CauseDateErrorIs(ByVal _causeDateError As Boolean) As CInputSchema
        Relation.CauseDateError = _causeDateError
        Return Me
    End Function

    '''<summary>オプションを格納する</summary>
    '''<param name="key">キー</param>
    '''<param name="value">値</param>
    '''<returns>自分自身への参照<see cref="CInputSchema">CInputSchema</see>。</returns>
    Public Function OptionStore(ByVal key As String, ByVal value As String) As CInputSchema
        ' The dictionary is created on Relation at the first store, so Options stays Nothing until
        ' an option is set. An existing key is overwritten rather than passed to Add, which would
        ' throw on a duplicate. A Nothing key makes ContainsKey throw.
        If Relation.Options Is Nothing Then Relation.Options = New Dictionary(Of String, String)
        If Relation.Options.ContainsKey(key) Then
            Relation.Options.Item(key) = value
        Else
            Relation.Options.Add(key, value)
        End If
        Return Me
    End Function

    '''<summary>オプションを格納する</summary>
    '''<param name="key">キー</param>
    '''<returns>自分自身への参照<see cref="CInputSchema">CInputSchema</see>。</returns>
    Public Function OptionStore(ByVal key As String) As CInputSchema
        ' Records the key with an empty string as its value.
        Return OptionStore(key, "")
    End Function

    '''<summary>オプションを削除する</summary>
    '''<param name="key">キー</param>
    '''<returns>自分自身への参照<see cref="CInputSchema">CInputSchema</see>。</returns>
    Public Function OptionRemove(ByVal key As String) As CInputSchema
        ' Removing a key that is absent, or calling this before any option has been stored, does
        ' nothing. The dictionary is kept even after it becomes empty.
        If Relation.Options IsNot Nothing AndAlso Relation.Options.ContainsKey(key) Then Relation.Options.Remove(key)
        Return Me
    End Function

    Public Function NotNullIs(ByVal _NotNull As Boolean) As CInputSchema
        ' Set on this instance, not on Relation. IsValid does not consult this flag and still
        ' accepts Nothing.
        Me.NotNull = _NotNull
        Return Me
    End Function
    'To End
#End Region

    ''' <summary>ストリップする</summary>
    ''' <returns>自分自身への参照</returns>
    ''' <remarks>ValueTypeのデフォルトの設定のみに戻す</remarks>
    Public Function Strip() As CInputSchema
        ' Resets only three settings, each through Relation: ControlType goes back to DEFAULT so
        ' that ActualControlType falls back to the type-based choice, suggestion is turned off,
        ' and the select table is removed. Every other setting, including the suggest table
        ' builder, is kept.
        Return Me _
            .ControlTypeIs(EControlType.DEFAULT) _
            .AutoSuggestIs(False) _
            .SelectTableBuilderIs(Nothing)
    End Function

    ''' <summary>この項目のデフォルトコントロールタイプを返します。</summary>
    ''' <returns>コントロールタイプ</returns>
    Public Function DefaultControlType() As EControlType
        ' Chosen from this instance's own ValueType. Example: NUMBER or ID gives NUMBER, any of
        ' the seven date and time types gives DATE, and an unlisted type such as the initial DUMMY
        ' gives DEFAULT.
        Select Case Me.ValueType
            Case EValueType.STRING
                Return EControlType.TEXT
            Case EValueType.NUMBER, EValueType.ID
                Return EControlType.NUMBER
            Case EValueType.BOOL
                Return EControlType.CHECK
            Case EValueType.DATE, EValueType.DATEMINUTE, EValueType.DATETIME, EValueType.MONTH, EValueType.YEAR, EValueType.TIME, EValueType.MINUTE
                Return EControlType.DATE
            Case EValueType.POSTAL
                Return EControlType.POSTAL
            Case Else
                Return EControlType.DEFAULT
        End Select
    End Function

    ''' <summary>この項目の実際のコントロールタイプを返します。</summary>
    ''' <returns>コントロールタイプ</returns>
    Public Function ActualControlType() As EControlType
        ' An explicit ControlType wins, while DEFAULT defers to the type. Example: a STRING item
        ' left at DEFAULT resolves to TEXT.
        If Me.ControlType <> EControlType.DEFAULT Then Return Me.ControlType
        Return DefaultControlType()
    End Function

    ''' <summary>
    ''' クローン作成
    ''' </summary>
    ''' <returns>複製されたオブジェクト</returns>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        ' MemberwiseClone copies references, so lists, Options, TableSchema and handler objects
        ' stay shared with the original, and changing their contents affects both. Only the
        ' Relation chain is copied below.
        Dim o As CInputSchema = MemberwiseClone()
        ' Without this step, the copy's Relation would still be the original, and every setter on
        ' the copy that writes through Relation would change the original.
        If Me Is Relation Then
            o.Relation = o
        Else
            ' A separate related schema is cloned in turn, recursing along the chain until it
            ' reaches a schema whose Relation is itself.
            o.Relation = Relation.Clone()
        End If
        Return o
    End Function

    ''' <summary>値が有効かを返す</summary>
    ''' <param name="v">対象値</param>
    ''' <returns>有効ならtrue</returns>
    ''' <remarks>nullは有効な値としない</remarks>
    Public Function IsValid(ByVal v As Object) As Boolean
        ' Nothing skips every check and is reported as valid.
        If v IsNot Nothing Then
            ' The value and bounds are Object and are compared by late binding. Any exception from
            ' a conversion or comparison, for example a bound whose type can't be compared with
            ' the value, is caught below and yields False.
            Try
                Select Case Relation.ValueType
                    Case EValueType.NUMBER, EValueType.ID
                        ' The integer digits allowed are Length minus FracLength, never below 0.
                        ' Example: Length 7 and FracLength 2 give 5, so the bound is 100000 and
                        ' |v| must stay below it. Length 0 means no limit and skips the check.
                        ' FracLength at or above Length gives a bound of 1, so only values with
                        ' |v| < 1 pass.
                        Dim len As Integer = Math.Max(Relation.Length - Relation.FracLength, 0)
                        ' Above 28 integer digits, the bound of 10 to that power would exceed
                        ' Decimal's range and CDec would overflow, so those lengths skip the digit
                        ' check.
                        If len > 28 OrElse Relation.Length = 0 Then
                        ElseIf Math.Abs(v) >= CDec("1" + "".PadRight(len, "0"c)) Then
                            Return False
                        End If
                        If Not Relation.AllowNegative AndAlso v < 0 Then
                            Return False
                        ElseIf Relation.MaxValue IsNot Nothing AndAlso v > Relation.MaxValue Then
                            Return False
                        ElseIf Relation.MinValue IsNot Nothing AndAlso v < Relation.MinValue Then
                            Return False
                        End If
                    ' These date-like types check both bounds, with FrameworkSettings.MinDate and
                    ' MaxDate standing in for a missing MinValue or MaxValue. DATETIME, TIME,
                    ' STRING and any other type match no case and pass whenever the value is not
                    ' Nothing.
                    Case EValueType.DATE, EValueType.DATEMINUTE, EValueType.YEAR, EValueType.MONTH, EValueType.MINUTE
                        If Relation.MinValue IsNot Nothing Then
                            If v < Relation.MinValue Then Return False
                        Else
                            If v < FrameworkSettings.MinDate Then Return False
                        End If
                        If Relation.MaxValue IsNot Nothing Then
                            If v > Relation.MaxValue Then Return False
                        Else
                            If v > FrameworkSettings.MaxDate Then Return False
                        End If
                End Select
            Catch ex As Exception
                Return False
            End Try
        End If
        Return True
    End Function

    ''' <summary>型に応じて値を整形する</summary>
    ''' <param name="v">対象値</param>
    ''' <returns>整形された値</returns>
    Public Function Regularize(ByVal v As Object) As Object
        ' Normalizes by Relation's settings. A Nothing input and any failed conversion both come
        ' back as Nothing, so callers can't tell the two apart.
        If v IsNot Nothing Then
            Try
                Select Case Me.Relation.ValueType
                    Case EValueType.STRING
                        ' Any value becomes its text here, so a number given for a STRING item
                        ' comes back as a String.
                        Dim s As String = v.ToString()
                        If Me.Relation.MultiLine = False Then
                            ' Line breaks are removed outright, not turned into spaces: "ab" CR LF
                            ' "cd" becomes "abcd".
                            s = s.Replace(vbCr, "").Replace(vbLf, "")
                        End If
                        ' Trimming runs before the length cut, so outer spaces use none of Length.
                        ' With WideChar and Length 3, "  abcd " becomes "abcd" and then "abc".
                        If Me.Relation.TextTrim Then s = s.Trim()
                        ' With WideChar, the limit counts characters. Length 0 means no limit
                        ' and leaves the string uncut. Otherwise the cut is left to LimitStr.
                        If Me.Relation.WideChar Then
                            If Me.Relation.Length > 0 AndAlso s.Length > Me.Relation.Length Then s = s.Substring(0, Me.Relation.Length)
                        Else
                            ' Len also counts characters, so both branches test the same length
                            ' and differ only in how the string is cut.
                            If Me.Relation.Length > 0 AndAlso Len(s) > Me.Relation.Length Then s = LimitStr(s, Me.Relation.Length)
                        End If
                        Return s
                    Case EValueType.NUMBER, EValueType.ID
                        ' With FracLength 0 the value comes back as given, without conversion to
                        ' Decimal, so its type follows the input. A value that CDec can't convert
                        ' throws and ends as Nothing.
                        If Relation.FracLength > 0 Then
                            v = Round.MRound.Down(CDec(v), -Relation.FracLength)
                        End If
                        Return v
                    ' Types other than STRING, NUMBER and ID pass through untouched. Regularize
                    ' never calls IsValid, so callers check validity separately, as CInputRadio
                    ' does before normalizing.
                    Case Else
                        Return v
                End Select
            Catch ex As Exception
                Return Nothing
            End Try
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>自動キー発番の項目か否か</summary>
    ''' <returns>自動キー発番の項目ならtrueを返す</returns>
    Public Function IsID() As Boolean
        ' Reads this instance's own TableSchema and FieldName, not Relation's. FieldName is read
        ' only when the table has an ID, and it must then be set because Equals is called on it.
        ' The match against "ID" is case-sensitive.
        Return TableSchema.HasId AndAlso FieldName.Equals("ID")
    End Function

    Public Function DML() As CDBTableDML
        ' Built from Relation's table schema, so a schema related to another table gives that
        ' table's DML. Relation's Condition, when present, is applied to the new object before it
        ' is returned.
        Dim tableDml As CDBTableDML = Relation.TableSchema._DML(True)
        If Relation.Condition IsNot Nothing Then
            Relation.Condition.Set(tableDml)
        End If
        Return tableDml
    End Function

End Class
