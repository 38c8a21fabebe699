' Builds the schema for the connected user's own tables from USER_TAB_COLUMNS in a single query. A
' table is created the first time its name appears, and its columns are appended in row order.
' Identifiers are double-quoted, and dates become to_date calls with an explicit format mask. Any
' failure returns Nothing.
Imports System.Data
Imports teltarix.common

Public Class SQLGapOracle
    Inherits SQLGap

    Public Overrides Function GetDbSchema(ByVal dp As DataProvider) As DbSchema
        Try
            Dim schema As New DbSchema()
            Using c As IDbConnection = dp.GetConnection(dp.ConString)
                c.Open()
                ' Ordering by table and COLUMN_ID keeps each table's Cols in declared column
                ' order.
                Dim sql As String = "select * from USER_TAB_COLUMNS order by TABLE_NAME, COLUMN_ID"
                Using cmd As IDbCommand = dp.GetCommand(c, sql)
                    Using r As IDataReader = cmd.ExecuteReader()
                        While r.Read()
                            Dim tableName As String = CType(r("table_name"), String)
                            ' A table has one row per column, and AddTable would throw on that
                            ' table's second row without this check.
                            If Not schema.TableMap.ContainsKey(tableName) Then
                                schema.AddTable(tableName)
                            End If
                            Dim t As DbSchema.TableSchema = schema.TableMap(tableName)
                            t.AddCol(CType(r("column_name"), String), CType(r("data_type"), String))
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

    Public Overrides Function ToDateLiteral(ByVal d As DateTime) As String
        ' The mask tells Oracle how to parse the text, so it must match the layout ToDateStr
        ' produces.
        Return "to_date('" & Cast.MCast.ToDateStr(d) & "','yyyy/mm/dd')"
    End Function

    Public Overrides Function ToDateTimeLiteral(ByVal d As Date) As String
        ' hh24 parses hours from 0 to 23, so no AM/PM marker is expected in the text.
        Return "to_date('" & Cast.MCast.ToDateTimeStr(d) & "','yyyy/mm/dd hh24:mi:ss')"
    End Function
End Class
