''' <summary>
''' Supplies CAccessSQL builders to the base factory. It uses now() both as the current-time query
''' and as the inline time expression, so the time helpers read the database clock.
''' </summary>
Public Class CAccessSQLFactory
    Inherits CSqlSQLFactory
    Public Sub New(ByVal conFactory As CConnectionFactory)
        MyBase.New(conFactory)
    End Sub
    Protected Overrides Function _getSQL() As CSQL
        Return New CAccessSQL()
    End Function
    Protected Overrides Function _getSelectDateTimeSQL() As String
        Return "select now()"
    End Function
    Protected Overrides Function _getDateTimeSQL() As String
        Return "now()"
    End Function
End Class
