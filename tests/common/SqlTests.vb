Imports System.IO
Imports teltarix.common.Cast

Public Class SqlTests

    ''' <summary>
    ''' The table "item" has six fields: ID, NAME as a 20-long string, PRICE as an 8-long number
    ''' with 2 fraction digits, DAY, OK, and _SERIAL_NUMBER. ID is the primary key. None of the DML
    ''' below sets _SERIAL_NUMBER, so it appears in no expected statement.
    ''' </summary>
    Private Const ItemDesc As String = "{""item"":{""field"":[{""name"":""ID"",""type"":""id""},{""name"":""NAME"",""type"":""string"",""length"":20}," &
        "{""name"":""PRICE"",""type"":""number"",""length"":8,""fraclength"":2},{""name"":""DAY"",""type"":""date""},{""name"":""OK"",""type"":""bool""}," &
        "{""name"":""_SERIAL_NUMBER"",""type"":""number""}],""p_key"":[""ID""]}}"

    ''' <summary>
    ''' The JSON is parsed into a hashtable and given to CDBSchema together with the factory. The
    ''' factory is what makes the same description produce each dialect's quoting and literals.
    ''' </summary>
    Friend Shared Function Schema(f As CSQLFactory, Optional desc As String = ItemDesc) As CDBSchema
        Return CDBSchema.CreateInstance(MJson.MakeHash(New StringReader(desc)), f)
    End Function

    Private Shared Function Dml(f As CSQLFactory) As CDBTableDML
        ' ID goes in through Keys, so it appears only in where clauses. PRICE goes in through
        ' Updates, so it appears only in the update's set list. The plain fields NAME, DAY and OK
        ' make up the insert, which is why the expected insert has no ID or PRICE.
        Dim d = Schema(f)("item")._DML(False)
        d.Keys("ID") = ToIDValue(7)
        d("NAME") = ToStrValue("O'Neil")
        d.Updates("PRICE") = ToNumValue(12.5D)
        d("DAY") = ToDateValue(#2024/01/02#)
        d("OK") = ToBoolValue(True)
        Return d
    End Function

    Private Shared Function Code(f As CSQLFactory, build As Action(Of CSQL)) As String
        Using s = f.Get(Nothing)
            build(s)
            ' Every run of whitespace becomes one space and the ends are trimmed. This lets the
            ' expected strings ignore the builder's line breaks. The Using disposes the CSQL even
            ' when the build throws.
            Return System.Text.RegularExpressions.Regex.Replace(s.Code, "\s+", " ").Trim
        End Using
    End Function

    <Fact> Public Sub BuildersWriteTheSqlOfEachDialect()
        Dim cases = New Object() {
            New Object() {New CPgSQLFactory(Nothing),
                "insert into item ( NAME , DAY , OK ) values ( 'O''Neil' , '2024/01/02' , TRUE )",
                "update item set PRICE = 12.5 where ID = 7", "delete from item where ID = 7",
                "select * from item where ID = 7 and (1 = 1 and NAME like 'O''N#_%' escape '#')"},
            New Object() {New CSqlSQLFactory(Nothing, True),
                "insert into [item] ( [NAME] , [DAY] , [OK] ) values ( N'O''Neil' , '2024/01/02' , 1 )",
                "update [item] set [PRICE] = 12.5 where [ID] = 7", "delete from [item] where [ID] = 7",
                "select * from [item] where [ID] = 7 and (1 = 1 and [NAME] like N'O''N#_%' escape '#')"},
            New Object() {New COracleSQLFactory(Nothing),
                "insert into ""item"" ( ""NAME"" , ""DAY"" , ""OK"" ) values ( 'O''Neil' , to_date('2024/01/02','yyyy/mm/dd') , 1 )",
                "update ""item"" set ""PRICE"" = 12.5 where ""ID"" = 7", "delete from ""item"" where ""ID"" = 7",
                "select * from ""item"" where ""ID"" = 7 and (1 = 1 and ""NAME"" like 'O''N#_%' escape '#')"},
            New Object() {New CAccessSQLFactory(Nothing),
                "insert into [item] ( [NAME] , [DAY] , [OK] ) values ( 'O''Neil' , #2024/01/02# , true )",
                "update [item] set [PRICE] = 12.5 where [ID] = 7", "delete from [item] where [ID] = 7",
                "select * from [item] where [ID] = 7 and (1 = 1 and [NAME] like 'O''N_%')"}}
        ' Each case is the factory followed by the expected insert, update, delete and select.
        ' PostgreSQL leaves names bare. SQL Server wraps them in brackets and prefixes strings
        ' with N. Oracle uses double quotes and to_date. Access uses brackets and #date#.
        For Each c As Object() In cases
            Dim f As CSQLFactory = c(0)
            Dim d = Dml(f)
            Assert.Equal(CStr(c(1)), Code(f, Sub(s) s.SetInsertCommand(d)))
            Assert.Equal(CStr(c(2)), Code(f, Sub(s) s.SetUpdateCommand(d)))
            Assert.Equal(CStr(c(3)), Code(f, Sub(s) s.SetDeleteCommand(d)))
            ' The where condition comes from a separate CSQL of the same factory. A BEGIN match
            ' appends % to the value, and every dialect but Access escapes the literal underscore
            ' with '#'.
            Dim sq = f.Get(Nothing)
            ' Where is set only after the insert, update and delete are checked, so only the
            ' select carries the extra condition.
            d.Where = sq.And(sq.Like("NAME", ToStrValue("O'N_"), MEnum.ELikeMatch.BEGIN))
            Assert.Equal(CStr(c(4)), Code(f, Sub(s) s.SetSelectCommand(d)))
        Next
    End Sub

    <Fact> Public Sub ConditionsSkipEmptyValuesAndTranslateDates()
        Dim f As New CPgSQLFactory(Nothing)
        Dim s = f.Get(Nothing)
        ' An empty value makes a condition vanish as an empty string rather than compare with
        ' null.
        Assert.Equal("", s.Eq("A", ToStrValue(Nothing)))
        ' And starts from 1 = 1 and drops empty terms, so B with no value disappears. If every
        ' term were dropped, the group would still be true. The double space comes from the
        ' joiner.
        Assert.Equal("(1 = 1  and A = 'x')", s.And(s.Eq("A", ToStrValue("x")), s.Eq("B", ToNumValue(Nothing))))
        ' Or starts from 1 = 0, so it is false when it has no terms and does not change the result
        ' otherwise.
        Assert.Equal("(1 = 0  or A = 'x' or B = 2)", s.Or(s.Eq("A", ToStrValue("x")), s.Eq("B", ToNumValue(2))))
        ' Dates become whole-day bounds: the start at 00:00:00 and the end at 23:59:59. This way
        ' the last day is fully included.
        Assert.Equal("D between '2024/04/01 00:00:00' and '2024/04/30 23:59:59'", s.Between("D", ToDateValue(#2024/04/01#), ToDateValue(#2024/04/30#)))
        ' With no upper bound, only the lower bound is written, as a >= condition.
        Assert.Equal("D >= '2024/04/01 00:00:00'", s.Between("D", ToDateValue(#2024/04/01#), ToDateValue(Nothing)))
        ' A constant marked NUMBER whose text is not a number is refused with ArgumentException
        ' instead of being written into the SQL.
        Assert.Throws(Of ArgumentException)(Sub() s.NotEq("B", ToConstValue("1 or 1=1", MEnum.EValueType.NUMBER)))
    End Sub

End Class
