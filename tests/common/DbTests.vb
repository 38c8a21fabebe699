Imports System.IO
Imports teltarix.common.Cast

''' <summary>
''' CSQL, the table DML, CTransaction and the optimistic lock against a real PostgreSQL server.
''' The connection string (ODBC) comes from TEST_PG_CONNSTR; the test makes its own table.
''' </summary>
Public Class DbTests

    ''' <summary>
    ''' Table definition read by SqlTests.Schema. Its columns match the CREATE TABLE in Open: ID is
    ''' the primary key, NAME holds up to 20 characters, and PRICE has 8 digits with 2 after the
    ''' point. _SERIAL_NUMBER is the column the optimistic-lock test expects to go from 0 to 1 after
    ''' an update.
    ''' </summary>
    Private Const Desc As String = "{""common_item"":{""field"":[{""name"":""ID"",""type"":""id""},{""name"":""NAME"",""type"":""string"",""length"":20,""caption"":""Name""}," &
        "{""name"":""PRICE"",""type"":""number"",""length"":8,""fraclength"":2},{""name"":""_SERIAL_NUMBER"",""type"":""number""}],""p_key"":[""ID""]}}"

    ''' <summary>
    ''' Falls back to TEST_PG_ODBC when TEST_PG_CONNSTR is unset. It asserts rather than skips, so a
    ''' missing setting fails the test. The table is dropped and recreated on every call, so each
    ''' test starts with no rows and a serial number that defaults to 0.
    ''' </summary>
    Private Shared Function Open() As CPgSQLFactory
        Dim cs As String = If(Environment.GetEnvironmentVariable("TEST_PG_CONNSTR"), Environment.GetEnvironmentVariable("TEST_PG_ODBC"))
        Assert.False(String.IsNullOrEmpty(cs), "TEST_PG_CONNSTR (ODBC connection string of a PostgreSQL database) is not set")
        Dim f As New CPgSQLFactory(New OdbcConnectionFactory(cs))
        Using t = f.BeginTransaction()
            f.Execute(t, "drop table if exists common_item")
            f.Execute(t, "create table common_item (id numeric(10) primary key, name varchar(20), price numeric(8,2), _serial_number numeric(10) default 0)")
            t.Commit()
        End Using
        Return f
    End Function

    ''' <summary>
    ''' ID goes in as the key value and NAME and PRICE as merge values. Passing Nothing for the name
    ''' makes a DML that only addresses the row by its key, for reads, deletes and Exclude.
    ''' </summary>
    Private Shared Function Row(t As CDBTableSchema, id As Integer, name As String, Optional price As Object = Nothing) As CDBTableDML
        Dim d = t._DML
        d.KeyInserts("ID") = ToIDValue(id)
        d.Merges("NAME") = ToStrValue(name)
        d.Merges("PRICE") = ToNumValue(price)
        Return d
    End Function

    ''' <summary>
    ''' Merge on a new key inserts and on an existing key updates, as LastMergeType shows after each
    ''' call.
    ''' </summary>
    <Fact> Public Sub DmlTransactionsAndOptimisticLockOnPostgreSql()
        Dim f = Open()
        Dim item = SqlTests.Schema(f, Desc)("common_item")
        Using t = f.BeginTransaction()
            Assert.Equal(1, Row(item, 1, "Apple", 120).Insert(t))
            Row(item, 2, "Banana").Merge(t)
            Assert.Equal(MEnum.EMergeType.INSERT, t.LastMergeType)
            Row(item, 2, "Bananas", 80.5D).Merge(t)
            Assert.Equal(MEnum.EMergeType.UPDATE, t.LastMergeType)
            t.Commit()
        End Using
        Assert.Equal("Bananas", Row(item, 2, Nothing).GetDataRow()("NAME"))
        Assert.Equal(80.5D, CDec(Row(item, 2, Nothing).GetDataRow()("PRICE")))
        Using s = f.Get()
            ' Only Bananas (80.5) contains "an", and only Apple (120) begins with "Ap", so the OR
            ' of both matches gives 120 + 80.5 = 200.5.
            Assert.Equal(200.5D, CDec(f.GetValue("select sum(price) from common_item where", s.Or(s.Like("NAME", ToStrValue("an")), s.Like("NAME", ToStrValue("Ap"), MEnum.ELikeMatch.BEGIN)))))
        End Using

        ' Work not committed is rolled back when the transaction is disposed.
        Using t = f.BeginTransaction()
            ' The delete reports one row, but the transaction is never committed, so the count
            ' that follows is still 2.
            Assert.Equal(1, Row(item, 1, Nothing).Delete(t))
        End Using
        Assert.Equal(2, item._DML.GetDataTable.Rows.Count)

        ' Optimistic lock: a row read at serial 0, then saved by another user, can't be saved again.
        Dim mine = f.Exclude(Row(item, 1, Nothing))
        ' Both excludes are taken before the update, so both hold serial 0.
        Dim other = f.Exclude(Row(item, 1, Nothing))
        Using t = f.BeginTransaction(other)
            Row(item, 1, "Apricot").Update(t)
            t.Commit()
        End Using
        Assert.Equal(1D, CDec(Row(item, 1, Nothing).GetDataRow()("_SERIAL_NUMBER")))
        ' The update under other moved the serial to 1, so starting a transaction with the stale
        ' mine must raise ERR_EXCLUDE.
        Dim ex = Assert.Throws(Of CValidateException)(Sub() f.BeginTransaction(mine).Dispose())
        Assert.Equal(CommonMessage.MCommonMessage.ERR_EXCLUDE, ex.MessageId)
    End Sub

    <Fact> Public Sub KeyHandlerLoadsTheRowOfTheKey()
        Dim f = Open()
        Dim item = SqlTests.Schema(f, Desc)("common_item")
        Using t = f.BeginTransaction()
            Row(item, 5, "Cherry", 300).Insert(t)
            t.Commit()
        End Using
        Dim id As New TestInput, name As New TestInput
        id.Schema = item.Schemas("ID").KeyHandlerFactoryIs(New CKeyHandler.Factory(item.PrimaryKey))
        name.Schema = item.Schemas("NAME")
        AddHandler id.SetUpKeyHandler, Sub(s As Object, ByRef h As CKeyHandler) h.AddField(name)
        Using form = TestForm.Open(id, name)
            id.Value = 5
            Assert.True(id.RaiseValidate())
            Assert.Equal("Cherry", name.Value)
            Assert.NotNull(id.Exclude)
            MValidate.RecordMustExist(id)
            ' No row with ID 6 was ever inserted, so the existence check now fails.
            id.Value = 6
            Dim ex = Assert.Throws(Of CValidateException)(Sub() MValidate.RecordMustExist(id))
            Assert.Equal(CommonMessage.MCommonMessage.ERR_NOT_EXIST, ex.MessageId)
        End Using
    End Sub

End Class
