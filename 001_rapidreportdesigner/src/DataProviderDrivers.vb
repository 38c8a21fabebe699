' Four drivers plug vendor-specific ADO.NET classes into the DataProvider base. Each one supplies
' connection, command and data adapter factories, a pool-clearing hook, a display string,
' identifier quoting and a schema reader. GetDbSchema opens its own connection with the base's
' ConString through _GetConnection and runs catalog queries through _GetCommand. It then fills a
' DbSchema with tables and their columns in declared order. The MySQL driver lists the tables
' first and then queries each table's columns, while the other three read one catalog result
' sorted by table and column position. Only the Oracle driver overrides the date literal builders.
Imports teltarix.common

Public Class DataProviderMySql
    Inherits DataProvider

    Public Sub New(ByVal conString As String)
        MyBase.New(conString)
    End Sub

    Protected Overrides Sub _ClearAllPools()
        MySql.Data.MySqlClient.MySqlConnection.ClearAllPools()
    End Sub

    Protected Overrides Function _GetConnection(ByVal conString As String) As IDbConnection
        Return New MySql.Data.MySqlClient.MySqlConnection(conString)
    End Function

    Protected Overrides Function _GetCommand(ByVal con As IDbConnection, ByVal cmdText As String) As IDbCommand
        Return New MySql.Data.MySqlClient.MySqlCommand(cmdText, con)
    End Function

    Protected Overrides Function _GetDataAdapter() As IDbDataAdapter
        Return New MySql.Data.MySqlClient.MySqlDataAdapter
    End Function

    ''' <summary>
    ''' When Protected is True, only the vendor tag is returned, so no connection details are shown.
    ''' Otherwise ConString is parsed with the connection string builder to report server and
    ''' database, e.g. "(MySQL) Server=db1, Database=sales".
    ''' </summary>
    Public Overrides Function GetInfo(ByVal [Protected] As Boolean) As String
        If [Protected] Then
            Return "(MySQL)"
        Else
            Dim scsb As New MySql.Data.MySqlClient.MySqlConnectionStringBuilder(Me.ConString)
            Return String.Format("(MySQL) Server={0}, Database={1}", scsb.Server, scsb.Database)
        End If
    End Function

    Public Overrides Function GetDbSchema() As DbSchema
        Dim ret As New DbSchema
        Using con = _GetConnection(ConString)
            con.Open()
            ' The schema name is asked from the server rather than read from the connection
            ' string. If select database() returns no row, dbname stays empty.
            Dim dbname As String = ""
            Using cmd As IDbCommand = _GetCommand(con, "select database()")
                Using dr As IDataReader = cmd.ExecuteReader()
                    If dr.Read Then
                        dbname = dr(0)
                    End If
                End Using
            End Using
            ' Backticks inside the name are doubled so that the name stays one quoted identifier,
            ' e.g. a`b becomes `a``b`.
            Using cmd As IDbCommand = _GetCommand(con, "show tables from `" + dbname.Replace("`", "``") + "`")
                Using dr As IDataReader = cmd.ExecuteReader()
                    Do While dr.Read()
                        ret.AddTable(dr(0))
                    Loop
                End Using
            End Using
            ' The table list reader is already disposed here, which matters because MySqlClient
            ' allows only one open reader per connection while these per-table commands reuse con.
            For Each tbl In ret.Tables
                Using cmd As IDbCommand = _GetCommand(con, "show columns from `" + tbl.Name.Replace("`", "``") + "`")
                    Using dr As IDataReader = cmd.ExecuteReader()
                        Do While dr.Read()
                            ' show columns returns Field and Type columns, read here by name.
                            tbl.AddCol(dr("field"), dr("type"))
                        Loop
                    End Using
                End Using
            Next
        End Using
        Return ret
    End Function

    ''' <summary>
    ''' Wraps the token in backticks exactly as given, e.g. order becomes `order`.
    ''' </summary>
    Public Overrides Function SymbolQuote(ByVal token As String) As String
        Return "`" + token + "`"
    End Function

End Class

Public Class DataProviderOracle
    Inherits DataProvider

    Public Sub New(ByVal conString As String)
        MyBase.New(conString)
    End Sub

    Protected Overrides Sub _ClearAllPools()
        Oracle.ManagedDataAccess.Client.OracleConnection.ClearAllPools()
    End Sub

    Protected Overrides Function _GetConnection(ByVal conString As String) As IDbConnection
        Return New Oracle.ManagedDataAccess.Client.OracleConnection(conString)
    End Function

    Protected Overrides Function _GetCommand(ByVal con As IDbConnection, ByVal cmdText As String) As IDbCommand
        Return New Oracle.ManagedDataAccess.Client.OracleCommand(cmdText, con)
    End Function

    Protected Overrides Function _GetDataAdapter() As IDbDataAdapter
        Return New Oracle.ManagedDataAccess.Client.OracleDataAdapter
    End Function

    Public Overrides Function GetInfo(ByVal [Protected] As Boolean) As String
        If [Protected] Then
            Return "(Oracle)"
        Else
            Dim scsb As New Oracle.ManagedDataAccess.Client.OracleConnectionStringBuilder(Me.ConString)
            Return String.Format("(Oracle) Data Source={0}, User Id={1}", scsb.DataSource, scsb.UserID)
        End If
    End Function

    Public Overrides Function GetDbSchema() As DbSchema
        Dim ret As New DbSchema
        Using con = _GetConnection(ConString)
            con.Open()
            ' USER_TAB_COLUMNS covers only objects owned by the connected user. Ordering by
            ' TABLE_NAME then COLUMN_ID keeps each table's rows together and its columns in
            ' definition order.
            Dim sql As String =
                "select * from USER_TAB_COLUMNS order by TABLE_NAME, COLUMN_ID"
            Using cmd As IDbCommand = _GetCommand(con, sql)
                Using dr = cmd.ExecuteReader
                    Do While dr.Read
                        Dim tblName As String = dr("table_name")
                        ' The first row seen for a table name creates the table, and every row,
                        ' including that first one, then appends its column through TableMap.
                        If Not ret.TableMap.ContainsKey(tblName) Then
                            ret.AddTable(tblName)
                        End If
                        ret.TableMap(tblName).AddCol(
                            dr("column_name"), dr("data_type")
                        )
                    Loop
                End Using
            End Using
        End Using
        Return ret
    End Function

    ''' <summary>
    ''' Oracle matches double-quoted identifiers case-sensitively, so the token must be spelled
    ''' exactly as stored in the catalog.
    ''' </summary>
    Public Overrides Function SymbolQuote(ByVal token As String) As String
        Return """" + token + """"
    End Function

    Public Overrides Function ToDateLiteral(ByVal d As Date) As String
        ' The 'yyyy/mm/dd' mask given to to_date must match the text that Cast.MCast.ToDateStr
        ' produces.
        Return "to_date('" & Cast.MCast.ToDateStr(d) & "','yyyy/mm/dd')"
    End Function

    Public Overrides Function ToDateTimeLiteral(ByVal d As Date) As String
        ' The hh24 mask expects 24-hour time in the string from Cast.MCast.ToDateTimeStr.
        Return "to_date('" & Cast.MCast.ToDateTimeStr(d) & "','yyyy/mm/dd hh24:mi:ss')"
    End Function

End Class

Public Class DataProviderPostgres
    Inherits DataProvider

    Public Sub New(ByVal conString As String)
        MyBase.New(conString)
    End Sub

    Protected Overrides Sub _ClearAllPools()
        Npgsql.NpgsqlConnection.ClearAllPools()
    End Sub

    Protected Overrides Function _GetConnection(ByVal conString As String) As IDbConnection
        Return New Npgsql.NpgsqlConnection(conString)
    End Function

    Protected Overrides Function _GetCommand(ByVal con As IDbConnection, ByVal cmdText As String) As IDbCommand
        Return New Npgsql.NpgsqlCommand(cmdText, con)
    End Function

    Protected Overrides Function _GetDataAdapter() As IDbDataAdapter
        Return New Npgsql.NpgsqlDataAdapter
    End Function

    Public Overrides Function GetInfo(ByVal [Protected] As Boolean) As String
        If [Protected] Then
            Return "(PostgreSQL)"
        Else
            Dim scsb As New Npgsql.NpgsqlConnectionStringBuilder(Me.ConString)
            Return String.Format("(PostgreSQL) Host={0}, Database={1}", scsb.Host, scsb.Database)
        End If
    End Function

    Public Overrides Function GetDbSchema() As DbSchema
        Dim ret As New DbSchema
        Using con = _GetConnection(ConString)
            con.Open()
            ' Only columns of the current database are read. A table is kept if
            ' pg_stat_user_tables lists it (user tables) or if it is a view in the current schema.
            ' udt_name gives the internal type name, such as int4 rather than integer.
            Dim sql As String =
                "select table_name, column_name, udt_name" &
                " from information_schema.columns where table_catalog = current_database()" &
                " And (table_name in (select relname from pg_stat_user_tables)" &
                " or table_name in (select viewname from pg_views" &
                " where schemaname = current_schema()))" &
                "order by table_name, ordinal_position"
            Using cmd As IDbCommand = _GetCommand(con, sql)
                Using dr = cmd.ExecuteReader
                    Do While dr.Read
                        Dim tblName As String = dr("table_name")
                        ' Rows arrive sorted by table, so each table is created once, on its first
                        ' row.
                        If Not ret.TableMap.ContainsKey(tblName) Then
                            ret.AddTable(tblName)
                        End If
                        ret.TableMap(tblName).AddCol(
                            dr("column_name"), dr("udt_name")
                        )
                    Loop
                End Using
            End Using
        End Using
        Return ret
    End Function

    Public Overrides Function SymbolQuote(ByVal token As String) As String
        Return """" + token + """"
    End Function

End Class

Public Class DataProviderSqlServer
    Inherits DataProvider

    Public Sub New(ByVal conString As String)
        MyBase.New(conString)
    End Sub

    Protected Overrides Sub _ClearAllPools()
        System.Data.SqlClient.SqlConnection.ClearAllPools()
    End Sub

    Protected Overrides Function _GetConnection(ByVal conString As String) As IDbConnection
        Return New System.Data.SqlClient.SqlConnection(conString)
    End Function

    Protected Overrides Function _GetCommand(ByVal con As IDbConnection, ByVal cmdText As String) As IDbCommand
        Return New System.Data.SqlClient.SqlCommand(cmdText, con)
    End Function

    Protected Overrides Function _GetDataAdapter() As IDbDataAdapter
        Return New System.Data.SqlClient.SqlDataAdapter
    End Function

    Public Overrides Function GetInfo(ByVal [Protected] As Boolean) As String
        If [Protected] Then
            Return "(SQL Server)"
        Else
            Dim scsb As New System.Data.SqlClient.SqlConnectionStringBuilder(Me.ConString)
            Return String.Format("(SQL Server) Data Source={0}, Initial Catalog={1}", scsb.DataSource, scsb.InitialCatalog)
        End If
    End Function

    Public Overrides Function GetDbSchema() As DbSchema
        Dim ret As New DbSchema
        Using con = _GetConnection(ConString)
            con.Open()
            ' In sys.objects, type 'U' marks user tables and 'V' marks views. The left joins keep
            ' the object row even when no column or type row matches. Joining on user_type_id
            ' reports alias types under their own name.
            Dim sql As String =
                "select t.name table_name, c.name col_name, ty.name type_name" &
                " from sys.objects t" &
                " left join sys.columns c" &
                " on t.object_id = c.object_id" &
                " left join sys.types ty" &
                " on ty.user_type_id = c.user_type_id" &
                " where t.type in ('U', 'V')" &
                " order by t.name, c.column_id"
            Using cmd As IDbCommand = _GetCommand(con, sql)
                Using dr = cmd.ExecuteReader
                    Do While dr.Read
                        Dim tblName As String = dr("table_name")
                        If Not ret.TableMap.ContainsKey(tblName) Then
                            ret.AddTable(tblName)
                        End If
                        ret.TableMap(tblName).AddCol(
                            dr("col_name"), dr("type_name")
                        )
                    Loop
                End Using
            End Using
        End Using
        Return ret
    End Function

    Public Overrides Function SymbolQuote(ByVal token As String) As String
        ' Square brackets are the SQL Server identifier delimiters, e.g. order becomes [order].
        Return "[" & token & "]"
    End Function

End Class
