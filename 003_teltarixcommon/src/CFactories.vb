' Supplies the PostgreSQL, SQL Server and Oracle variants of the CSQLFactory/CSQL pair. Each
' factory overrides _getSQL to hand out its own builder with the factory's flag copied in, and
' also supplies the current-timestamp SQL, last-inserted-id lookup and auto-id resynchronisation
' after an import. Each factory's nested CExclude collects IInput and CDBTableDML objects and sets
' the transaction isolation level. It then re-reads every held row's serial number, turning a
' vanished row, a changed serial or a dialect-specific lock or serialization error into an
' ERR_EXCLUDE validation exception. On Oracle, auto-id fields draw their value from a sequence and
' store it on the transaction, so GetLastID only works after that value was read in the same
' transaction.
Imports PostgreSQL = teltarix.common.CPgSQLFactory
Imports Oracle = teltarix.common.COracleSQLFactory
Imports SqlServer = teltarix.common.CSqlSQLFactory
Imports System.Text.RegularExpressions

''' <summary>
''' Equals to normal SQL factory
''' </summary>
Public Class CPgSQLFactory
    Inherits CSQLFactory

    ''' <summary>
    ''' Copied into every CPgSQL this factory builds; the one-argument constructor sets it to True.
    ''' </summary>
    Public EscapeBackslash As Boolean
    Sub New(conFactory As CConnectionFactory, escapeFlag As Boolean)
        MyBase.New(conFactory)
        Me.EscapeBackslash = escapeFlag
    End Sub
    Sub New(conFactory As CConnectionFactory)
        Me.New(conFactory, True)
    End Sub

    Protected Overrides Function _getSQL() As CSQL
        Return New CPgSQL(EscapeBackslash)
    End Function

    Protected Overrides Function _getSelectDateTimeSQL() As String
        Return "select current_timestamp"
    End Function

    Protected Overrides Function _getDateTimeSQL() As String
        Return "current_timestamp"
    End Function

    Public Overrides Function GetLastID(ByVal trans As CTransaction) As Decimal
        ' lastval returns the value most recently produced by any sequence in the current session,
        ' not per table, so it must run on the same connection right after the insert.
        Return GetValue(trans, "select lastval()")
    End Function

    Public Overrides Sub AfterImport(ByVal trans As CTransaction, ByVal schemaDesc As Hashtable)
        ' schemaDesc("field") must enumerate Hashtables carrying "isautoid" and "name"; unlike the
        ' SQL Server factory, every auto-id field is reset, not just the first one.
        For Each desc As Hashtable In schemaDesc("field")
            If desc("isautoid") Then
                Me.ResetAutoId(trans, schemaDesc("name"), desc("name"))
            End If
        Next
    End Sub

    Public Overrides Sub ResetAutoId(ByVal trans As CTransaction, ByVal tableName As String, ByVal fieldName As String)
        Dim maxId As Decimal = GetValue(trans, "select max(", CSQL.Q(fieldName), ") as _ID from ", CSQL.Q(tableName))
        ' The name is built as table_field_seq, PostgreSQL's default name for a serial column's
        ' sequence. Quotes are doubled because the name sits inside a string literal. With the
        ' false flag, the next nextval returns exactly the given value, so a max of 5 makes the
        ' next id 6.
        Execute(trans, "select setval('" + If(tableName, "").Replace("'", "''") & "_" & If(fieldName, "").Replace("'", "''") & "_seq', " + CStr(maxId + 1) + ", false)")
    End Sub

    ''' <summary>
    ''' Arguments that are neither IInput nor CDBTableDML are silently skipped.
    ''' </summary>
    Public Overrides Function Exclude(ParamArray inputOrDMLs() As Object) As IExclude
        Dim excludeObj As New CExclude()

        For Each param As Object In inputOrDMLs
            If TypeOf param Is IInput Then
                excludeObj.Add(DirectCast(param, IInput))
            ElseIf TypeOf param Is CDBTableDML Then
                excludeObj.Add(DirectCast(param, CDBTableDML))
            End If
        Next

        Return excludeObj
    End Function

    Public Class CExclude
        Inherits CExcludeBase

        Sub New()
            MyBase.New()
        End Sub
        Public Overrides Function IsolationLevel() As IsolationLevel
            ' Serializable makes conflicting concurrent transactions fail with a serialization
            ' error rather than interleave; that failure is translated in ValidateSerialNumber.
            Return Data.IsolationLevel.Serializable
        End Function

        Public Overrides Sub ValidateSerialNumber(ByVal trans As CTransaction)
            Try
                ' Each holder pairs a DML with the serial number captured when its row was first
                ' read.
                For Each dsh As CSerialHolder In serialHolders
                    Using _Sql As CSQL = dsh.DML.TableSchema.SqlFactory.Get(trans)
                        ' On CPgSQL this appends FOR UPDATE when a transaction is given, so the
                        ' row stays locked until commit or rollback.
                        _Sql.SetSelectSerialNumberCommand(dsh.DML, trans)
                        Using dr As IDataReader = _Sql.GetReader()
                            If dr.Read Then
                                ' A different serial means another writer changed the row after it
                                ' was read.
                                If Not Cast.NullToNothing(dr.Item(FrameworkSettings.SerialFieldName)) = dsh.SerialNumber Then
                                    Throw CValidateException.Get(CommonMessage.ERR_EXCLUDE, CauseInput, Nothing)
                                End If
                            Else
                                ' No row means the record was deleted after it was read.
                                Throw CValidateException.Get(CommonMessage.ERR_EXCLUDE, CauseInput, Nothing)
                            End If
                        End Using
                    End Using
                Next
            Catch ex As Exception
                ' SQLSTATE 40001 is PostgreSQL's serialization_failure; it becomes the same
                ' ERR_EXCLUDE error. Validation exceptions thrown inside the loop also reach this
                ' handler and go out through the Else branch.
                If ex.Message.StartsWith("ERROR: 40001") Then
                    Throw CValidateException.Get(CommonMessage.ERR_EXCLUDE, CauseInput, Nothing)
                Else
                    Throw ex
                End If
            End Try
        End Sub
        ''' <summary>
        ''' Left empty, so no execute exception is translated for PostgreSQL.
        ''' </summary>
        Public Overrides Sub DealExecuteException(ByVal ex As System.Exception)

        End Sub
    End Class

End Class

Public Class CPgSQL
    Inherits teltarix.common.CSQL

    ''' <summary>
    ''' Controls whether Sanitize doubles backslashes after the base sanitising.
    ''' </summary>
    Public EscapeBackslash As Boolean
    Sub New(escapeFlag As Boolean)
        MyBase.New()
        Me.EscapeBackslash = escapeFlag
    End Sub

    Protected Overrides Function _ToSql(ByVal v As Object, ByVal type As MEnum.EValueType) As String
        Select Case type
            ' Booleans become PostgreSQL's TRUE/FALSE literals; every other type uses the base
            ' rendering.
            Case MEnum.EValueType.BOOL
                If CBool(v) Then
                    Return "TRUE"
                Else
                    Return "FALSE"
                End If
            Case Else
                Return MyBase._ToSql(v, type)
        End Select
    End Function

    Public Overrides Function Sanitize(ByVal v As String) As String
        If EscapeBackslash Then
            ' In .NET replacement strings a backslash is literal, so each single backslash becomes
            ' two: a\b turns into a\\b. This keeps it literal where string literals treat
            ' backslash as an escape.
            Return Regex.Replace(MyBase.Sanitize(v), "\\", "\\")
        Else
            Return MyBase.Sanitize(v)
        End If
    End Function


    Public Overrides Sub SetSelectSerialNumberCommand(ByVal dml As CDBTableDML, ByVal trans As CTransaction)
        MyBase.SetSelectSerialNumberCommand(dml, trans)
        If Not trans Is Nothing Then
            ' FOR UPDATE is added only inside a transaction, because a row lock taken without one
            ' would not outlast the statement.
            Add("FOR UPDATE")
        End If
    End Sub
End Class

Public Class CSqlSQL
    Inherits teltarix.common.CSQL

    ''' <summary>
    ''' Set by CSqlSQLFactory through the object initializer in _getSQL.
    ''' </summary>
    Public NChar As Boolean
    Sub New()
        MyBase.New()
    End Sub

    Protected Overrides Function _ToSql(ByVal v As Object, ByVal type As MEnum.EValueType) As String
        ' Non-null string values are sanitised and quoted here. With NChar on, 'abc' becomes
        ' N'abc', a Unicode literal. Null values and other types go to the base rendering.
        If (v IsNot Nothing And type = MEnum.EValueType.STRING) Then
            Dim sqlString As String = Quote(Sanitize(CStr(v)))
            If NChar Then
                Return "N" & sqlString
            Else
                Return sqlString
            End If
        Else
            Return MyBase._ToSql(v, type)
        End If
    End Function

    Protected Overrides Function _FieldQuote(ByVal symbol As String) As String
        ' SQL Server quotes identifiers with square brackets, so name becomes [name].
        Return "[" & symbol & "]"
    End Function

    Protected Overrides Function _Param(ByVal paramName As String) As String
        ' Named parameters use SQL Server's @ prefix, so id becomes @id.
        Return "@" & paramName
    End Function

    Protected Overrides Function _BetweenDateEndField(ByVal fieldname As String) As String
        ' The end-of-range field of a BETWEEN on dates is wrapped in convert(datetime, ...) for
        ' the comparison.
        Return "convert(datetime, " + FieldQuote(fieldname) + ")"
    End Function
End Class

Public Class CSqlSQLFactory
    Inherits CSQLFactory

    Public NChar As Boolean = False
    Sub New(conFactory As CConnectionFactory)
        Me.New(conFactory, False)
    End Sub
    Sub New(conFactory As CConnectionFactory, ncharFlag As Boolean)
        MyBase.New(conFactory)
        NChar = ncharFlag
    End Sub

    Protected Overrides Function _getSQL() As CSQL
        Return New CSqlSQL() With {.NChar = Me.NChar}
    End Function

    Protected Overrides Function _getSelectDateTimeSQL() As String
        Return "select current_timestamp"
    End Function

    Protected Overrides Function _getDateTimeSQL() As String
        Return "current_timestamp"
    End Function

    Public Overrides Function GetLastID(ByVal trans As CTransaction) As Decimal
        ' @@IDENTITY is the last identity generated in the session on any table, including inserts
        ' made by triggers.
        Return GetValue(trans, "select @@IDENTITY")
    End Function

    ''' <summary>
    ''' SQL Server allows one identity column per table, so only the first auto-id field is handled.
    ''' IDENTITY_INSERT is switched on so imported rows keep their explicit ids.
    ''' </summary>
    Public Overrides Sub BeforeImport(ByVal trans As CTransaction, ByVal schemaDesc As Hashtable)
        For Each desc As Hashtable In schemaDesc("field")
            If desc("isautoid") Then
                Me.BeforeSetId(trans, schemaDesc("name"), desc("name"))
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Pairs with BeforeImport; only the first auto-id field is handled, matching the one identity
    ''' column a table may have.
    ''' </summary>
    Public Overrides Sub AfterImport(ByVal trans As CTransaction, ByVal schemaDesc As Hashtable)
        For Each desc As Hashtable In schemaDesc("field")
            If desc("isautoid") Then
                Me.ResetAutoId(trans, schemaDesc("name"), desc("name"))
                Exit For
            End If
        Next
    End Sub

    Public Overrides Sub BeforeSetId(ByVal trans As CTransaction, ByVal tableName As String, ByVal fieldName As String)
        ' Only one table per session can have IDENTITY_INSERT ON at a time, so each call must be
        ' followed by ResetAutoId before another table is imported.
        Execute(trans, "SET IDENTITY_INSERT", CSQL.Q(tableName), "ON")
    End Sub

    Public Overrides Sub ResetAutoId(ByVal trans As CTransaction, ByVal tableName As String, ByVal fieldName As String)
        Execute(trans, "SET IDENTITY_INSERT", CSQL.Q(tableName), "OFF")
        Dim maxId As Decimal = GetValue(trans, "select max(", CSQL.Q(fieldName), ") as _ID from", CSQL.Q(tableName))
        ' DBCC CHECKIDENT with only a table name raises the identity's current value to the
        ' column's maximum when it has fallen behind. This keeps new inserts from colliding with
        ' imported ids.
        Execute(trans, "dbcc checkident ('" + If(tableName, "").Replace("'", "''") + "')")
    End Sub

    Public Overrides Function Exclude(ParamArray inputOrDMLs() As Object) As IExclude
        Dim excludeObj As New CExclude()

        For Each param As Object In inputOrDMLs
            If TypeOf param Is IInput Then
                excludeObj.Add(DirectCast(param, IInput))
            ElseIf TypeOf param Is CDBTableDML Then
                excludeObj.Add(DirectCast(param, CDBTableDML))
            End If
        Next

        Return excludeObj
    End Function

    Public Class CExclude
        Inherits CExcludeBase

        Sub New()
            MyBase.New()
        End Sub

        Public Overrides Function IsolationLevel() As IsolationLevel
            ' RepeatableRead keeps shared locks on the rows read until commit. Competing writers
            ' therefore block or deadlock instead of overwriting silently.
            Return Data.IsolationLevel.RepeatableRead
        End Function

        Public Overrides Sub ValidateSerialNumber(ByVal trans As CTransaction)
            ' There is no Try here; SQL Server deadlocks are translated in DealExecuteException
            ' instead.
            For Each dsh As CSerialHolder In serialHolders
                Using _Sql As CSQL = dsh.DML.TableSchema.SqlFactory.Get(trans)
                    _Sql.SetSelectSerialNumberCommand(dsh.DML, trans)
                    Using dr As IDataReader = _Sql.GetReader()
                        If dr.Read Then
                            If Not Cast.NullToNothing(dr.Item(FrameworkSettings.SerialFieldName)) = dsh.SerialNumber Then
                                Throw CValidateException.Get(CommonMessage.ERR_EXCLUDE, CauseInput, Nothing)
                            End If
                        Else
                            Throw CValidateException.Get(CommonMessage.ERR_EXCLUDE, CauseInput, Nothing)
                        End If
                    End Using
                End Using
            Next
        End Sub

        Public Overrides Sub DealExecuteException(ByVal ex As System.Exception)
            ' SqlException fills Data with "HelpLink.EvtID", and 1205 is SQL Server's
            ' deadlock-victim error number. Any other exception returns without throwing, leaving
            ' the decision to the caller.
            If ex.Data.Contains("HelpLink.EvtID") Then
                If ex.Data("HelpLink.EvtID").Equals("1205") Then
                    Throw CValidateException.Get(CommonMessage.ERR_EXCLUDE, CauseInput, Nothing)
                End If
            End If
        End Sub
    End Class
End Class

Public Class COracleSQLFactory
    Inherits CSQLFactory

    ''' <summary>
    ''' Copied into every COracleSQL that _getSQL builds.
    ''' </summary>
    Public NChar As Boolean = False
    Sub New(conFactory As CConnectionFactory)
        Me.New(conFactory, False)
    End Sub
    Sub New(conFactory As CConnectionFactory, ncharFlag As Boolean)
        MyBase.New(conFactory)
        NChar = ncharFlag
    End Sub

    Protected Overrides Function _getSQL() As CSQL
        Return New COracleSQL() With {.NChar = Me.NChar}
    End Function

    Protected Overrides Function _getSelectDateTimeSQL() As String
        ' Oracle requires a FROM clause, so the single-row dual table is used.
        Return "select sysdate from dual"
    End Function

    Protected Overrides Function _getDateTimeSQL() As String
        Return "sysdate"
    End Function

    Public Overrides Sub InitDML(ByVal dml As CDBTableDML)
        ' Each auto-id field gets a CSequenceValue in place of a plain value, so its id is taken
        ' from the sequence when the DML reads the field.
        For Each fieldname As String In dml.TableSchema.FieldNames
            If dml.TableSchema.Schemas(fieldname).IsAutoId Then
                dml(fieldname) = New CSequenceValue(dml.TableSchema.SqlFactory, dml.TableSchema.Schemas(fieldname))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Value object for an Oracle auto-id field. It always reports itself as non-null and ignores
    ''' Clear and Set, so the field's value comes only from its sequence.
    ''' </summary>
    Public Class CSequenceValue
        Implements IValue
        Private _SqlFactory As CSQLFactory
        Private _Schema As CInputSchema

        Public Sub New(_SqlFactory As CSQLFactory, _Format As CInputSchema)
            Me._SqlFactory = _SqlFactory
            Me._Schema = _Format

        End Sub
        Public Function IsNull(Optional trans As CTransaction = Nothing) As Boolean Implements IValue.IsNull
            Return False
        End Function

        Public Function ValueType() As MEnum.EValueType Implements IValue.ValueType
            Return _Schema.ValueType
        End Function

        Public Sub Clear(Optional trans As CTransaction = Nothing) Implements IValue.Clear
            Return
        End Sub

        Public Function DefaultValue() As Object Implements IValue.DefaultValue
            Return Nothing
        End Function

        Public Property Value(Optional trans As CTransaction = Nothing) As Object Implements IValue.Value
            Get
                ' Every Get calls nextval, so reading Value twice uses up two ids. trans must be
                ' supplied despite being Optional, because the fetched id is stored on it for
                ' GetLastID.
                trans.LastInsertID = _SqlFactory.GetValue("select", """" & Me._Schema.TableSchema.TableName & "_" & Me._Schema.FieldName & "_SEQ"".nextval from dual")
                Return trans.LastInsertID
            End Get
            Set(ByVal value As Object)
                ' Do nothing
            End Set
        End Property
    End Class

    Public Overrides Function GetLastID(ByVal trans As CTransaction) As Decimal
        ' Returns the id that the last CSequenceValue read stored on this transaction.
        Return trans.LastInsertID
    End Function

    Public Overrides Sub AfterImport(ByVal trans As CTransaction, ByVal schemaDesc As Hashtable)
        For Each desc As Hashtable In schemaDesc("field")
            If desc("isautoid") Then
                Me.ResetAutoId(trans, schemaDesc("name"), desc("name"))
            End If
        Next
    End Sub

    Public Overrides Sub ResetAutoId(ByVal trans As CTransaction, ByVal tableName As String, ByVal fieldName As String)
        ' An Oracle sequence cannot be set directly, so it is dropped and recreated.
        Dim maxId As Decimal = GetValue(trans, "select max(", CSQL.Q(fieldName), ") from ", CSQL.Q(tableName))
        Execute(trans, "drop sequence ", CSQL.Q(tableName & "_" & fieldName & "_SEQ"))
        ' & binds looser than +, so maxId + 1 is computed first: a max of 41 gives start with 42.
        Execute(trans, "create sequence ", CSQL.Q(tableName & "_" & fieldName & "_SEQ"), "start with " & maxId + 1)
    End Sub


    ''' <summary>
    ''' Arguments of any other type are ignored.
    ''' </summary>
    Public Overrides Function Exclude(ParamArray inputOrDMLs() As Object) As IExclude
        Dim excludeObj As New CExclude()

        For Each param As Object In inputOrDMLs
            If TypeOf param Is IInput Then
                excludeObj.Add(DirectCast(param, IInput))
            ElseIf TypeOf param Is CDBTableDML Then
                excludeObj.Add(DirectCast(param, CDBTableDML))
            End If
        Next

        Return excludeObj
    End Function

    Public Class CExclude
        Inherits CExcludeBase

        Sub New()
            MyBase.New()
        End Sub
        Public Overrides Function IsolationLevel() As IsolationLevel
            ' ReadCommitted is enough here; conflicting access surfaces as row-lock errors, which
            ' ValidateSerialNumber translates.
            Return Data.IsolationLevel.ReadCommitted
        End Function

        Public Overrides Sub ValidateSerialNumber(ByVal trans As CTransaction)
            Try
                For Each dsh As CSerialHolder In serialHolders
                    Using _Sql As CSQL = dsh.DML.TableSchema.SqlFactory.Get(trans)
                        _Sql.SetSelectSerialNumberCommand(dsh.DML, trans)
                        Using dr As IDataReader = _Sql.GetReader()
                            If dr.Read Then
                                If Not Cast.NullToNothing(dr.Item(FrameworkSettings.SerialFieldName)) = dsh.SerialNumber Then
                                    Throw CValidateException.Get(CommonMessage.ERR_EXCLUDE, CauseInput, Nothing)
                                End If
                            Else
                                Throw CValidateException.Get(CommonMessage.ERR_EXCLUDE, CauseInput, Nothing)
                            End If
                        End Using
                    End Using
                Next
            Catch ex As Exception
                ' ORA-00054 is Oracle's resource-busy error for a row lock that cannot be taken
                ' with NOWAIT; it is reported as ERR_EXCLUDE like a changed serial.
                If ex.Message.StartsWith("ORA-00054") Then
                    Throw CValidateException.Get(CommonMessage.ERR_EXCLUDE, CauseInput, Nothing)
                Else
                    Throw ex
                End If
            End Try
        End Sub
        ''' <summary>
        ''' Left empty, so Oracle execute exceptions are not translated here.
        ''' </summary>
        Public Overrides Sub DealExecuteException(ByVal ex As System.Exception)

        End Sub
    End Class
End Class
