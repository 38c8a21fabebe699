''' <summary>
''' テーブル系コントロールを生成するプロバイダ定義
''' </summary>
Public Interface ITableProvider

  Function CreateTable() As UInputTableBase
  ''' <summary>
  ''' Returns the CInputFieldProviderBase type that IInputProvider.RenderValue receives.
  ''' </summary>
  Function CreateFieldProvider(ByVal schema As CInputSchema) As CInputFieldProviderBase
End Interface
