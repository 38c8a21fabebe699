' Builds database access on a Hashtable description of tables: CConnectionFactory opens provider
' connections, CDBSchema makes one CDBTableSchema per top-level key, and CDBTableDML describes one
' select, insert, update, delete or merge against a table. A CDBTableDML holds key, insert and
' update values per field plus optional Where and Order text, and passes itself to a CSQL from the
' table's SqlFactory, which builds and executes the command. All tables made by CreateInstance
' share one binder carrying the description, SQL factory and table handler. Unfiltered reads can
' be answered from the factory's table caches instead of the database.
Imports System.Collections.Generic
Imports System.Collections
Imports teltarix.common.Cast

''' <summary>
''' Subclasses supply the provider objects; the public Get methods wrap the protected create
''' methods.
''' </summary>
Public MustInherit Class CConnectionFactory
	Public connectionString As String
	Public Function GetConnection() As IDbConnection
		Dim con As IDbConnection = createConnection()
		' connectionString must be set before GetConnection; it is copied onto each new
		' connection.
		con.ConnectionString = connectionString
		con.Open()

		' The hook runs after Open, so a subclass can issue setup commands on a live connection.
		OnOpenConnection(con)

		Return con
	End Function
	Public Function GetCommand() As IDbCommand
		Return createCommand()
	End Function
	Public Function GetDataAdapter() As IDbDataAdapter
		Return createDataAdapter()
	End Function

	Protected MustOverride Function createConnection() As IDbConnection
	Protected MustOverride Function createCommand() As IDbCommand
	Protected MustOverride Function createDataAdapter() As IDbDataAdapter
	Public MustOverride Sub ClearPool()

	Protected Overridable Sub OnOpenConnection(ByVal con As IDbConnection)
	End Sub

End Class
''' <summary>
''' Table schemas keyed by table name.
''' </summary>
Public Class CDBSchema
	Inherits Dictionary(Of String,CDBTableSchema)

	Public Function CreateDataSet() As Object
		Dim ds As System.Data.DataSet = New System.Data.DataSet
		' Adds one DataTable per schema entry, in dictionary key order.
		For Each tableName As String In Keys
			ds.Tables.Add(Me(tableName).CreateDataTable)
		Next
		Return ds
	End Function
	Public Function CreateDataSet(ByVal tableList As List(Of String)) As DataSet
		Dim ds As System.Data.DataSet = New System.Data.DataSet
		' Every listed name must be a key; an unknown one throws KeyNotFoundException from the
		' indexer.
		For Each tableName As String In tableList
			ds.Tables.Add(Me(tableName).CreateDataTable)
		Next
		Return ds
	End Function

	Public Function ToDescs() As ArrayList
		Dim ret As New ArrayList()
		For Each tableName As String In Keys
			ret.Add(Me(tableName).ToDesc)
		Next
		Return ret
	End Function
	Public Function ToDescs(ByVal tableList As List(Of String)) As ArrayList
		Dim ret As New ArrayList()
		For Each tableName As String In tableList
			ret.Add(Me(tableName).ToDesc)
		Next
		Return ret
	End Function

	Public Shared Function CreateInstance(ByVal desc As Hashtable,Optional ByVal sqlFactory As CSQLFactory = Nothing, Optional ByVal dbTableHandler As IDBTableHandler = Nothing) As CDBSchema
		Dim schema As New CDBSchema
		Dim binder As IDBTableLateBindProperty = Nothing
		
		' One binder is built and shared by every table, so all tables see the same desc, factory
		' and handler.
		binder = New CDBTableLateBindProperty(desc, sqlFactory, dbTableHandler)
		
		For Each tableName As String In desc.Keys
			schema.Add(tableName, New CDBTableSchema(tableName,binder))
		Next
		Return schema
	End Function
	
	''' <summary>
	''' Plain holder returning the constructor arguments through IDBTableLateBindProperty.
	''' </summary>
	Private Class CDBTableLateBindProperty
		Implements IDBTableLateBindProperty
		Private _Desc As Hashtable
		Private _SqlFactory As CSQLFactory
		Private _DBTableHandler As IDBTableHandler
		Public Sub New(ByVal desc As Hashtable, ByVal sqlFactory As CSQLFactory, ByVal dbTableHandler As IDBTableHandler)
			_Desc = desc
			_SqlFactory = sqlFactory
			_DBTableHandler = dbTableHandler
		End Sub
		Public Function Desc() As Hashtable Implements IDBTableLateBindProperty.Desc
			Return _Desc
		End Function
		Public Function SqlFactory() As CSQLFactory Implements IDBTableLateBindProperty.SqlFactory
			Return _SqlFactory
		End Function
		Public Function DBTableHandler() As IDBTableHandler Implements IDBTableLateBindProperty.DBTableHandler
			Return _DBTableHandler
		End Function
	End Class
End Class
''' <summary>
''' Selects, inserts, updates, deletes and merges all dereference TableSchema.SqlFactory; only the
''' constructor and GetDataRow check it for Nothing.
''' </summary>
Public Class CDBTableDML
	Public TableSchema As CDBTableSchema

	''' <summary>
	''' Any non-empty Where or Order makes GetDataTable and GetDataRow skip the caches.
	''' </summary>
	Public Where As String = Nothing
	Public Order As String = Nothing
	'
	' fieldName -> Value
	'
	Private _Inserts As New CSmartDictionary(Of String,IValue)(Nothing)
	''' <summary>
	''' All three maps default to Nothing, so reading an unset field yields Nothing rather than
	''' throwing.
	''' </summary>
	Private _Updates As New CSmartDictionary(Of String,IValue)(Nothing)
	Private _Keys As New CSmartDictionary(Of String,IValue)(Nothing)

	Public Sub New(ByVal tableSchema As CDBTableSchema, ByVal useDbTableHandler As Boolean)
		Me.TableSchema = tableSchema
		' InitDML runs before the handler's CreateDML, so the handler sees the factory's initial
		' setup.
		If Me.TableSchema.SqlFactory IsNot Nothing Then
			Me.TableSchema.SqlFactory.InitDML(Me)
		End If
		' Passing False skips the table handler even when one is configured.
		If useDbTableHandler AndAlso Me.TableSchema.DBTableHandler IsNot Nothing Then
			Me.TableSchema.DBTableHandler.CreateDML(Me)
		End If
	End Sub

	''' <summary>
	''' True as soon as any key value is null for this transaction; with no keys at all it returns
	''' False, so the null-key guards in Update, Delete, Merge and GetDataRow do not stop a keyless
	''' DML.
	''' </summary>
	Public Function IsKeyNull(Optional ByVal trans As CTransaction = Nothing) As Boolean
		For Each v As IValue In _Keys.Values
			If v.IsNull(trans) Then
				Return True
			End If
		Next
		Return False
	End Function


	Public Function SelectSQL() As CSQL
		Return SelectSQL(Nothing, Nothing)
	End Function

	Public Function SelectSQL(ByVal trans As CTransaction) As CSQL
		Return SelectSQL(trans,Nothing)
	End Function

	Public Function SelectSQL(ByVal dbName As String) As CSQL
		Return SelectSQL(Nothing, dbName)
	End Function

	Public Function SelectSQL(ByVal trans As CTransaction, ByVal dbName As String) As CSQL
		' Every SelectSQL overload ends here, passing Nothing for an omitted transaction or
		' database name.
		Return selectSQL_aux(trans, dbName)
	End Function

	Public Function SelectDistinctSQL(ByVal fieldName As String) As CSQL
		Return SelectDistinctSQL(fieldName, Nothing, Nothing)
	End Function

	Public Function SelectDistinctSQL(ByVal fieldName As String, ByVal dbName As String) As CSQL
		Return SelectDistinctSQL(fieldName, Nothing, dbName)
	End Function

	Public Function SelectDistinctSQL(ByVal fieldName As String, ByVal trans As CTransaction) As CSQL
		Return SelectDistinctSQL(fieldName, trans, Nothing)
	End Function

	Public Function SelectDistinctSQL(ByVal fieldName As String,ByVal trans As CTransaction, ByVal dbName As String) As CSQL
		Dim sql As CSQL = Me.TableSchema.SqlFactory.Get(trans)
		sql.SetDistinctSelectCommand(Me,fieldName,dbName)
		Return sql

	End Function

	Public Function GetDataTable() As DataTable
		Return GetDataTable(Nothing, Nothing)
	End Function

	Public Function GetDataTable(ByVal dbName As String) As DataTable
		Return GetDataTable(Nothing, dbName)
	End Function

	Public Function GetDataTable(ByVal trans As CTransaction) As DataTable
		Return GetDataTable(trans, Nothing)
	End Function

	''' <summary>
	''' The whole-table cache is used only when no dbName is given and no keys, Where or Order narrow
	''' the select. Any filter goes to the database.
	''' </summary>
	Public Function GetDataTable(ByVal trans As CTransaction, ByVal dbName As String) As DataTable
		'
		' Handle caching
		'
		If dbName Is Nothing AndAlso _
		Me.TableSchema.SqlFactory.TableCaches.ContainsKey(Me.TableSchema.TableName) AndAlso _
		_Keys.Count = 0 AndAlso _
		String.IsNullOrEmpty(Me.Where) AndAlso _
		String.IsNullOrEmpty(Me.Order) Then

			Return Me.TableSchema.SqlFactory.TableCaches(Me.TableSchema.TableName)
		Else
			' A dbName always goes to the database, since the caches are keyed only by table name.
			Return getDataTable_aux(trans, dbName)
		End If
	End Function
	Public Function GetDataRow(Optional ByVal trans As CTransaction = Nothing) As DataRow
		' Passes Nothing as dbName and moves the optional transaction to the second overload.
		Return GetDataRow(Nothing, trans)
	End Function
	Public Function GetDataRow(ByVal dbName As String, Optional ByVal trans As CTransaction = Nothing) As DataRow
		' A null key means no row can match, so no query is run.
		If Me.IsKeyNull(trans) Then
			Return Nothing
		End If
		
		' The per-ID cache serves only a lookup by exactly one key named ID, on a schema that
		' HasId, with no dbName, Where or Order.
		If dbName Is Nothing AndAlso _
		Me.TableSchema.SqlFactory IsNot Nothing AndAlso _
		Me.TableSchema.SqlFactory.TableCacheDictionary.ContainsKey(Me.TableSchema.TableName) AndAlso _
		_Keys.Count = 1 AndAlso _
		_Keys.ContainsKey("ID") AndAlso _
		Me.TableSchema.HasId AndAlso _
		String.IsNullOrEmpty(Me.Where) AndAlso _
		String.IsNullOrEmpty(Me.Order) Then

			' The ID is read with Value(Nothing), without the transaction.
			Return Me.TableSchema.SqlFactory.TableCacheDictionary(Me.TableSchema.TableName).Get(Me.Keys("ID").Value(Nothing))
		Else
			' Otherwise runs the full select and takes the first row; further rows are ignored.
			Dim dt As System.Data.DataTable = Me.getDataTable_aux(trans, dbName)
			If dt.Rows.Count > 0 Then
				Return dt.Rows(0)
			Else
				dt = Nothing
				Return Nothing
			End If
		End If
	End Function
	Private Function selectSQL_aux(ByVal trans As CTransaction, ByVal dbName As String) As CSQL
		Dim Sql As CSQL
		Sql = Me.TableSchema.SqlFactory.Get(trans)
		Sql.SetSelectCommand(Me,dbName)
		Return Sql
	End Function
	Private Function getDataTable_aux(ByVal trans As CTransaction, ByVal dbName As String) As DataTable
		' Using disposes the CSQL once the first table of its DataSet has been taken.
		Using sql As CSQL = selectSQL_aux(trans, dbName)
			Return sql.GetDataSet.Tables(0)
		End Using
	End Function

	Public Function Insert(ByRef trans As CTransaction) As Integer
		Return Insert(trans,Nothing)
	End Function

	Public Function Insert(ByRef trans As CTransaction, ByVal dbName As String) As Integer
		' Insert has no key check, so it runs even when some key values are null.
		Using sql As CSQL = TableSchema.SqlFactory.Get(trans)
			sql.SetInsertCommand(Me, dbName)
			Return sql.Execute
		End Using
	End Function

	Public Function Update(ByRef trans As CTransaction) As Integer
		Return Update(trans,Nothing)
	End Function

	Public Function Update(ByRef trans As CTransaction, ByVal dbName As String) As Integer
		' Returns 0 without touching the database when any key is null.
		If Me.IsKeyNull(trans) Then
			Return 0
		End If
		
		Using sql As CSQL = TableSchema.SqlFactory.Get(trans)
			sql.SetUpdateCommand(Me, dbName)
			Return sql.Execute
		End Using
	End Function

	Public Function Delete(ByRef trans As CTransaction) As Integer
		Return Delete(trans,Nothing)
	End Function

	Public Function Delete(ByRef trans As CTransaction, ByVal dbName As String) As Integer
		If Me.IsKeyNull(trans) Then
			Return 0
		End If
		
		Using sql As CSQL = TableSchema.SqlFactory.Get(trans)
			sql.SetDeleteCommand(Me, dbName)
			Return sql.Execute
		End Using
	End Function

	Public Function Merge(ByRef trans As CTransaction) As Integer
		Return Merge(trans, Nothing)
	End Function
	
	''' <summary>
	''' Looks for a row matching the current keys, Where and Order: a found row leads to Update,
	''' while no row or a null key leads to Insert. trans must not be Nothing, since LastMergeType
	''' is always written, and for schemas that HasId LastUpdateID receives the found row's ID.
	''' </summary>
	Public Function Merge(ByRef trans As CTransaction, ByVal dbName As String) As Integer
		Dim cnt As Integer = 0
		Dim hasData As Boolean = False
		If Not Me.IsKeyNull(trans) Then
			Using sql As CSQL = SelectSQL(trans,dbName)
				Using dr As IDataReader = sql.GetReader()
					' Only whether a first row exists decides the branch.
					If dr.Read() Then
						hasData = True
						If Me.TableSchema.HasId Then
							' The ID column must convert to Decimal; a DBNull value throws
							' InvalidCastException.
							trans.LastUpdateID = CType(dr("ID"), Decimal)
						End If
					End If
				End Using
			End Using
		End If
		' With a null key hasData stays False and the row is inserted, since Update would return 0
		' without writing.
		If hasData = False Then
			cnt = Insert(trans, dbName)
			trans.LastMergeType = MEnum.EMergeType.INSERT
		Else
			cnt = Update(trans, dbName)
			trans.LastMergeType = MEnum.EMergeType.UPDATE
		End If
		Return cnt
	End Function

	Public Function UpdateSerial(ByRef trans As CTransaction) As Integer
		' Uses its own serial update command and takes no dbName.
		If Me.IsKeyNull(trans) Then
			Return 0
		End If
		Using sql As CSQL = Me.TableSchema.SqlFactory.Get(trans)
			sql.SetUpdateSerialCommand(Me)
			Return sql.Execute
		End Using
	End Function


	''' <summary>
	''' dml("F") = v sets an insert value; assigning Nothing removes the field, so a field is either
	''' mapped to a value or absent. Updates and Keys follow the same rule.
	''' </summary>
	Default Property Inserts(ByVal fieldName As String) As IValue
		Get
			Return _Inserts.Get(fieldName)
		End Get
		Set(ByVal value As IValue)
			If value IsNot Nothing Then
				_Inserts.Let(fieldName,value)
			Else
				If _Inserts.ContainsKey(fieldName) Then
					_Inserts.Remove(fieldName)
				End If
			End If
		End Set
	End Property

	Property Updates(ByVal fieldName As String) As IValue
		Get
			Return _Updates.Get(fieldName)
		End Get
		Set(ByVal value As IValue)
			If value IsNot Nothing Then
				_Updates.Let(fieldName,value)
			Else
				If _Updates.ContainsKey(fieldName) Then
					_Updates.Remove(fieldName)
				End If
			End If
		End Set
	End Property
	
	Property Keys(ByVal fieldName As String) As IValue
		Get
			Return _Keys.Get(fieldName)
		End Get
		Set(ByVal value As IValue)
			If value IsNot Nothing Then
				_Keys.Let(fieldName,value)
			Else
				If _Keys.ContainsKey(fieldName) Then
					_Keys.Remove(fieldName)
				End If
			End If
		End Set
	End Property

	''' <summary>
	''' The same IValue goes to both inserts and updates; Nothing removes the field from both.
	''' </summary>
	WriteOnly Property Merges(ByVal fieldName As String) As IValue
		Set(ByVal value As IValue)
			Me.Inserts(fieldName) = value
			Me.Updates(fieldName) = value
		End Set
	End Property

	''' <summary>
	''' Makes the field a key for select, update and delete while also inserting it.
	''' </summary>
	WriteOnly Property KeyInserts(ByVal fieldName As String) As IValue
		Set(ByVal value As IValue)
			Me.Keys(fieldName) = value
			Me.Inserts(fieldName) = value
		End Set
	End Property

	Public Sub SetSQLToInserts(ByVal fieldName As String, ByVal ParamArray v As Object())
		' The arguments go as one array to ToSQLValue, and the resulting IValue is stored like any
		' other insert value.
		Me.Inserts(fieldName) = Me.TableSchema.SqlFactory.ToSQLValue(v)
	End Sub

	Public Sub SetSQLToUpdates(ByVal fieldName As String, ByVal ParamArray v As Object())
		Me.Updates(fieldName) = Me.TableSchema.SqlFactory.ToSQLValue(v)
	End Sub
	
	Public Sub SetSQLToMerges(ByVal fieldName As String, ByVal ParamArray v As Object())
		' One IValue is built and shared by both maps, so ToSQLValue runs once.
		Dim CValue As IValue = Me.TableSchema.SqlFactory.ToSQLValue(v)
		Me.Inserts(fieldName) = CValue
		Me.Updates(fieldName) = CValue
	End Sub

	Public Function Self() As CDBTableDML
		' Returns this same instance.
		Return Me
	End Function

End Class
