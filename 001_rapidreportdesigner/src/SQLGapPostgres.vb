' Collects the columns of the current PostgreSQL database's user tables and its current-schema
' views from information_schema in one ordered query. Rows are grouped under their table as they
' arrive, with columns in ordinal order. Any failure returns Nothing, and identifiers are
' double-quoted.
Imports System.Data
Imports teltarix.common

Public Class SQLGapPostgres
    Inherits SQLGap

    Public Overrides Function GetDbSchema(ByVal dp As DataProvider) As DbSchema
        Try
            Dim schema As New DbSchema()
            Using c As IDbConnection = dp.GetConnection(dp.ConString)
                c.Open()
                ' udt_name gives PostgreSQL's internal type name, such as int4, rather than the
                ' SQL-standard spelling. The subselects limit results to user tables and views.
                Dim sql As String = "select table_name, column_name, udt_name from information_schema.columns where table_catalog = current_database() And (table_name in (select relname from pg_stat_user_tables) or table_name in (select viewname from pg_views where schemaname = current_schema()))order by table_name, ordinal_position"
                Using cmd As IDbCommand = dp.GetCommand(c, sql)
                    Using r As IDataReader = cmd.ExecuteReader()
                        While r.Read()
                            Dim tableName As String = CType(r("table_name"), String)
                            ' Each table has one row per column, so the table is created only on
                            ' its first row.
                            If Not schema.TableMap.ContainsKey(tableName) Then
                                schema.AddTable(tableName)
                            End If
                            Dim t As DbSchema.TableSchema = schema.TableMap(tableName)
                            t.AddCol(CType(r("column_name"), String), CType(r("udt_name"), String))
                        End While
                    End Using
                End Using
            End Using
            Return schema
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Overrides Function SymbolQuote(ByVal token As String) As String
        Return """" & token & """"
    End Function
End Class
