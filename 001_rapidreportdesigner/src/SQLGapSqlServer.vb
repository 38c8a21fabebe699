' Reads user tables and views from SQL Server's sys catalog views in one query and groups each
' column under its table. Any failure returns Nothing, and identifiers are bracket-quoted.
Imports System.Data
Imports teltarix.common

Public Class SQLGapSqlServer
    Inherits SQLGap

    Public Overrides Function GetDbSchema(ByVal dp As DataProvider) As DbSchema
        Try
            Dim schema As New DbSchema()
            Using c As IDbConnection = dp.GetConnection(dp.ConString)
                c.Open()
                ' Type U is a user table and V a view. Joining sys.types on user_type_id names
                ' user-defined types by their own name, and ordering by column_id keeps declared
                ' column order.
                Dim sql As String = "select t.name table_name, c.name col_name, ty.name type_name from sys.objects t left join sys.columns c on t.object_id = c.object_id left join sys.types ty on ty.user_type_id = c.user_type_id where t.type in ('U', 'V') order by t.name, c.column_id"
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
                            t.AddCol(CType(r("col_name"), String), CType(r("type_name"), String))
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
        ' Brackets quote the token as given, e.g. Order Lines becomes [Order Lines].
        Return "[" & token & "]"
    End Function
End Class
