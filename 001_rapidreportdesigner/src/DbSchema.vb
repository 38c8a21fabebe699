' Keeps a database's tables and columns both as ordered lists and as dictionaries keyed by name.
' Entries are meant to be added only through AddTable and AddCol, which keep each list and its map
' in step.
Imports Microsoft.VisualBasic
Imports System
Imports System.Collections.Generic
Imports teltarix.common

Public Class DbSchema
    Public DbType As Query.EDBType
    Public Tables As New List(Of TableSchema)
    Public TableMap As New Dictionary(Of String, TableSchema)

    Public Class TableSchema
        Public Name As String
        Public Cols As New List(Of ColSchema)
        Public ColMap As New Dictionary(Of String, ColSchema)
        Public Sub New(ByVal name As String)
            Me.Name = name
        End Sub
        Public Sub AddCol(ByVal name As String, ByVal typeName As String)
            Dim cs As New ColSchema(name, typeName)
            Cols.Add(cs)
            ' The column is added to the list before the map, so a repeated name makes
            ' Dictionary.Add throw ArgumentException after the list has already grown.
            ColMap.Add(cs.Name, cs)
        End Sub
    End Class

    Public Class ColSchema
        Public Name As String
        Public TypeName As String
        Public Sub New(ByVal name As String, ByVal typeName As String)
            Me.Name = name
            Me.TypeName = typeName
        End Sub
    End Class

    Public Sub AddTable(ByVal name As String)
        Dim t As New TableSchema(name)
        Tables.Add(t)
        ' As with AddCol, a duplicate name throws here with the table already added to Tables, and
        ' keys are compared case-sensitively.
        TableMap.Add(t.Name, t)
    End Sub
End Class
