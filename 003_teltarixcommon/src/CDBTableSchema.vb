' Turns a table description into per-field CInputSchema objects that drive input controls,
' validation and combo boxes; the description is a Hashtable obtained from the late-bound property
' object and indexed by table name. FieldNames, Caption, Options, PrimaryKey, UniqueKeys and Keys
' read that description directly. Schemas reads one field's entry and applies its comma-separated
' option string. It may call itself for fields named in combo options, may build a second
' CDBTableSchema for a relate target, and finally lets the table handler adjust the result. Only
' the field-name list is cached; every other call rereads the description and builds new objects.
Imports teltarix.table
Imports teltarix.common.SCM
Imports teltarix.common.FrameworkSettings
Imports teltarix.common.Cast
Imports System.Text.RegularExpressions
Imports System.Windows.Forms

Public Class CDBTableSchema

	''' <summary>
	''' Typed as Object, so the Error calls below are late-bound; it only records schema failures.
	''' </summary>
	Private Shared _Logger As Object = log4net.LogManager.GetLogger("teltarix.common.schema")

#Region "フィールド"
	''' <summary>
	''' Used as the key into the Hashtable from Desc(), so it must match a table entry there
	''' exactly.
	''' </summary>
	Public TableName As String
	''' <summary>
	''' When set, SurrogateKeySchema returns it ahead of any ID-based choice.
	''' </summary>
	Public SpecificSurrogateKeySchema As CInputSchema = Nothing
	''' <summary>
	''' Supplies the description, SQL factory and table handler; Schemas passes this same object to
	''' any schema it builds for a relate target.
	''' </summary>
	Public LateBindProperty As IDBTableLateBindProperty
	''' <summary>
	''' Filled on the first FieldNames call and never refreshed, so later changes to the
	''' description's field list are not seen.
	''' </summary>
	Private _FieldNames As List(Of String) = Nothing
#End Region

#Region "コンストラクタ"
	Sub New(ByVal tableName As String, ByVal lateBindProperty As IDBTableLateBindProperty)
		Me.TableName = tableName

		Me.LateBindProperty = lateBindProperty
	End Sub
#End Region

#Region "処理"
	''' <summary>
	''' Returns the whole description; callers write Desc(TableName), which VB resolves as the
	''' Hashtable's default Item, giving this table's own entry.
	''' </summary>
	Public Function Desc() As Hashtable
		Return LateBindProperty.Desc()
	End Function
	Public Function SqlFactory() As CSQLFactory
		Return LateBindProperty.SqlFactory()
	End Function
	Public Function DBTableHandler() As IDBTableHandler
		Return LateBindProperty.DBTableHandler()
	End Function

	Public Function FieldNames() As List(Of String)

		' Cached after the first call, in the order of the description's "field" list;
		' CreateDataTable and ToDesc follow that order.
		If _FieldNames Is Nothing Then

			_FieldNames = New List(Of String)
			For Each ht As Hashtable In Desc(Me.TableName)("field")
				_FieldNames.Add(ht("name"))
			Next
		End If

		Return _FieldNames
	End Function

	''' <summary>
	''' True only for a single-column primary key named exactly "ID" (case-sensitive) whose field
	''' type maps to EValueType.ID; AndAlso keeps Schemas("ID") from being built unless the key
	''' matches.
	''' </summary>
	Public Function HasId() As Boolean
		Dim p_key As CKeyDesc = PrimaryKey()
		Return p_key IsNot Nothing AndAlso p_key.FieldNames.Count = 1 AndAlso p_key.FieldNames(0).Equals("ID") AndAlso Schemas("ID").ValueType.Equals(MEnum.EValueType.ID)
	End Function

	''' <summary>
	''' Chooses in order: the explicit override, then the ID field, then the MSCM dummy schema, so a
	''' non-Nothing result is returned for every table.
	''' </summary>
	Public Function SurrogateKeySchema() As CInputSchema
		If SpecificSurrogateKeySchema IsNot Nothing Then
			Return SpecificSurrogateKeySchema
		ElseIf HasId() Then
			Return Schemas("ID")
		Else
			Return MSCM.Dummy()
		End If
	End Function

	''' <summary>
	''' String comparison in List.Contains is case-sensitive, so the serial field name must match
	''' the description's spelling.
	''' </summary>
	Public Function Excludable() As Boolean
		Return FieldNames.Contains(MFrameworkSettings.SerialFieldName)
	End Function

	Public Function Caption() As String
		If Desc(TableName).ContainsKey("caption") Then
			Return Desc(TableName)("caption")
		Else
			Return Nothing
		End If
	End Function


	''' <summary>
	''' With no "option" entry, ParseOption("") still yields one entry: an empty key with an empty
	''' value.
	''' </summary>
	Public Function Options() As Dictionary(Of String, String)
		Dim opt As String = ""
		If Desc(Me.TableName).ContainsKey("option") Then
			opt = Desc(Me.TableName)("option")
		End If

		Return ParseOption(opt)
	End Function

	''' <summary>
	''' Builds a fresh CInputSchema on every call; nothing is cached. If the field is not in the
	''' description, FieldDesc returns Nothing, the With block throws, and the catch at the end
	''' rethrows it as an "invalid schema" error.
	''' </summary>
	Public Function Schemas(ByVal fieldName As String) As CInputSchema

		Try

			Dim schema As New CInputSchema
			Dim field As Hashtable = FieldDesc(fieldName)
			With field
				schema.TableSchema = Me
				schema.FieldName = fieldName
				schema.Key = fieldName

				If .ContainsKey("caption") Then schema.Caption = .Item("caption")

				If .ContainsKey("type") Then
					schema.ValueType = StrToType(.Item("type"))
					schema.IsAutoId = StrToIsAutoId(.Item("type"))
				End If

				If .ContainsKey("length") Then schema.Length = .Item("length")

				' Applied before options are read, so "max"/"min" options still override; 10 is
				' the digit count of UInt32.MaxValue (4294967295). An explicit non-zero length
				' skips these bounds.
				If schema.Length.Equals(0) AndAlso (schema.ValueType.Equals(MEnum.EValueType.ID) Or schema.ValueType.Equals(MEnum.EValueType.NUMBER)) Then
					schema.Length = 10
					schema.MaxValue = CDec(UInt32.MaxValue)
					schema.MinValue = 0
				End If


				If .ContainsKey("fraclength") Then schema.FracLength = .Item("fraclength")

				If .ContainsKey("notnull") Then schema.NotNull = .Item("notnull")

				If .ContainsKey("option") Then
					schema.Options = ParseOption(.Item("option"))
					With schema.Options
						If .ContainsKey("halign") Then
							Select Case .Item("halign").ToLower()
								Case "left"
									schema.HAlign = MEnum.EHAlign.LEFT
								Case "middle"
									schema.HAlign = MEnum.EHAlign.MIDDLE
								Case "right"
									schema.HAlign = MEnum.EHAlign.RIGHT
							End Select
						End If
						If .ContainsKey("c") Then schema.Camma = True
						If .ContainsKey("z") Then schema.ZeroPadding = True
						If .ContainsKey("trimfrac") Then schema.TrimFrac = True
						If .ContainsKey("max") Then schema.MaxValue = parseValue(.Item("max"), schema.ValueType)
						If .ContainsKey("min") Then schema.MinValue = parseValue(.Item("min"), schema.ValueType)
						If .ContainsKey("ng") Then schema.AllowNegative = True
						If .ContainsKey("def") Then schema.DefaultValue = parseValue(.Item("def"), schema.ValueType)
						' "w" turns IME on, but an "ime" option read next takes precedence because
						' it is applied afterwards.
						If .ContainsKey("w") Then
							schema.WideChar = True
							schema.ImeMode = ImeMode.[On]
						End If

						If .ContainsKey("ime") Then
							Select Case .Item("ime").ToLower()
								Case "on"
									schema.ImeMode = ImeMode.[On]
								Case "off"
									schema.ImeMode = ImeMode.[Off]
								Case "disable"
									schema.ImeMode = ImeMode.[Disable]
								Case "kana"
									schema.ImeMode = ImeMode.[KatakanaHalf]
								Case "nocontrol"
									schema.ImeMode = ImeMode.NoControl
							End Select
						End If
						' Checked only when the field has an option string, after both "w" and
						' "ime" have been applied.
						If schema.ImeMode = ImeMode.Disable Then schema.SingleByteOnly = True

						If .ContainsKey("mline") Then schema.MultiLine = True
						' Password fields turn trimming off, but a later "trim=on" turns it back
						' on.
						If .ContainsKey("pw") Then
							schema.PasswordChar = "*"c
							schema.TextTrim = False
						End If
						If .ContainsKey("trim") Then
							Select Case .Item("trim").ToLower()
								Case "on"
									schema.TextTrim = True
								Case Else
									schema.TextTrim = False
							End Select
						End If



						If .ContainsKey("regex") Then
							schema.Regex = .Item("regex")
						End If

						If .ContainsKey("cmb") Then schema.ControlType = MEnum.EControlType.COMBO

						If .ContainsKey("format") Then
							Select Case .Item("format").ToLower()
								Case "4"
									schema.DateFormatterFactory = New CDateFormatterFactory(MEnum.EDateFormatPattern.YEAR4, False, Nothing)
								Case "4w"
									schema.DateFormatterFactory = New CDateFormatterFactory(MEnum.EDateFormatPattern.YEAR4, True, Nothing)
								Case "2"
									schema.DateFormatterFactory = New CDateFormatterFactory(MEnum.EDateFormatPattern.YEAR2, False, Nothing)
								Case "2w"
									schema.DateFormatterFactory = New CDateFormatterFactory(MEnum.EDateFormatPattern.YEAR2, True, Nothing)
								Case "4k"
									schema.DateFormatterFactory = New CDateFormatterFactory(MEnum.EDateFormatPattern.YEAR4K, False, Nothing)
								Case "4kw"
									schema.DateFormatterFactory = New CDateFormatterFactory(MEnum.EDateFormatPattern.YEAR4K, True, Nothing)
								Case "2k"
									schema.DateFormatterFactory = New CDateFormatterFactory(MEnum.EDateFormatPattern.YEAR2K, False, Nothing)
								Case "2kw"
									schema.DateFormatterFactory = New CDateFormatterFactory(MEnum.EDateFormatPattern.YEAR2K, True, Nothing)
								Case "j"
									schema.DateFormatterFactory = New CDateFormatterFactory(MEnum.EDateFormatPattern.JAPANESE, False, Nothing)
								Case "jw"
									schema.DateFormatterFactory = New CDateFormatterFactory(MEnum.EDateFormatPattern.JAPANESE, True, Nothing)

							End Select
						End If

						' Unlike the other on/off options, this value is not lower-cased, so only
						' exactly "on" enables it.
						If .ContainsKey("autodd") Then
							Select Case .Item("autodd")
								Case "on"
									schema.AutoDropDown = True
								Case Else
									schema.AutoDropDown = False
							End Select

						End If

						' Needs the table's first unique key to have exactly one column; otherwise
						' the option is ignored. The key name is upper-cased and shown in both
						' lists. With a value such as "NAME;KANA", the unique key is shown only
						' when the framework settings ask for it, followed by NAME and KANA.
						If .ContainsKey("ccmb") Then
							Dim uniqueKey As String = Nothing

							Dim keyList As List(Of CKeyDesc) = Me.UniqueKeys()
							If keyList.Count > 0 AndAlso keyList(0).FieldNames.Count = 1 Then uniqueKey = keyList(0).FieldNames(0).ToUpper
							keyList = Nothing

							If uniqueKey IsNot Nothing Then
								schema.ControlType = MEnum.EControlType.COMBO
								schema.ComboKeyFields = New List(Of String)
								schema.ComboDisplayFields = New List(Of CInputSchema)
								schema.DropDownFields = New List(Of CInputSchema)
								schema.ComboKeyFields.Add(uniqueKey)
								schema.ComboDisplayWithValue = False
								schema.DropDownWithValue = False


								If Not String.IsNullOrEmpty(.Item("ccmb")) Then
									If MFrameworkSettings.ComboDisplayWithValue Then
										' Recursive call for another field of this table; any
										' failure there propagates and is wrapped again by this
										' call's catch.
										schema.ComboDisplayFields.Add(Schemas(uniqueKey))
									End If
									If MFrameworkSettings.DropDownWithValue Then
										schema.DropDownFields.Add(Schemas(uniqueKey))
									End If

									' Lists use ";" because ParseOption already splits the option
									' string on ","; the parts are neither trimmed nor
									' upper-cased.
									For Each fieldName2 As String In Regex.Split(.Item("ccmb"), ";")
										schema.ComboDisplayFields.Add(Schemas(fieldName2))
										schema.DropDownFields.Add(Schemas(fieldName2))
									Next

								Else
									schema.ComboDisplayFields.Add(Schemas(uniqueKey))
									schema.DropDownFields.Add(Schemas(uniqueKey))
								End If
							End If

						End If

						' "dd", "dp" and "dk" each replace their list outright, even one set by
						' "ccmb" above; an empty value leaves an empty list rather than Nothing.
						If .ContainsKey("dd") Then
							schema.DropDownFields = New List(Of CInputSchema)
							If Not String.IsNullOrEmpty(.Item("dd")) Then

								For Each fieldName2 As String In Regex.Split(.Item("dd"), ";")
									schema.DropDownFields.Add(Schemas(fieldName2))
								Next

							End If

						End If

						If .ContainsKey("dp") Then
							schema.ComboDisplayFields = New List(Of CInputSchema)
							If Not String.IsNullOrEmpty(.Item("dp")) Then

								For Each fieldName2 As String In Regex.Split(.Item("dp"), ";")
									schema.ComboDisplayFields.Add(Schemas(fieldName2))
								Next

							End If

						End If

						If .ContainsKey("dk") Then
							schema.ComboKeyFields = New List(Of String)
							If Not String.IsNullOrEmpty(.Item("dk")) Then

								For Each fieldName2 As String In Regex.Split(.Item("dk"), ";")
									schema.ComboKeyFields.Add(fieldName2)
								Next

							End If

						End If

						If .ContainsKey("ddvalue") Then
							Select Case .Item("ddvalue").ToLower()
								Case "on"
									schema.DropDownWithValue = True
								Case Else
									schema.DropDownWithValue = False
							End Select
						End If

						If .ContainsKey("dpvalue") Then
							Select Case .Item("dpvalue").ToLower()
								Case "on"
									schema.ComboDisplayWithValue = True
								Case Else
									schema.ComboDisplayWithValue = False
							End Select
						End If

						' Unrecognised rule values leave ComboKeyRule unchanged; the same holds
						' for "dprule" below.
						If .ContainsKey("dkrule") Then
							Select Case .Item("dkrule").ToLower()
								Case "dd"
									schema.ComboKeyRule = MEnum.EComboKeyRule.DROPDOWN
								Case "val"
									schema.ComboKeyRule = MEnum.EComboKeyRule.VALUE
								Case "val_dd"
									schema.ComboKeyRule = MEnum.EComboKeyRule.VALUE_DROPDOWN
								Case "dd_val"
									schema.ComboKeyRule = MEnum.EComboKeyRule.DROPDOWN_VALUE
							End Select
						End If

						If .ContainsKey("dprule") Then
							Select Case .Item("dprule").ToLower()
								Case "uni"
									schema.ComboDisplayRule = MEnum.EComboDisplayRule.UNI
								Case "all"
									schema.ComboDisplayRule = MEnum.EComboDisplayRule.ALL
								Case "none"
									schema.ComboDisplayRule = MEnum.EComboDisplayRule.NONE
							End Select
						End If

						' "as" takes priority: an auto-suggest field gets no SelectTableBuilder
						' here even if it is a combo or has drop-down fields.
						If .ContainsKey("as") Then
							schema.AutoSuggest = True
						ElseIf schema.ControlType.Equals(MEnum.EControlType.COMBO) Or schema.DropDownFields IsNot Nothing Then
							schema.SelectTableBuilder = New CDefaultSelectTableBuilder()
						End If

						If .ContainsKey("belong") Then
							schema.Belong = True
						End If

						If .ContainsKey("relate") Then
							' Greedy groups split on the last dot, so "A.B.C" gives table "A.B"
							' and field "C"; a value with no dot sets no relation and raises no
							' error.
							Dim m As Match = Regex.Match(.Item("relate"), "(.*)\.(.*)")

							If m.Success Then
								Dim tbl As String = m.Groups(1).Value.ToUpper
								Dim fld As String = m.Groups(2).Value.ToUpper
								Try
									' Builds a separate schema for the target table with the same
									' late-bound property, so the target must exist in the same
									' description.
									schema.Relation = New CDBTableSchema(tbl, LateBindProperty).Schemas(fld)
								Catch ex As Exception

									If MFrameworkSettings.IgnoreRelateError Then
										_Logger.Error(TableName & "." & fieldName & " : relation " & tbl & "." & fld & " is not found")
									Else
										Throw ex
									End If

								End Try
							End If
							m = Nothing
						End If



					End With

				End If
			End With

			' Only a single-column primary key whose name equals this field exactly gets a key
			' handler factory.
			If MFramework.RunTimeMode Then
				Dim p_key As CKeyDesc = PrimaryKey()
				If p_key IsNot Nothing AndAlso p_key.FieldNames.Count = 1 AndAlso p_key.FieldNames(0).Equals(fieldName) Then
					schema.KeyHandlerFactory = New CKeyHandler.Factory(p_key)
				End If
			End If

			' Runs last, so the handler sees the raw field entry and can override anything set
			' above.
			If DBTableHandler() IsNot Nothing Then
				DBTableHandler().CreateSchema(field, schema)

			End If

			Return schema

		Catch ex As Exception
			Dim msg As String = TableName & "." & fieldName & " : invalid schema"
			_Logger.Error(msg)

			' Keeps the original exception as the inner exception; nested Schemas calls produce
			' one wrapper per level.
			Throw New Exception(msg, ex)
		End Try
	End Function

	''' <summary>
	''' Linear scan comparing names exactly; returns Nothing when no entry matches.
	''' </summary>
	Public Function FieldDesc(ByVal fieldName As String) As Hashtable
		For Each ht As Hashtable In Desc(Me.TableName)("field")
			If ht("name").Equals(fieldName) Then
				Return ht
			End If
		Next
		Return Nothing
	End Function


	''' <summary>
	''' Example: "halign=right, c ,max=100" gives {halign:"right", c:"", max:"100"}. Keys are
	''' trimmed and lower-cased, values only trimmed. The greedy match makes "a=b=c" key "a=b" with
	''' value "c", and a repeated key makes Dictionary.Add throw.
	''' </summary>
	Public Shared Function ParseOption(ByVal opt As String) As Dictionary(Of String, String)
		Dim dic As New Dictionary(Of String, String)

		For Each part As String In Regex.Split(opt, ",")
			Dim m As Match = Regex.Match(part, "^(.*)=(.*)$")
			If m.Success Then
				dic.Add(m.Groups(1).Value.Trim.ToLower, m.Groups(2).Value.Trim)
			Else
				dic.Add(part.Trim.ToLower, "")
			End If
		Next
		Return dic
	End Function


	''' <summary>
	''' Converts "max", "min" and "def" option text into the field's own type; Nothing or "" gives
	''' Nothing. Date and time types go through MCast, and every other type through
	''' CValue.Regularize.
	''' </summary>
	Private Function parseValue(ByVal v As String, ByVal valueType As MEnum.EValueType) As Object
		If String.IsNullOrEmpty(v) Then

			Return Nothing
		Else
			Select Case valueType
				Case MEnum.EValueType.DATE
					Return MCast.StrToDate(v)
				Case MEnum.EValueType.DATETIME
					Return MCast.StrToDateTime(v)
				Case MEnum.EValueType.DATEMINUTE
					Return MCast.StrToDateMinute(v)
				Case MEnum.EValueType.MONTH
					Return MCast.StrToMonth(v)
				Case MEnum.EValueType.YEAR
					Return MCast.StrToYear(v)
				Case MEnum.EValueType.TIME
					Return MCast.StrToTime(v)
				Case MEnum.EValueType.MINUTE
					Return MCast.StrToMinute(v)
			End Select
			Return CValue.Regularize(v, valueType)
		End If
	End Function


	''' <summary>
	''' Primary Keyを返却
	''' </summary>
	Public Function PrimaryKey() As CKeyDesc
		' A "p_key" entry that is present but Nothing is treated the same as a missing one.
		Dim rec As Hashtable = Desc(Me.TableName)

		If rec.ContainsKey("p_key") AndAlso rec("p_key") IsNot Nothing Then
			Return CKeyDesc.GetInstance(Me, Desc(TableName)("p_key"))
		Else
			Return Nothing

		End If

	End Function

	''' <summary>
	''' Keeps description order; the "ccmb" option in Schemas relies on the first entry. Returns an
	''' empty list when "u_key" is absent.
	''' </summary>
	Public Function UniqueKeys() As List(Of CKeyDesc)
		Dim lst As New List(Of CKeyDesc)

		If Desc(Me.TableName).ContainsKey("u_key") Then
			For Each a As ArrayList In Desc(Me.TableName)("u_key")
				lst.Add(CKeyDesc.GetInstance(Me, a))
			Next
		End If

		Return lst
	End Function

	''' <summary>
	''' Same shape as UniqueKeys but read from "k_key"; each entry is an ArrayList turned into a new
	''' CKeyDesc.
	''' </summary>
	Public Function Keys() As List(Of CKeyDesc)
		Dim lst As New List(Of CKeyDesc)

		If Desc(Me.TableName).ContainsKey("k_key") Then
			For Each a As ArrayList In Desc(Me.TableName)("k_key")
				lst.Add(CKeyDesc.GetInstance(Me, a))
			Next
		End If

		Return lst
	End Function

	''' <summary>
	''' Returns a new CDBTableDML on each call; the flag is passed straight through.
	''' </summary>
	Public Function _DML(Optional ByVal useDbTableHandler As Boolean = True) As CDBTableDML
		Return New CDBTableDML(Me, useDbTableHandler)

	End Function

	Public Function [Self]() As CDBTableSchema
		Return Me
	End Function

	''' <summary>
	''' Calls Schemas for every field, so one invalid field makes this throw.
	''' </summary>
	Public Function CreateDataTable() As DataTable
		Dim tbl As New DataTable(TableName)
		For Each fieldName As String In FieldNames()
			tbl.Columns.Add(fieldName, ToVBType(Schemas(fieldName).ValueType))
		Next
		Return tbl
	End Function

	''' <summary>
	''' Writes only the basic field attributes: caption and options are dropped. TypeToStr is called
	''' without autoId, so an autoid field is written as "id" with the flag kept under "isautoid".
	''' </summary>
	Public Function ToDesc() As Hashtable
		Dim dic As New Hashtable
		dic.Add("name", TableName)

		Dim lst As New ArrayList()
		For Each fieldName As String In FieldNames()
			Dim schema As CInputSchema = Schemas(fieldName)
			Dim field As New Hashtable
			field.Add("name", fieldName)
			field.Add("type", TypeToStr(schema.ValueType))
			field.Add("isautoid", schema.IsAutoId)
			field.Add("length", schema.Length)
			field.Add("fraclength", schema.FracLength)
			field.Add("notnull", schema.NotNull)
			field.Add("widechar", schema.WideChar)

			lst.Add(field)
			schema = Nothing
		Next
		dic.Add("field", lst)


		Return dic
	End Function

	''' <summary>
	''' Reverses StrToType; "text" and "string" both come back as "string", and DUMMY or any
	''' unlisted type gives Nothing.
	''' </summary>
	Public Shared Function TypeToStr(ByVal type As MEnum.EValueType, Optional ByVal autoId As Boolean = False) As String
		Select Case type
			Case MEnum.EValueType.STRING
				Return "string"
			Case MEnum.EValueType.ID
				If autoId Then
					Return "autoid"
				Else
					Return "id"
				End If
			Case MEnum.EValueType.NUMBER
				Return "number"
			Case MEnum.EValueType.POSTAL
				Return "postal"
			Case MEnum.EValueType.BOOL
				Return "bool"
			Case MEnum.EValueType.DATE
				Return "date"
			Case MEnum.EValueType.DATETIME
				Return "datetime"
			Case MEnum.EValueType.DATEMINUTE
				Return "dateminute"
			Case MEnum.EValueType.YEAR
				Return "year"
			Case MEnum.EValueType.MONTH
				Return "month"
			Case MEnum.EValueType.TIME
				Return "time"
			Case MEnum.EValueType.MINUTE
				Return "minute"
			Case Else
				Return Nothing
		End Select
	End Function

	''' <summary>
	''' Any unlisted string, including upper-case spellings, maps to DUMMY.
	''' </summary>
	Public Shared Function StrToType(ByVal str As String) As MEnum.EValueType
		Select Case str
			Case "string", "text"
				Return MEnum.EValueType.STRING
			Case "id", "autoid"
				Return MEnum.EValueType.ID
			Case "number"
				Return MEnum.EValueType.NUMBER
			Case "postal"
				Return MEnum.EValueType.POSTAL
			Case "bool"
				Return MEnum.EValueType.BOOL
			Case "date"
				Return MEnum.EValueType.DATE
			Case "datetime"
				Return MEnum.EValueType.DATETIME
			Case "dateminute"
				Return MEnum.EValueType.DATEMINUTE
			Case "year"
				Return MEnum.EValueType.YEAR
			Case "month"
				Return MEnum.EValueType.MONTH
			Case "time"
				Return MEnum.EValueType.TIME
			Case "minute"
				Return MEnum.EValueType.MINUTE
			Case Else
				Return MEnum.EValueType.DUMMY
		End Select
	End Function

	''' <summary>
	''' Uses String.Equals, so only exactly "autoid" counts; "id" gives the same type without the
	''' flag.
	''' </summary>
	Public Shared Function StrToIsAutoId(ByVal str As String) As Boolean
		Return str.Equals("autoid")
	End Function

#End Region


End Class
