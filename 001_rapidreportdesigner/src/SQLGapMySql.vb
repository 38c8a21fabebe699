' Reads the current MySQL database's tables and their columns over one connection. It first asks
' for the database name, then lists the tables, and then runs one column query per table. Any
' exception along the way makes the method return Nothing instead of a partial schema.
Imports System
Imports System.Data
Imports teltarix.common

Public Class SQLGapMySql
    Inherits SQLGap

    Public Overrides Function GetDbSchema(ByVal dp As DataProvider) As DbSchema
        Try
            Dim schema As New DbSchema()
            Using c As IDbConnection = dp.GetConnection(dp.ConString)
                c.Open()
                Dim dbName As String = ""
                Using cmd As IDbCommand = dp.GetCommand(c, "select database()")
                    Using r As IDataReader = cmd.ExecuteReader()
                        If r.Read() Then
                            ' select database() gives NULL when no database is selected, and
                            ' casting DBNull to String throws, which ends in the Nothing return.
                            dbName = CType(r(0), String)
                        End If
                    End Using
                End Using

                ' Backticks inside the name are doubled so it stays a single quoted identifier:
                ' a`b becomes `a``b`.
                Using cmd As IDbCommand = dp.GetCommand(c, "show tables from `" & Replace(dbName, "`", "``") & "`")
                    Using r As IDataReader = cmd.ExecuteReader()
                        While r.Read()
                            schema.AddTable(CType(r(0), String))
                        End While
                    End Using
                End Using

                ' The column queries run only after the table reader has been closed by its Using
                ' block, so each command reuses the same open connection without an active reader.
                For Each t As DbSchema.TableSchema In schema.Tables
                    Using cmd As IDbCommand = dp.GetCommand(c, "show columns from `" & Replace(t.Name, "`", "``") & "`")
                        Using r As IDataReader = cmd.ExecuteReader()
                            While r.Read()
                                ' SHOW COLUMNS returns the name in field and the full declared
                                ' type text, such as varchar(20), in type.
                                t.AddCol(CType(r("field"), String), CType(r("type"), String))
                            End While
                        End Using
                    End Using
                Next
            End Using
            Return schema
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Overrides Function SymbolQuote(ByVal token As String) As String
        Return "`" & token & "`"
    End Function
End Class
