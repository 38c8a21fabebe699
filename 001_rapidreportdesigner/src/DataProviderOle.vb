' Provides the OLE DB versions of the provider factory methods, so the base class's connection,
' command and adapter calls all go through System.Data.OleDb.
Imports System.Data.OleDb

Public Class DataProviderOle
    Inherits DataProvider
    Public Sub New(conString As String)
        MyBase.New(conString)
    End Sub

    Public Overrides Sub ClearAllPools()
        OleDbConnection.ReleaseObjectPool()
    End Sub

    Public Overrides Function GetConnection(conString As String) As IDbConnection
        Return New OleDbConnection(conString)
    End Function

    Public Overrides Function GetCommand(con As IDbConnection, cmdText As String) As IDbCommand
        ' The cast requires a connection from this class's GetConnection; passing an ODBC
        ' connection here would fail.
        Return New OleDbCommand(cmdText, CType(con, OleDbConnection))
    End Function

    Public Overrides Function GetDataAdapter() As IDbDataAdapter
        Return New OleDbDataAdapter()
    End Function

    ''' <summary>
    ''' With Protected set, only the provider kind is returned; otherwise just the Provider keyword
    ''' parsed from the connection string is appended, not the rest of the string.
    ''' </summary>
    Public Overrides Function GetInfo([Protected] As Boolean) As String
        If [Protected] Then
            Return "(OLE DB)"
        Else
            Dim sb As New OleDbConnectionStringBuilder(ConString)
            Return "(OLE DB) Provider=" & sb.Provider
        End If
    End Function
End Class
