' Hides whether reports read from an ODBC or an OLE DB source. GetInstance picks a concrete
' subclass from EType, and that subclass supplies the connection, command and adapter objects the
' shared methods here use. Each query method opens its own connection from ConString and disposes
' it before returning. GetFetchCols reads only the result schema of a query, while GetDataTable
' fills and returns actual rows.
Imports System.Data.Odbc
Imports System.Data.OleDb

Public MustInherit Class DataProvider
    Public ConString As String

    Public Sub New(conString As String)
        Me.ConString = conString
    End Sub

    ''' <summary>
    ''' Returns Nothing for any EType value other than ODBC or OLE, so callers must check the result
    ''' before use.
    ''' </summary>
    Public Shared Function GetInstance(type As EType, conString As String) As DataProvider
        Select Case type
            Case EType.ODBC
                Return New DataProviderOdbc(conString)
            Case EType.OLE
                Return New DataProviderOle(conString)
            Case Else
                Return Nothing
        End Select
    End Function

    Public MustOverride Sub ClearAllPools()

    Public MustOverride Function GetConnection(conString As String) As IDbConnection

    Public MustOverride Function GetCommand(con As IDbConnection, cmdText As String) As IDbCommand

    Public MustOverride Function GetDataAdapter() As IDbDataAdapter

    Public MustOverride Function GetInfo([Protected] As Boolean) As String

    ''' <summary>
    ''' Releases the provider's object pool, then opens and disposes one connection; a bad
    ''' connection string or unreachable source surfaces as an exception from Open.
    ''' </summary>
    Public Sub ValidateConnection()
        ClearAllPools()
        Using con As IDbConnection = GetConnection(ConString)
            con.Open()
        End Using
    End Sub

    Public Function GetFetchCols(query As String) As Fetch.Cols
        Dim dt As DataTable
        Using con As IDbConnection = GetConnection(ConString)
            con.ConnectionString = ConString
            con.Open()
            ' The reader is used only for GetSchemaTable, giving one row per result column with
            ' its name and .NET type.
            Using rdr As IDataReader = GetCommand(con, query).ExecuteReader()
                dt = rdr.GetSchemaTable()
            End Using
        End Using
        Dim cols As New Fetch.Cols()
        Dim l As New List(Of String)()
        For Each row As Object In dt.Rows
            Dim name As String = row("ColumnName")
            ' Unnamed columns are skipped, and only the first of repeated names is kept; for
            ' example, a join returning two "ID" columns adds just one.
            If String.IsNullOrEmpty(name) OrElse l.Contains(name) Then
                Continue For
            End If
            Dim colType As Object = row("DataType")
            ' Rows whose DataType is not a Type are skipped and are not recorded in the seen-name
            ' list.
            If TypeOf colType Is Type Then
                cols.AddCol(name, colType)
                l.Add(name)
            End If
        Next
        Return cols
    End Function

    Public Function GetDataTable(query As String) As DataTable
        Using con As IDbConnection = GetConnection(ConString)
            con.ConnectionString = ConString
            con.Open()
            Dim da As IDbDataAdapter = GetDataAdapter()
            Dim ds As New DataSet()
            da.SelectCommand = GetCommand(con, query)
            da.Fill(ds)
            ' Only the first table filled by the adapter is returned, even if the query produces
            ' more result sets.
            Return ds.Tables(0)
        End Using
    End Function

    Public Enum EType
        ODBC = 0
        OLE = 1
    End Enum
End Class
