' Abstract base factory that hands out CSQL builders opened on one shared connection factory. It
' wraps those builders in one-shot helpers for scalar reads, existence checks and statements.
' Dialect subclasses override _getSQL, the current-time SQL hooks and the import/ID hooks; without
' overrides, time comes from the local clock and GetLastID returns zero. It also keeps per-table
' caches of DataTables and ID-keyed row maps, and opens CTransaction objects, optionally validated
' by an IExclude first.
Imports teltarix.common.FrameworkSettings
Imports teltarix.common.MEnum
Imports teltarix.common.Cast
Imports System.Data

Public MustInherit Class CSQLFactory
    ''' <summary>
    ''' Every CSQL and CTransaction created here opens its connection through this factory.
    ''' </summary>
    Public ConFacotry As CConnectionFactory
    ''' <summary>
    ''' Keyed by table name; CreateCache replaces an existing entry instead of adding a second one.
    ''' </summary>
    Public TableCaches As New CSmartDictionary(Of String, DataTable)
    ''' <summary>
    ''' Per table name, a map from each row's ID value to its DataRow; it is filled only for schemas
    ''' where HasId is true.
    ''' </summary>
    Public TableCacheDictionary As New CSmartDictionary(Of String, CSmartDictionary(Of Decimal, DataRow))
    Public OrderFields As New List(Of String)
    Sub New(ByVal conFactory As CConnectionFactory)
        ConFacotry = conFactory
    End Sub
    ''' <summary>
    ''' _getSQL picks the dialect-specific builder, which is then opened on the shared connection
    ''' factory and the optional transaction. The caller owns the result and must dispose it, as the
    ''' helpers below do with Using.
    ''' </summary>
    Public Function [Get](Optional ByVal trans As CTransaction = Nothing) As CSQL
        Dim s As CSQL = _getSQL()
        s.Open(ConFacotry, trans)
        Return s
    End Function

    Protected Overridable Function _getSQL() As CSQL
        Return New CSQL()
    End Function

    Public Function GetValue(ByVal ParamArray v() As Object) As Object
        Return _GetValue(Nothing, v)
    End Function

    Public Function GetValue(ByVal trans As CTransaction, ByVal ParamArray v() As Object) As Object
        Return _GetValue(trans, v)
    End Function

    ''' <summary>
    ''' Returns column 0 of the first row, with a database null mapped through NullToNothing. A
    ''' query that returns no rows gives Nothing.
    ''' </summary>
    Private Function _GetValue(ByVal trans As CTransaction, ByVal ParamArray v() As Object) As Object
        Using sql As CSQL = [Get](trans)
            sql.Add(v)
            Using r As IDataReader = sql.GetReader()
                If r.Read() Then
                    Return MCast.NullToNothing(r(0))
                End If
            End Using
        End Using
        Return Nothing
    End Function

    Public Function IsExist(ByVal ParamArray v() As Object) As Boolean
        Return _IsExist(Nothing, v)
    End Function

    Public Function IsExist(ByVal trans As CTransaction, ByVal ParamArray v() As Object) As Boolean
        Return _IsExist(trans, v)
    End Function

    ''' <summary>
    ''' True as soon as the reader yields one row, whatever that row contains; column values are
    ''' never read.
    ''' </summary>
    Private Function _IsExist(ByVal trans As CTransaction, ByVal ParamArray v() As Object) As Boolean
        Using sql As CSQL = [Get](trans)
            sql.Add(v)
            Using r As IDataReader = sql.GetReader()
                If r.Read() Then
                    Return True
                End If
            End Using
        End Using
        Return False
    End Function

    Public Sub Execute(ByVal trans As CTransaction, ByVal ParamArray v() As Object)
        Using sql As CSQL = [Get](trans)
            sql.Add(v)
            sql.Execute()
        End Using
    End Sub

    ''' <summary>
    ''' Each Get* time helper reads the same current time from _getDateTime and normalizes it
    ''' through CValue.Regularize for the named value type.
    ''' </summary>
    Public Function GetDate(Optional ByVal trans As CTransaction = Nothing) As Date
        Return CValue.Regularize(_getDateTime(trans), EValueType.DATE)
    End Function
    Public Function GetDateTime(Optional ByVal trans As CTransaction = Nothing) As Date
        Return CValue.Regularize(_getDateTime(trans), EValueType.DATETIME)
    End Function
    Public Function GetDateMinute(Optional ByVal trans As CTransaction = Nothing) As Date
        Return CValue.Regularize(_getDateTime(trans), EValueType.DATEMINUTE)
    End Function
    Public Function GetMonth(Optional ByVal trans As CTransaction = Nothing) As Date
        Return CValue.Regularize(_getDateTime(trans), EValueType.MONTH)
    End Function
    Public Function GetYear(Optional ByVal trans As CTransaction = Nothing) As Date
        Return CValue.Regularize(_getDateTime(trans), EValueType.YEAR)
    End Function
    Public Function GetTime(Optional ByVal trans As CTransaction = Nothing) As Date
        Return CValue.Regularize(_getDateTime(trans), EValueType.TIME)
    End Function
    Public Function GetMinute(Optional ByVal trans As CTransaction = Nothing) As Date
        Return CValue.Regularize(_getDateTime(trans), EValueType.MINUTE)
    End Function
    ''' <summary>
    ''' If the dialect supplies an inline expression such as now(), it is returned as a raw SQL
    ''' value, so the database evaluates it when the statement runs. Otherwise the local time at
    ''' this call is embedded as a datetime value.
    ''' </summary>
    Public Function GetDateTimeSQLValue() As IValue
        If String.IsNullOrEmpty(_getDateTimeSQL()) Then
            Return ToDateTimeValue(Now)
        Else
            Return Cast.MCast.ToSQLValue(_getDateTimeSQL())
        End If
    End Function
    ''' <summary>
    ''' With a select query, such as "select now()", the time comes from the database, inside the
    ''' given transaction when there is one; otherwise the local clock is used.
    ''' </summary>
    Private Function _getDateTime(ByVal trans As CTransaction) As DateTime
        If String.IsNullOrEmpty(_getSelectDateTimeSQL()) Then
            Return Now
        Else
            Return GetValue(trans, _getSelectDateTimeSQL())
        End If
    End Function
    Protected Overridable Function _getSelectDateTimeSQL() As String
        Return Nothing
    End Function
    Protected Overridable Function _getDateTimeSQL() As String
        Return Nothing
    End Function
    ''' <summary>
    ''' Execute this method right after InsertSQL.
    ''' </summary>
    Public Overridable Function GetLastID(ByVal trans As CTransaction) As Decimal
        Return Decimal.Zero
    End Function

    ''' <summary>
    ''' INSERT delegates to GetLastID, so it must be called right after the insert on the same
    ''' transaction. UPDATE returns the ID recorded on the transaction. NONE, or any other type,
    ''' throws.
    ''' </summary>
    Public Function [GetLastMergeId](ByVal trans As CTransaction) As Decimal
        Select Case trans.LastMergeType
            Case EMergeType.INSERT
                Return GetLastID(trans)
            Case EMergeType.UPDATE
                Return trans.LastUpdateID
            Case Else
                Throw New InvalidOperationException("Merge operation isnot executed yet.")
        End Select
    End Function

    Public Function GetLastMergeType(ByVal trans As CTransaction) As EMergeType
        Return trans.LastMergeType
    End Function

    Public Overridable Sub InitDML(ByVal dml As CDBTableDML)
        ' null operation
    End Sub
    ''' <summary>
    ''' exec before loading dml.
    ''' @param schemaDesc 
    ''' key=table name
    ''' value= default value '0', '1', etc
    ''' </summary>
    Public Overridable Sub BeforeImport(ByVal trans As CTransaction, ByVal schemaDesc As Hashtable)
        ' null operation
    End Sub

    Public Overridable Sub AfterImport(ByVal trans As CTransaction, ByVal schemaDesc As Hashtable)
        ' null operation
    End Sub
    Public Overridable Sub BeforeSetId(ByVal trans As CTransaction, ByVal tableName As String, ByVal fieldName As String)

    End Sub

    Public Overridable Sub ResetAutoId(ByVal trans As CTransaction, ByVal tableName As String, ByVal fieldName As String)

    End Sub
    ''' <summary>
    ''' Both caches for the table are cleared before the new DataTable is stored, so a stale ID map
    ''' never outlives its table. Rows are keyed by their ID column.
    ''' </summary>
    Public Sub CreateCache(ByVal tableSchema As CDBTableSchema, ByVal dataTable As DataTable)
        If TableCaches.ContainsKey(tableSchema.TableName) Then
            TableCaches.Remove(tableSchema.TableName)
        End If
        If TableCacheDictionary.ContainsKey(tableSchema.TableName) Then
            TableCacheDictionary.Remove(tableSchema.TableName)
        End If
        TableCaches.Add(tableSchema.TableName, dataTable)

        If tableSchema.HasId Then
            Dim dictionary As New CSmartDictionary(Of Decimal, DataRow)

            For Each r As DataRow In TableCaches(tableSchema.TableName).Rows
                dictionary.Add(r("ID"), r)
            Next
            TableCacheDictionary.Add(tableSchema.TableName, dictionary)
        End If
    End Sub
    ''' <summary>
    ''' Loads the whole table through the schema's select statement and caches the first table of
    ''' the resulting DataSet.
    ''' </summary>
    Public Sub CreateCache(ByVal tableSchema As CDBTableSchema)
        Using sql As CSQL = tableSchema._DML(False).SelectSQL
            CreateCache(tableSchema, sql.GetDataSet.Tables(0))
        End Using
    End Sub
    Public Function BeginTransaction() As CTransaction
        Return New CTransaction(ConFacotry)
    End Function
    Public Function BeginTransaction(ByVal isolationLevel As System.Data.IsolationLevel) As CTransaction
        Return New CTransaction(ConFacotry, isolationLevel)
    End Function
    ''' <summary>
    ''' The isolation level comes from the exclude, and ValidateSerialNumber runs inside the new
    ''' transaction. On failure, disposing the transaction rolls it back and closes the connection
    ''' before the rethrow. The exclude is attached only after validation succeeds, so Commit then
    ''' updates its serial.
    ''' </summary>
    Public Function BeginTransaction(ByVal exclude As IExclude) As CTransaction
        Dim trans As CTransaction = Nothing
        If exclude IsNot Nothing Then
            trans = New CTransaction(ConFacotry, exclude.IsolationLevel)
            Try
                exclude.ValidateSerialNumber(trans)
            Catch ex As Exception
                trans.Dispose()
                Throw ex
            End Try
            trans.Exclude = exclude
        Else
            trans = New CTransaction(ConFacotry)
        End If
        Return trans
    End Function
    ''' <summary>
    ''' The base returns Nothing, so BeginTransaction(Exclude(...)) falls back to a plain
    ''' transaction.
    ''' </summary>
    Public Overridable Function Exclude(ByVal ParamArray inputOrDMLs() As Object) As IExclude
        Return Nothing
    End Function
    ''' <summary>
    ''' The arguments joined by a CSQL of this factory, as a value of SQL type (see MCast).
    ''' </summary>
    Public Function ToSQLValue(ByVal ParamArray v() As Object) As IValue
        Return Cast.MCast.ToSQLValue(Me, v)
    End Function

End Class
