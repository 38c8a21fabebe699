Imports teltarix.common.ApplicationMessage
Imports teltarix.common.Collections
Imports teltarix.common.DB
Imports teltarix.common.DB.DBCommand
Imports teltarix.table
Imports System.Windows.Forms

Partial Public Class DialogBaseCommand

  ''' <summary>
  ''' データグループ名称
  ''' </summary>
  Private mGroupNames() As String

End Class
