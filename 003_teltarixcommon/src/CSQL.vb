' Builds SQL text piece by piece and runs it against a database through a connection factory, with
' helpers that turn typed values and field names into SQL literals and identifiers. Callers call
' Open first, then append statement fragments with Add or with the Set...Command builders, which
' read table schema, keys, updates and where text from a CDBTableDML. One of GetReader,
' GetDataSet, GetSchemaTable or Execute then sends the text in CodeBuilder plus any collected
' Parameters, retrying at most once outside a transaction. Every run clears CodeBuilder in a
' Finally block, so an instance builds and executes a single statement. Condition helpers return
' an empty string for null input, so And and Or drop them from the combined condition.
Imports System.Text
Imports System.Text.RegularExpressions
Imports teltarix.table

Public Class CSQL
    Implements IDisposable

    ''' <summary>
    ''' Typed as Object, so the Debug, Info and Error calls below are late bound.
    ''' </summary>
    Private Shared _Logger As Object = log4net.LogManager.GetLogger("teltarix.common.sql")

    ''' <summary>
    ''' Set only by Open; GetCommand and the retry paths dereference it, so Open must run before any
    ''' query method.
    ''' </summary>
    Private conFactory As CConnectionFactory

    ''' <summary>
    ''' When set, commands reuse the transaction's connection and transaction object, and failures
    ''' are rethrown at once without retrying.
    ''' </summary>
    Private trans As CTransaction = Nothing
    ''' <summary>
    ''' Holds the connection that GetCommand opened outside a transaction, so the next GetCommand
    ''' call or Dispose can close it.
    ''' </summary>
    Private con As IDbConnection = Nothing
    Public CommandTimeOut As Integer = FrameworkSettings.MFrameworkSettings.CommandTimeOut
    ''' <summary>
    ''' Accumulates the statement text; set to Nothing after execution, which marks the instance as
    ''' used up.
    ''' </summary>
    Public CodeBuilder As New StringBuilder
    ''' <summary>
    ''' Provider parameter objects collected by the insert and update builders for CSQLParam values;
    ''' GetCommand attaches them in list order.
    ''' </summary>
    Public Parameters As New List(Of Object)

    Public Sub Open(ByRef conFactory As CConnectionFactory, Optional ByVal trans As CTransaction = Nothing)
        Me.conFactory = conFactory
        Me.trans = trans
    End Sub


    ''' <summary>
    ''' Each value is followed by a space and each call ends with a line break, so Add("select *",
    ''' "from", "t") yields "select * from t " plus CRLF. IValue values become literals through
    ''' ToSql using the current transaction, CFieldQuoted names go through FieldQuote, and anything
    ''' else is appended as its string form.
    ''' </summary>
    Public Sub Add(ByVal ParamArray values() As Object)
        If CodeBuilder Is Nothing Then
            Throw New InvalidOperationException("sql instance was obsoleted.")
        End If

        For Each value In values
            If TypeOf value Is IValue Then
                Add_Aux(ToSql(value, trans))
            ElseIf TypeOf value Is CFieldQuoted Then
                With DirectCast(value, CFieldQuoted)
                    Add_Aux(FieldQuote(.Name))
                End With
            Else
                Add_Aux(value)
            End If
        Next

        Me.CodeBuilder.Append(vbCrLf)
    End Sub

    ''' <summary>
    ''' Untyped parameter, so StringBuilder.Append resolves the overload late and appends the
    ''' value's string form.
    ''' </summary>
    Private Sub Add_Aux(v)
        Me.CodeBuilder.Append(v)
        Me.CodeBuilder.Append(" ")
    End Sub

    Public Function Code() As String
        If CodeBuilder Is Nothing Then
            Throw New InvalidOperationException("sql instance was obsoleted.")
        End If
        Return CodeBuilder.ToString
    End Function

    Protected Overridable Sub OnExecuteSelectQuery()

    End Sub

    Protected Overridable Sub OnExecuteManipulationQuery()

    End Sub

    Sub SetClipBoard()
        Clipboard.SetText(Code())
    End Sub

    ''' <summary>
    ''' Outside a transaction each call closes the connection from the previous call and takes a
    ''' fresh one from the factory. A reader returned earlier by this instance therefore loses its
    ''' connection if GetCommand runs again.
    ''' </summary>
    Function GetCommand() As IDbCommand
        Dim cmd As IDbCommand = conFactory.GetCommand()

        If trans IsNot Nothing Then
            cmd.Connection = trans.con
        Else
            If con IsNot Nothing Then
                con.Close()
            End If
            con = conFactory.GetConnection()
            cmd.Connection = con
        End If

        cmd.CommandText = Me.Code()
        cmd.CommandTimeout = CommandTimeOut

        For Each param In Parameters
            cmd.Parameters.Add(param)
        Next

        ' The transaction's own connection is assigned above, so its transaction object must also
        ' be set on the command.
        If trans IsNot Nothing Then
            cmd.Transaction = trans.trans
        End If

        Return cmd
    End Function

    ''' <summary>
    ''' The returned reader is left open on the connection held in con; the caller must finish
    ''' reading before this instance is disposed.
    ''' </summary>
    Function GetReader() As IDataReader
        Try
            ' When QueryRetry is on, one failed attempt outside a transaction clears the pool and
            ' loops once more; the second failure is rethrown.
            Dim retry As Boolean = FrameworkSettings.MFrameworkSettings.QueryRetry

            Do While (True)
                Try
                    ' The hook runs before every attempt, including the retry.
                    OnExecuteSelectQuery()

                    Dim reader As IDataReader = GetCommand.ExecuteReader()
                    ' Logged only after execution succeeds; failures are logged through
                    ' writeErrorLog instead.
                    _Logger.Debug(Me.Code)

                    Return reader
                Catch ex As Exception
                    writeErrorLog(ex)

                    ' Inside a transaction the connection belongs to the transaction, so the error
                    ' is rethrown at once without clearing the pool or retrying.
                    If Me.trans IsNot Nothing Then
                        Throw ex
                    End If

                    conFactory.ClearPool()

                    If retry Then
                        retry = False
                    Else
                        Throw ex
                    End If
                End Try
            Loop

            '一旦実行したら、廃棄します。
        Finally
            ' Runs after any return or throw, so later Add or Code calls raise
            ' InvalidOperationException.
            Me.CodeBuilder = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same retry and single-use rules as GetReader, but the adapter fills a DataSet, so the result
    ''' is usable after the connection is closed.
    ''' </summary>
    Function GetDataSet() As DataSet
        Try
            Dim retry As Boolean = FrameworkSettings.MFrameworkSettings.QueryRetry

            Do While (True)
                Dim command As IDbCommand = Nothing
                Try
                    OnExecuteSelectQuery()

                    Dim set_ As New DataSet
                    command = GetCommand()
                    Dim adp = Me.conFactory.GetDataAdapter()
                    adp.SelectCommand = command
                    adp.Fill(set_)
                    _Logger.Debug(Me.Code)

                    Return set_
                Catch ex As Exception
                    writeErrorLog(ex)

                    If Me.trans IsNot Nothing Then
                        Throw ex
                    End If

                    conFactory.ClearPool()

                    If retry Then
                        retry = False
                    Else
                        Throw ex
                    End If
                End Try
            Loop

            '一旦実行したら、廃棄します。
        Finally
            Me.CodeBuilder = Nothing
        End Try
    End Function



    Function GetDataTable() As DataTable
        ' Only the first result table is returned, even when the statement yields several.
        Return GetDataSet.Tables(0)
    End Function

    ''' <summary>
    ''' Returns Nothing when the query matches no rows; further rows after the first are ignored.
    ''' </summary>
    Function GetDataRow() As DataRow
        Dim dt As DataTable = GetDataTable()
        If dt.Rows.Count > 0 Then
            Return dt.Rows(0)
        Else
            Return Nothing
        End If
    End Function


    Function GetSchemaTable() As DataTable
        Try
            Dim retry As Boolean = FrameworkSettings.MFrameworkSettings.QueryRetry

            Do While (True)
                Try
                    OnExecuteSelectQuery()

                    Dim datatable As DataTable
                    ' KeyInfo asks the provider to include key column information in the schema
                    ' table; the Using block closes the reader before returning.
                    Using reader As IDataReader = GetCommand.ExecuteReader(CommandBehavior.KeyInfo)
                        datatable = reader.GetSchemaTable()
                    End Using
                    _Logger.Debug(Me.Code)

                    Return datatable
                Catch ex As Exception
                    writeErrorLog(ex)

                    If Me.trans IsNot Nothing Then
                        Throw ex
                    End If

                    conFactory.ClearPool()

                    If retry Then
                        retry = False
                    Else
                        Throw ex
                    End If
                End Try
            Loop

            '一旦実行したら、廃棄します。
        Finally
            Me.CodeBuilder = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the affected row count from ExecuteNonQuery and logs the statement at Info level,
    ''' unlike the Debug logging of the select methods.
    ''' </summary>
    Function Execute() As Integer
        Try
            Dim retry As Boolean = FrameworkSettings.MFrameworkSettings.QueryRetry

            Do While (True)
                Try
                    OnExecuteManipulationQuery()

                    Dim result = Me.GetCommand.ExecuteNonQuery()
                    _Logger.Info(Me.Code)

                    Return result
                Catch ex As Exception
                    writeErrorLog(ex)

                    If Me.trans IsNot Nothing Then
                        ' Inside a transaction the optional Exclude handler sees the exception
                        ' before it is rethrown.
                        If Me.trans.Exclude IsNot Nothing Then
                            Me.trans.Exclude.DealExecuteException(ex)
                        End If

                        Throw ex
                    End If

                    conFactory.ClearPool()

                    If retry Then
                        retry = False
                    Else
                        Throw ex
                    End If
                End Try
            Loop
        Finally
            Me.CodeBuilder = Nothing
        End Try
    End Function

    Private Sub writeErrorLog(ByVal ex As Exception)
        ' Runs inside the Catch blocks, before the Finally clears CodeBuilder, so Code is still
        ' readable here.
        _Logger.[Error](Me.Code + vbCrLf + ex.Message)
    End Sub

#Region "- - - - - - - - - - - - - - - - - - - - - 連結"

    Public Overridable Function Quote(ByVal v As String) As String
        ' No escaping happens here; _ToSql passes string values through Sanitize first.
        Return "'" & v & "'"
    End Function

    ''' <summary>
    ''' Starts from "(1 = 1 " so blank expressions can be skipped; And("a = 1", "", "b = 2") gives
    ''' "(1 = 1  and a = 1 and b = 2)", and with no non-blank input the result matches every row.
    ''' </summary>
    Overridable Function [And](ByVal ParamArray exps() As String) As String
        Dim str As String = "(1 = 1 "
        For i = 0 To exps.Length - 1
            If Not Cast.MCast.ToStr(exps(i)).Equals("") Then
                str += " and " + exps(i)
            End If
        Next
        Return str + ")"
    End Function

    Overridable Function [Or](ByVal ParamArray exps() As String) As String
        ' With fill True an all-blank input still returns "(1 = 0 )", which matches no row.
        Return _Or(True, exps)
    End Function

    Overridable Function OrTrue(ByVal ParamArray exps() As String) As String
        ' With fill False an all-blank input returns an empty string, so an enclosing And ignores
        ' it and no rows are excluded.
        Return _Or(False, exps)
    End Function

    Protected Overridable Function _Or(ByVal fill As Boolean, ByVal ParamArray exps() As String) As String
        ' The seed "1 = 0" is false, so only the appended expressions decide the result.
        Dim str As String = "(1 = 0 "
        For i = 0 To exps.Length - 1
            If Not Cast.MCast.ToStr(exps(i)).Equals("") Then
                str += " or " + exps(i)
                fill = True
            End If
        Next
        If fill Then
            Return str + ")"
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' A blank expression gives an empty string rather than "not ()", so And can skip it.
    ''' </summary>
    Overridable Function [Not](ByVal exp As String) As String
        If Not Cast.MCast.ToStr(exp).Equals("") Then
            Return " not (" & exp & ")"
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Whether date bounds are widened comes from the DateBetweenTranslate setting.
    ''' </summary>
    Overridable Function [Between](ByVal fieldname As String, ByVal s As IValue, ByVal e As IValue) As String
        Return Between(fieldname, s, e, FrameworkSettings.MFrameworkSettings.DateBetweenTranslate)
    End Function

    Overridable Function [Between](ByVal fieldname As String, ByVal s As IValue, ByVal e As IValue, ByVal dateTranslate As Boolean) As String

        Dim sv As IValue = s
        Dim ev As IValue = e

        Dim sfname As String = FieldQuote(fieldname)
        If dateTranslate Then
            ' Only date-typed bounds are widened; for example a DATE end bound goes through
            ' ToEndDate and the field through _BetweenDateEndField before comparison.
            If CValue.IsDateType(sv.ValueType()) Then
                sv = ToStartDate(sv)
            End If
            If CValue.IsDateType(ev.ValueType()) Then
                ev = ToEndDate(ev)
                sfname = _BetweenDateEndField(fieldname)
            End If
        End If
        ' Both bounds give "between"; one bound gives ">=" or "<="; no bounds give an empty
        ' string, which And skips.
        If Not sv.IsNull() And Not ev.IsNull() Then
            Return sfname & _
                          " between " & ToSql(sv) & _
                          " and " & ToSql(ev)
        ElseIf Not sv.IsNull() Then
            Return sfname & _
                          " >= " & ToSql(sv)
        ElseIf Not ev.IsNull() Then
            Return sfname & _
                          " <= " & ToSql(ev)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Uses plain FieldQuote here; being Overridable, a subclass can return a different expression
    ''' for the field when it is compared with an end date.
    ''' </summary>
    Protected Overridable Function _BetweenDateEndField(ByVal fieldname As String) As String
        Return FieldQuote(fieldname)
    End Function

    Overridable Function [Like](ByVal fldname As String, ByVal v As IValue, Optional ByVal match As MEnum.ELikeMatch = MEnum.ELikeMatch.BROAD)
        Dim tv As [String]
        If v.IsNull() Then
            Return ""
        Else
            tv = v.Value(Nothing)
        End If

        ' The escape character is doubled first so that the # inserted before % and _ below is not
        ' doubled again; "50%_a#" becomes "50#%#_a##".
        tv = Regex.Replace(tv, "#", "##")
        tv = Regex.Replace(tv, "%", "#%")
        tv = Regex.Replace(tv, "_", "#_")
        ' BEGIN puts the wildcard after the text, END before it, and any other value on both
        ' sides.
        Select Case match
            Case MEnum.ELikeMatch.BEGIN
                tv = _ToSql(tv + "%", MEnum.EValueType.STRING)
            Case MEnum.ELikeMatch.END
                tv = _ToSql("%" + tv, MEnum.EValueType.STRING)
            Case Else
                tv = _ToSql("%" + tv + "%", MEnum.EValueType.STRING)
        End Select

        ' The escape clause declares # as the escape character used above, so literal % and _ in
        ' the input are not treated as wildcards.
        Return (FieldQuote(fldname) & " like " & tv & " escape '#'")
    End Function

    Overridable Function Larger(ByVal fldname As String, ByVal v As IValue)
        ' A null value yields an empty string, which And and Or skip, so the condition drops out;
        ' the other single-value comparisons below follow the same rule.
        If v.IsNull() Then Return ""
        Return FieldQuote(fldname) & " > " & ToSql(v)
    End Function

    Overridable Function LargerEq(ByVal fldname As String, ByVal v As IValue)
        If v.IsNull() Then Return ""
        Return FieldQuote(fldname) & " >= " & ToSql(v)
    End Function

    Overridable Function Less(ByVal fldname As String, ByVal v As IValue)
        If v.IsNull() Then
            Return ""
        Else
            Return FieldQuote(fldname) & " < " & ToSql(v)
        End If
    End Function

    Overridable Function LessEq(ByVal fldname As String, ByVal v As IValue)
        If v.IsNull() Then Return ""
        Return FieldQuote(fldname) & " <= " & ToSql(v)
    End Function

    Overridable Function Eq(ByVal fldname As String, ByVal v As IValue)
        Dim cv As IValue = CValue.CreateCache(v) '値をシーケンスから取り出したい場合があるので、ここでオブジェクト化するように変更した。
        If cv.IsNull() Then Return ""
        Return FieldQuote(fldname) & " = " & ToSql(cv)
    End Function

    Overridable Function Exist(ByVal fldname As String, ByVal v As IValue)
        Dim cv As IValue = CValue.CreateCache(v) '値をシーケンスから取り出したい場合があるので、ここでオブジェクト化するように変更した。
        ' Unlike Eq, a null value gives "0 = 1", so the condition matches no row instead of
        ' dropping out.
        If cv.IsNull() Then Return "0 = 1"
        Return FieldQuote(fldname) & " = " & ToSql(cv)
    End Function

    Overridable Function NotEq(ByVal fldname As String, ByVal v As IValue)
        If v.IsNull() Then Return ""
        Return FieldQuote(fldname) & " <> " & ToSql(v)
    End Function

    Overridable Function [In](ByVal fldname As String _
                     , ByVal list As System.Collections.Generic.List(Of IValue))
        ' Nothing or an empty list yields an empty string rather than an empty "in ()".
        If list Is Nothing Then
            Return ""
        Else
            If list.Count <= 0 Then Return ""

            Dim str = FieldQuote(fldname) & " in ("
            For Each v In list
                str = str & ToSql(v) & ","
            Next

            ' Every literal is followed by a comma, so the last one is cut off; values 1 and 2
            ' give "f in (1,2)".
            Return Left(str, str.Length - 1) & ")"
        End If
    End Function

    Overridable Function FYEq(ByVal fldname As String, ByVal v As IValue)
        If v.IsNull() Then Return ""
        ' The fiscal year containing the value becomes a range from its start date to its end
        ' date, compared through _BetweenDateEndField.
        Return _BetweenDateEndField(fldname) & " between " & ToSql(CommonModule.ToFiscalStartDate(v)) & _
                                                     " and " & ToSql(CommonModule.ToFiscalEndDate(v))
    End Function

    Overridable Function FYBetween(ByVal fldname As String, ByVal s As IValue, ByVal e As IValue) As String
        ' Both bounds give a range from the fiscal start of s to the fiscal end of e; with one
        ' bound the plain quoted field is used, not _BetweenDateEndField.
        If Not s.IsNull() And Not e.IsNull() Then
            Return _BetweenDateEndField(fldname) & _
                   " between " & ToSql(CommonModule.ToFiscalStartDate(s)) & _
                   " and " & ToSql(CommonModule.ToFiscalEndDate(e))
        ElseIf Not s.IsNull() Then
            Return FieldQuote(fldname) & _
                   " >= " & ToSql(CommonModule.ToFiscalStartDate(s))
        ElseIf Not e.IsNull() Then
            Return FieldQuote(fldname) & _
                   " <= " & ToSql(CommonModule.ToFiscalEndDate(e))
        Else
            Return ""
        End If
    End Function

    Overridable Function FYLessEq(ByVal fldname As String, ByVal v As IValue)
        If v.IsNull() Then Return ""
        Return FieldQuote(fldname) & " <= " & ToSql(CommonModule.ToFiscalEndDate(v))
    End Function

    Overridable Function FYLargerEq(ByVal fldname As String, ByVal v As IValue)
        If v.IsNull() Then Return ""
        Return FieldQuote(fldname) & " >= " & ToSql(CommonModule.ToFiscalStartDate(v))
    End Function

#End Region

#Region "- - - - - - - - - - - - - - - - - - - - - 文法"

    ''' <summary>
    ''' Null, checked with the given transaction, becomes the bare keyword NULL; otherwise the value
    ''' read with the same transaction is formatted by type.
    ''' </summary>
    Public Overridable Function ToSql(ByVal v As IValue, Optional ByVal trans As CTransaction = Nothing)
        If v.IsNull(trans) Then
            Return "NULL"
        Else
            Return _ToSql(v.Value(trans), v.ValueType)
        End If
    End Function

    Protected Overridable Function _ToSql(ByVal v As Object, ByVal type As MEnum.EValueType) As String
        If Not v Is Nothing Then
            Select Case type
                Case MEnum.EValueType.STRING, MEnum.EValueType.POSTAL
                    ' Single quotes are doubled before the value is wrapped, so the input it's
                    ' becomes 'it''s'.
                    Return Quote(Sanitize(CType(v, String)))
                Case MEnum.EValueType.ID, MEnum.EValueType.NUMBER
                    Dim num As String = CType(v, String)
                    ' The pattern accepts an optional sign, digits with an optional fraction or a
                    ' leading-dot fraction, and an optional exponent, with surrounding spaces; "
                    ' 12.5 " and "1e3" pass, while "12abc" raises ArgumentException.
                    If num Is Nothing OrElse Not Regex.IsMatch(num, "^\s*[+-]?(\d+(\.\d*)?|\.\d+)([eE][+-]?\d+)?\s*$") Then
                        Throw New ArgumentException("value is not a numeric literal: " & num)
                    End If
                    Return num.Trim()
                Case MEnum.EValueType.BOOL
                    If CBool(v) Then
                        Return "1"
                    Else
                        Return "0"
                    End If
                Case MEnum.EValueType.DATE, MEnum.EValueType.MONTH, MEnum.EValueType.YEAR
                    Return Quote(CType(Cast.MCast.ToDateStr(v), String))
                Case MEnum.EValueType.DATETIME, MEnum.EValueType.DATEMINUTE, MEnum.EValueType.TIME, MEnum.EValueType.MINUTE
                    Return Quote(CType(Cast.MCast.ToDateTimeStr(v), String))
                Case MEnum.EValueType.SQL
                    ' SQL-typed values are inserted raw as a parenthesized subexpression.
                    Return "(" & v & ")"
            End Select
        End If
        ' Reached for a Nothing value and for any value type not listed above.
        Return "NULL"
    End Function

    Overridable Function Sanitize(ByVal v As String) As String
        If Not v Is Nothing Then
            ' Doubling the apostrophe is how SQL writes it inside a quoted literal; Nothing
            ' becomes an empty string, so Quote produces ''.
            Return Regex.Replace(v, "'", "''")
        Else
            Return ""
        End If
    End Function

    Overridable Function FieldQuote(ByVal symbol As String) As String
        If Not String.IsNullOrEmpty(symbol) Then
            ' A leading backslash marks text to pass through verbatim, neither split nor quoted;
            ' "\count(*)" gives count(*).
            If symbol.StartsWith("\") Then
                Return symbol.Substring(1, symbol.Length - 1)
            End If

            ' Qualified names are quoted part by part, so "db.tbl" becomes _FieldQuote("db") & "."
            ' & _FieldQuote("tbl").
            Dim tmp As String() = symbol.Split(".")
            Dim code = ""
            For i As Integer = 0 To tmp.Length - 1
                If i > 0 Then
                    code += "."
                End If
                code += _FieldQuote(tmp(i))
            Next

            Return code
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Returns the name unchanged; being Overridable, a subclass can wrap each identifier part in
    ''' its own quoting syntax.
    ''' </summary>
    Protected Overridable Function _FieldQuote(ByVal symbol As String) As String
        Return symbol
    End Function

#End Region

#Region "- - - - - - - - - - - - - - - - - - - - - DML"


    ''' <summary>
    ''' Key conditions follow the schema's field order and key values pass through Add, so IValue
    ''' keys become literals; the raw Where text is appended last. With no keys and no Where the
    ''' statement gets no where clause and covers every row.
    ''' </summary>
    Private Sub setWhere(ByVal dml As CDBTableDML)
        Dim flg As Boolean = False
        For Each fname In dml.TableSchema.FieldNames
            If Not dml.Keys(fname) Is Nothing Then
                Add(IIf(flg, " and ", " where "), FieldQuote(fname) & " = ", dml.Keys(fname))
                flg = True
            End If
        Next
        If Not String.IsNullOrEmpty(dml.Where) Then
            Add(IIf(flg, " and ", " where "), dml.Where)
            flg = True
        End If
    End Sub

    ''' <summary>
    ''' Parameter placeholders use a colon prefix here; being Overridable, a subclass can use
    ''' another placeholder syntax.
    ''' </summary>
    Protected Overridable Function _Param(paramName As String) As String
        Return ":" + paramName
    End Function

    Sub SetSelectCommand(ByVal dml As CDBTableDML)
        SetSelectCommand(dml, Nothing)
    End Sub

    Sub SetSelectCommand(ByVal dml As CDBTableDML, ByVal dbName As String)
        Dim tname As String = FieldQuote(dml.TableSchema.TableName)

        If dbName IsNot Nothing Then
            tname = FieldQuote(dbName) + "." + tname
        End If

        Add("select * from", tname)

        setWhere(dml)

        ' An explicit Order string is used raw; otherwise the factory's default order fields that
        ' exist in this table are used, in factory order.
        If Not String.IsNullOrEmpty(dml.Order) Then
            Add("order by", dml.Order)
        Else
            Dim orderBuffer As New List(Of Object)
            Dim fieldNames = dml.TableSchema.FieldNames
            Dim orderByAdded As Boolean = False
            For Each f In dml.TableSchema.SqlFactory.OrderFields
                If fieldNames.Contains(f) Then
                    If orderByAdded Then
                        orderBuffer.Add(",")
                    Else
                        orderBuffer.Add("order by")
                        orderByAdded = True
                    End If
                    ' Wrapping with Q makes Add quote the field; order fields a, b, c on a table
                    ' with only a and c give "order by a , c".
                    orderBuffer.Add(Q(f))
                End If
            Next

            If orderBuffer.Count > 0 Then
                ' The Object array binds as Add's ParamArray, so the whole clause lands on one
                ' line.
                Add(orderBuffer.ToArray)
            End If
        End If
    End Sub

    Public Sub SetDistinctSelectCommand(ByVal dml As CDBTableDML, ByVal fieldName As String)
        SetDistinctSelectCommand(dml, fieldName, Nothing)
    End Sub

    Public Sub SetDistinctSelectCommand(ByVal dml As CDBTableDML, ByVal fieldName As String, ByVal dbName As String)
        Dim fname As String = FieldQuote(fieldName)
        ' The dbName is prefixed to the selected field, while the table name is used unprefixed.
        If Not dbName Is Nothing Then
            fname = FieldQuote(dbName) + "." + fname
        End If

        Add("select distinct", fname)

        Add("from", FieldQuote(dml.TableSchema.TableName))
        setWhere(dml)
        ' Orders by the field without the dbName prefix.
        Add("order by", FieldQuote(fieldName))
    End Sub

    Overridable Sub SetSelectSerialNumberCommand(ByVal dml As CDBTableDML, ByVal trans As CTransaction)
        ' Q routes the configured serial field name through FieldQuote inside Add.
        Add("select", _
            Q(FrameworkSettings.MFrameworkSettings.SerialFieldName), _
            "from", FieldQuote(dml.TableSchema.TableName))
        setWhere(dml)
        If Not String.IsNullOrEmpty(dml.Order) Then
            Add("order by", dml.Order)
        End If
    End Sub

    Sub SetInsertCommand(ByVal dml As CDBTableDML)
        SetInsertCommand(dml, Nothing)
    End Sub

    Sub SetInsertCommand(ByVal dml As CDBTableDML, ByVal dbName As String)
        Dim tname As String = FieldQuote(dml.TableSchema.TableName)

        If dbName IsNot Nothing Then
            tname = FieldQuote(dbName) + "." + tname
        End If

        Add("insert into", tname, "(")

        Dim flg As Boolean = False
        ' Both loops use the same filter over the same schema order, so each column in the list
        ' lines up with its value below.
        For Each fname In dml.TableSchema.FieldNames
            If Not dml(fname) Is Nothing Then
                Add(IIf(flg, ",", ""), FieldQuote(fname))
                flg = True
            End If
        Next

        Add(") values (")

        flg = False
        For Each fname In dml.TableSchema.FieldNames
            If Not dml(fname) Is Nothing Then
                Dim value = dml(fname)

                Dim param = TryCast(value, CSQLParam)

                ' A CSQLParam contributes a placeholder to the text and its provider parameter to
                ' Parameters, which GetCommand attaches later.
                If param IsNot Nothing Then
                    Add(IIf(flg, ",", ""), _Param(param.ParamName))
                    Me.Parameters.Add(param.Param)
                Else
                    ' Other values go through Add, so IValue becomes a literal, CFieldQuoted a
                    ' quoted name, and anything else its raw string form.
                    Add(IIf(flg, ",", ""), value)
                End If

                flg = True
            End If
        Next

        Add(")")
    End Sub

    Sub SetUpdateCommand(ByVal dml As CDBTableDML)
        SetUpdateCommand(dml, Nothing)
    End Sub

    Sub SetUpdateCommand(ByVal dml As CDBTableDML, ByVal dbName As String)
        Dim tname As String = FieldQuote(dml.TableSchema.TableName)

        If dbName IsNot Nothing Then
            tname = FieldQuote(dbName) + "." + tname
        End If

        Add("update", tname, "set")

        Dim flg As Boolean = False
        For Each fname In dml.TableSchema.FieldNames
            ' Only fields set in Updates appear in the set list; key fields used by setWhere come
            ' from Keys, a separate collection.
            If Not dml.Updates(fname) Is Nothing Then
                Dim prefix As String = IIf(flg, ",", "") + FieldQuote(fname) + " = "
                Dim value = dml.Updates(fname)

                Dim param = TryCast(value, CSQLParam)

                If param IsNot Nothing Then
                    Add(prefix, _Param(param.ParamName))
                    Me.Parameters.Add(param.Param)
                Else
                    Add(prefix, value)
                End If

                flg = True
            End If
        Next

        setWhere(dml)
    End Sub

    Sub SetDeleteCommand(ByVal dml As CDBTableDML)
        SetDeleteCommand(dml, Nothing)
    End Sub

    Sub SetDeleteCommand(ByVal dml As CDBTableDML, ByVal dbName As String)
        Dim tname As String = FieldQuote(dml.TableSchema.TableName)

        If dbName IsNot Nothing Then
            tname = FieldQuote(dbName) + "." + tname
        End If

        Add("delete from", tname)
        setWhere(dml)
    End Sub

    ''' <summary>
    ''' Adds one to the serial column of the rows matched by the keys and Where text.
    ''' </summary>
    Public Sub SetUpdateSerialCommand(ByVal dml As CDBTableDML)
        Add("update", FieldQuote(dml.TableSchema.TableName), "set")
        Add(FieldQuote(FrameworkSettings.MFrameworkSettings.SerialFieldName) + " = " + FieldQuote(FrameworkSettings.MFrameworkSettings.SerialFieldName) + " + 1")
        setWhere(dml)
    End Sub

    ''' <summary>
    ''' Marker type: Add recognizes it and quotes the name through FieldQuote instead of appending
    ''' the text raw.
    ''' </summary>
    Public Class CFieldQuoted
        Public Name As String
    End Class

    Public Shared Function Q(ByVal name As String) As CFieldQuoted
        Return New CFieldQuoted() With {.Name = name}
    End Function

#End Region

#Region "- - - - - - - - - - - - - - - - - - - - - IDisposable"

    Private disposedValue As Boolean = False        ' 重複する呼び出しを検出するには

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Only the connection opened by GetCommand is closed; a transaction's connection is left
        ' for the transaction to manage.
        If Not Me.disposedValue Then
            If Not Me.con Is Nothing Then
                Me.con.Close()
            End If

        End If
        Me.disposedValue = True
    End Sub


    ' このコードは、破棄可能なパターンを正しく実装できるように Visual Basic によって追加されました。
#Region " IDisposable Support "
    ' Visual Basic はこのコードを追加して、破棄可能なパターンを正しく実装できるようにします。
    Public Sub Dispose() Implements IDisposable.Dispose
        ' このコードを変更しないでください。クリーンアップ コードを上記の Dispose(ByVal disposing As Boolean) に入れてください。
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#End Region

End Class
