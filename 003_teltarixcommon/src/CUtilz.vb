''' <summary>
''' Groups three helpers. CKeyDesc pairs a table schema with upper-cased key field names.
''' CExcludeBase collects table DML objects, each paired with a serial number, for an IExclude, and
''' later calls UpdateSerial on each one inside a given transaction. CSQLParam is an IValue that
''' always reads as a null DUMMY value, while its subclasses supply a parameter name and value. In
''' CExcludeBase, the first input passed to an input-based Add becomes CauseInput, and later inputs
''' leave it unchanged.
''' </summary>
Public Class CKeyDesc
	Public TableSchema As CDBTableSchema
	Public FieldNames As New List(Of String)

	Public Shared Function GetInstance(tableSchema As CDBTableSchema, desc As ArrayList) As CKeyDesc

		Dim result As New CKeyDesc
		result.TableSchema = tableSchema

		' Each element is cast to String, so a non-string entry throws. Names are kept upper-cased
		' and in input order, with duplicates included.
		For Each f As String In desc
			result.FieldNames.Add(f.ToUpper)
		Next

		Return result

	End Function


End Class

Public MustInherit Class CExcludeBase
	Implements teltarix.common.IExclude

	''' <summary>
	''' Holds one entry per successful Add, and UpdateSerial walks the entries in insertion order.
	''' </summary>
	Protected serialHolders As New List(Of CSerialHolder)
	Public Class CSerialHolder
		Public DML As CDBTableDML
		Public SerialNumber As Decimal
	End Class

	Public MustOverride Function IsolationLevel() As System.Data.IsolationLevel Implements IExclude.IsolationLevel

	Public Sub Add(keyInput As IInput, serialNumber As Decimal) Implements IExclude.Add
		addSerialHolder(keyInput.KeyHandler().DML(True, True), serialNumber)
		If CauseInput Is Nothing Then
			CauseInput = keyInput
		End If
	End Sub

	Public Sub Add(keyInput As IInput) Implements IExclude.Add
		' No serial is passed here, so the Add(dml) overload reads it from the row instead.
		Add(keyInput.KeyHandler().DML(True, False))
		If CauseInput Is Nothing Then
			CauseInput = keyInput
		End If
	End Sub

	Public Sub Add(dml As CDBTableDML) Implements IExclude.Add
		' The row is read without a transaction. If no row comes back, nothing is recorded, so
		' UpdateSerial never reaches this DML.
		Dim r As DataRow = dml.GetDataRow(CType(Nothing, CTransaction))
		If r IsNot Nothing Then
			' If this yields Nothing, CDec turns it into 0.
			addSerialHolder(dml, CDec(Cast.MCast.NullToNothing(r.Item(FrameworkSettings.MFrameworkSettings.SerialFieldName))))
		End If
	End Sub

	Private Sub addSerialHolder(dml As CDBTableDML, serialNumber As Decimal)
		Dim sh As New CSerialHolder
		sh.DML = dml
		sh.SerialNumber = serialNumber
		serialHolders.Add(sh)
	End Sub


	Public MustOverride Sub DealExecuteException(ex As Exception) Implements IExclude.DealExecuteException

	Public MustOverride Sub ValidateSerialNumber(trans As CTransaction) Implements IExclude.ValidateSerialNumber

	Public Sub UpdateSerial(trans As CTransaction) Implements IExclude.UpdateSerial
		Dim h As CSerialHolder
		For Each h In serialHolders
			h.DML.UpdateSerial(trans)
		Next
	End Sub

	Public Property CauseInput() As IInput Implements IExclude.CauseInput

End Class

Public MustInherit Class CSQLParam
	Implements IValue

	Public Property Value(Optional trans As CTransaction = Nothing) As Object Implements IValue.Value
		Get
			Return Nothing
		End Get
		Set(value As Object)

		End Set
	End Property

	Public Sub Clear(Optional ByVal trans As CTransaction = Nothing) Implements IValue.Clear

	End Sub

	Public Function DefaultValue() As Object Implements IValue.DefaultValue
		Return Nothing
	End Function

	''' <summary>
	''' Always true, consistent with Value and DefaultValue returning Nothing.
	''' </summary>
	Public Function IsNull(Optional trans As CTransaction = Nothing) As Boolean Implements IValue.IsNull
		Return True
	End Function

	Public Function ValueType() As MEnum.EValueType Implements IValue.ValueType
		Return MEnum.EValueType.DUMMY
	End Function

	Public MustOverride Function ParamName() As String

	Public MustOverride Function Param() As Object

End Class
