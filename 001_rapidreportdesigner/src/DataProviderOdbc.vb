' Provides the ODBC versions of the provider factory methods, so the base class's connection,
' command and adapter calls all go through System.Data.Odbc.
Imports System.Data.Odbc

Public Class DataProviderOdbc
    Inherits DataProvider
    Public Sub New(conString As String)
        MyBase.New(conString)
    End Sub

    Public Overrides Sub ClearAllPools()
        OdbcConnection.ReleaseObjectPool()
    End Sub

    Public Overrides Function GetConnection(conString As String) As IDbConnection
        Return New OdbcConnection(conString)
    End Function

    Public Overrides Function GetCommand(con As IDbConnection, cmdText As String) As IDbCommand
        ' The cast requires a connection from this class's GetConnection; passing an OLE DB
        ' connection here would fail.
        Return New OdbcCommand(cmdText, CType(con, OdbcConnection))
    End Function

    Public Overrides Function GetDataAdapter() As IDbDataAdapter
        Return New OdbcDataAdapter()
    End Function

    ''' <summary>
    ''' With Protected set, only the provider kind is returned; otherwise just the DSN parsed from
    ''' the connection string is appended, not the rest of the string.
    ''' </summary>
    Public Overrides Function GetInfo([Protected] As Boolean) As String
        If [Protected] Then
            Return "(ODBC)"
        Else
            Dim sb As New OdbcConnectionStringBuilder(ConString)
            Return "(ODBC) DSN=" & sb.Dsn
        End If
    End Function
End Class
