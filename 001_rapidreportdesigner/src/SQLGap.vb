' Base for per-database SQL dialect helpers. Subclasses read a schema and quote identifiers, and
' the shared methods build aliases, column references and literals from those two hooks.
' GetInstance picks the subclass from the database type and falls back to the MySQL dialect for
' any type not listed. Literal building goes through Quote and the date overrides, so the same
' call gives dialect-specific text.
Imports System
Imports System.Data
Imports teltarix.common

Public MustInherit Class SQLGap
    Public MustOverride Function GetDbSchema(ByVal dp As DataProvider) As DbSchema

    Public MustOverride Function SymbolQuote(ByVal symbol As String) As String

    Public Shared Function GetInstance(ByVal dbType As Query.EDBType) As SQLGap
        Select Case dbType
            Case Query.EDBType.POSTGRES
                Return New SQLGapPostgres()
            Case Query.EDBType.ORACLE
                Return New SQLGapOracle()
            Case Query.EDBType.SQLSERVER
                Return New SQLGapSqlServer()
            Case Else
                Return New SQLGapMySql()
        End Select
    End Function

    ''' <summary>
    ''' The alias and column are first combined by Query.GetAliasColName and then quoted as a single
    ''' identifier, whereas GetAliasColRef quotes each part separately, e.g. alias t and column id
    ''' on SQL Server give [t].[id].
    ''' </summary>
    Public Function GetQuotedAliasColName(ByVal [alias] As String, ByVal colName As String) As String
        Return SymbolQuote(Query.GetAliasColName([alias], colName))
    End Function

    Public Function GetAliasColRef(ByVal [alias] As String, ByVal colName As String) As String
        Return SymbolQuote([alias]) & "." & SymbolQuote(colName)
    End Function

    ''' <summary>
    ''' Embedded single quotes are doubled so the value stays one string literal: O'Brien becomes
    ''' 'O''Brien'.
    ''' </summary>
    Public Overridable Function Quote(ByVal v As String) As String
        Return "'" & Replace(v, "'", "''") & "'"
    End Function

    Public Overridable Function ToDateLiteral(ByVal d As Date) As String
        Return Quote(Cast.MCast.ToDateStr(d))
    End Function

    Public Overridable Function ToDateTimeLiteral(ByVal d As Date) As String
        Return Quote(Cast.MCast.ToDateTimeStr(d))
    End Function

    ''' <summary>
    ''' DATE values go through ToDateLiteral only, so any time part is not written. Types other than
    ''' STRING and DATE use ToString, and a Nothing value there throws NullReferenceException.
    ''' </summary>
    Public Function ToLiteral(ByVal type As Fetch.EType, ByVal v As Object) As String
        Select Case type
            Case Fetch.EType.STRING
                Return Quote(CType(v, String))
            Case Fetch.EType.DATE
                Return ToDateLiteral(CType(v, Date))
            Case Else
                Return v.ToString()
        End Select
    End Function
End Class
