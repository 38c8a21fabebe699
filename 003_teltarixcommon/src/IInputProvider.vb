' Contract for a provider that turns one CInputSchema into an input field: it formats, sizes and
' draws values, creates the table field and editor, and reports drop-down and search support.
' GetInnerControl returns Nothing when a derived type supplies the control.
Imports teltarix.table
Imports teltarix.table.UTable

''' <summary>
''' 入力系コントロールを生成するプロバイダ定義
''' </summary>
Public Interface IInputProvider

  Function Schema() As CInputSchema

  Function HAlign() As EHAlign
  Function FormatValue(ByVal value As Object, ByVal selectTable As DataTable) As String
  Function DisplaySize(ByVal font As Font) As Size
  Sub InitField(ByVal field As CInputField)
  ''' <summary>
  ''' Draws into rect with the given Graphics; provider is the CInputFieldProviderBase, the type
  ''' that ITableProvider.CreateFieldProvider returns.
  ''' </summary>
  Sub RenderValue(ByVal field As CInputField, ByVal s As CDynamicSetting, ByVal provider As CInputFieldProviderBase, _
                  ByVal g As Graphics, ByVal rect As Rectangle, ByVal alter As Boolean)

  Function GetFieldSetting() As CSetting
  Function GetAdjustSize(ByVal g As Graphics, ByVal field As CInputField, ByVal selectTable As DataTable, ByVal colFix As Boolean) As Size

  ''' <summary>
  ''' テーブル上でのコントロールインスタンスを生成する
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Function CreateField() As CField

  Function GetEditor() As IInputEditor
  ''' <summary>
  ''' 入力コントロールを返す
  ''' 自己規定する場合にはコントロールを返し、派生先の具象が提供する場合にはNOTHINGを返す
  ''' NothingがないのでNothingとして扱える参照型になっていること
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Function GetInnerControl() As IInnerControl
  Function HasDropDown(ByVal selectTable As DataTable) As Boolean
  Function SearchEnable() As Boolean

  Function Toggle() As Boolean

  Function StyleClass() As String

  '支配的な TableProvider
  Function TableProvider() As ITableProvider

  ''' <summary>
  ''' This is a default property indexed by a CField, so provider(field) reads or writes that
  ''' field's clipboard text.
  ''' </summary>
  Default Property Clipboard(ByVal field As CField) As String
End Interface
