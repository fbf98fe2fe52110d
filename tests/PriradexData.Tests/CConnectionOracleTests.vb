''' <summary>
''' The Oracle driver against the database stand-in (stubs/db/start.sh), reached through the
''' INET entry of tnsnames.ora, with scratch tables of the test's own session.
''' </summary>
Public Class CConnectionOracleTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own connection, session and
    ''' scratch table.
    ''' </summary>
    Private ReadOnly oCon As New CConnectionOracle

    Public Sub New()
        ' TNS_ADMIN must point at the test output folder before Open, so that the INET alias in
        ' the connection string is resolved from the tnsnames.ora found there.
        Environment.SetEnvironmentVariable("TNS_ADMIN", AppDomain.CurrentDomain.BaseDirectory)
        oCon.Open("user=cinema;password=cinema;data source=INET;")
        ' The table is temporary and belongs to this session, so rows never leak between tests.
        ' Its serial id starts at 1 in every test, which ExecuteNonQueryReturnsTheNewRowsId
        ' depends on.
        oCon.ExecuteNonQuery("create temporary table drv_test (id serial, descr varchar(20), dati bytea)")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closing ends the session, and the temporary table goes with it.
        oCon.Close()
    End Sub

    Private Function Count() As Integer
        ' Reads the count through the normal ExecuteQuery path. The result is used as an
        ' IRecordSet already positioned on its single row.
        Return CInt(CType(oCon.ExecuteQuery("select count(*) as n from drv_test"), IRecordSet).Fields("n").Value)
    End Function

    <Fact>
    Public Sub OpenOnABlankConnectionStringThrows()
        ' A string of only spaces counts as blank, and Open throws with exactly this message.
        Dim ex = Assert.Throws(Of Exception)(Function() New CConnectionOracle().Open("  "))
        Assert.Equal("Connection string is null.", ex.Message)
    End Sub

    <Fact>
    Public Sub OpenOnAnUnknownDataSourceThrows()
        ' An alias missing from tnsnames.ora makes Open throw instead of returning False.
        Assert.Throws(Of Exception)(Function() New CConnectionOracle().Open("user=cinema;password=cinema;data source=NOWHERE;"))
    End Sub

    <Fact>
    Public Sub ExecuteQueryReturnsARecordSetOnItsFirstRow()
        oCon.ExecuteNonQuery("insert into drv_test (descr) values ('a')")
        oCon.ExecuteNonQuery("insert into drv_test (descr) values ('b')")
        ' A new record set already points at row 0, so 'a' is readable without calling MoveFirst.
        Dim oRS = Assert.IsType(Of CRecordSetOracle)(oCon.ExecuteQuery("select descr from drv_test order by id"))
        Assert.Equal(0D, oRS.RecordPointer)
        Assert.Equal("a", oRS.Fields("DESCR").Value)

        ' The parameter name keeps the colon used in the SQL. The field lookup below uses "descr"
        ' where the earlier one used "DESCR", which shows names match without regard to case.
        oRS = Assert.IsType(Of CRecordSetOracle)(oCon.ExecuteQuery("select descr from drv_test where descr = :pDESCR", New clsParameters(":pDESCR", "b")))
        Assert.Equal(1D, oRS.RecordCount)
        Assert.Equal("b", oRS.Fields("descr").Value)
    End Sub

    <Fact>
    Public Sub TransactionsRollBackAndEnd()
        Assert.True(oCon.BeginTransaction())
        Assert.True(oCon.TransactionInProgress())
        ' A second BeginTransaction while one is open throws; transactions do not nest.
        Dim ex = Assert.Throws(Of Exception)(Function() oCon.BeginTransaction())
        Assert.Equal("Transaction already in progress.", ex.Message)
        oCon.ExecuteNonQuery("insert into drv_test (descr) values ('gone')")
        Assert.True(oCon.RollBack())
        ' RollBack discarded the insert, so the count is 0.
        Assert.Equal(0, Count())

        oCon.BeginTransaction()
        oCon.ExecuteNonQuery("insert into drv_test (descr) values (:pDESCR)", New clsParameters(":pDESCR", "kept"))
        ' EndTransaction commits: the row stays (count 1) and no transaction remains open.
        Assert.True(oCon.EndTransaction())
        Assert.False(oCon.TransactionInProgress())
        Assert.Equal(1, Count())
        ' RollBack with no transaction open throws.
        Assert.Throws(Of Exception)(Function() oCon.RollBack())
    End Sub

    <Fact>
    Public Sub ACommittingExecuteNonQueryEndsTheOpenTransaction()
        oCon.BeginTransaction()
        ' Commit=True ends the open transaction as well. That is why each later BeginTransaction
        ' in this test does not hit "already in progress".
        oCon.ExecuteNonQuery("insert into drv_test (descr) values ('a')", True)
        Assert.False(oCon.TransactionInProgress())
        oCon.BeginTransaction()
        ' The returning-id overload with Commit=True also commits, so 'b' survives.
        oCon.ExecuteNonQuery("insert into drv_test (descr) values ('b')", "ID", True)
        oCon.BeginTransaction()
        oCon.ExecuteNonQuery("insert into drv_test (descr) values ('gone')")
        oCon.RollBack()
        ' Only 'gone' is rolled back, which leaves 'a' and 'b': 2 rows.
        Assert.Equal(2, Count())
    End Sub

    <Fact>
    Public Sub ExecuteNonQueryReturnsTheNewRowsId()
        oCon.ExecuteNonQuery("insert into drv_test (descr) values ('a')")
        ' The first insert took id 1 from the fresh serial, so this returns 2.
        Dim nId As Decimal = oCon.ExecuteNonQuery("insert into drv_test (descr) values ('b')", "ID", True)
        Assert.Equal(2D, nId)
        ' The parameterised overload returns the id even with Commit=False: 3.
        nId = oCon.ExecuteNonQuery("insert into drv_test (descr) values (:pDESCR)", "ID", New clsParameters(":pDESCR", "c"), False)
        Assert.Equal(3D, nId)
    End Sub

    <Fact>
    Public Sub SaveStreamLeavesTheBytesInTheBlob()
        oCon.ExecuteNonQuery("insert into drv_test (descr, dati) values ('a', null)")
        ' SaveStream writes into the blob of the rows matching cWhere. The byte 250 shows that
        ' values above 127 come back unchanged.
        Assert.True(oCon.SaveStream("drv_test", "dati", "descr = 'a'", New MemoryStream(New Byte() {1, 2, 3, 250})))
        Dim oRS As IRecordSet = oCon.ExecuteQuery("select dati from drv_test")
        Assert.Equal(New Byte() {1, 2, 3, 250}, CType(oRS.Fields("dati").Value, Byte()))

        ' A where clause that matches no row throws instead of returning False.
        Assert.Throws(Of Exception)(Function() oCon.SaveStream("drv_test", "dati", "descr = 'none'", New MemoryStream(New Byte() {1})))
    End Sub

    <Fact>
    Public Sub SaveStreamInsideATransactionLeavesItToTheCaller()
        oCon.BeginTransaction()
        oCon.ExecuteNonQuery("insert into drv_test (descr, dati) values ('a', null)")
        ' Inside a caller's transaction SaveStream does not commit, so the RollBack below removes
        ' both the row and its bytes.
        Assert.True(oCon.SaveStream("drv_test", "dati", "descr = 'a'", New MemoryStream(New Byte() {9})))
        Assert.Equal(New Byte() {9}, CType(CType(oCon.ExecuteQuery("select dati from drv_test"), IRecordSet).Fields("dati").Value, Byte()))
        oCon.RollBack()
        Assert.Equal(0, Count())
    End Sub

    <Fact>
    Public Sub OracleFunctionsAndDualWork()
        ' decode(-1, -1, 0, 1) gives 0 because the first search value matches. The to_date format
        ' reads the day first, then the month.
        Dim oRS As IRecordSet = oCon.ExecuteQuery(
            "select SYSDATE as ora, nvl(null, 5) as n, decode(-1, -1, 0, 1) as d, " &
            "to_date('05-03-2024 14.07.09','DD-MM-YYYY HH24.MI.SS') as t from dual")
        ' The two-minute tolerance absorbs clock drift between database and test host.
        Assert.True(Math.Abs((CDate(oRS.Fields("ora").Value) - DateTime.Now).TotalMinutes) < 2)
        Assert.Equal(5, CInt(oRS.Fields("n").Value))
        Assert.Equal(0, CInt(oRS.Fields("d").Value))
        Assert.Equal(New DateTime(2024, 3, 5, 14, 7, 9), oRS.Fields("t").Value)
        ' Commit returns True even with no transaction open.
        Assert.True(oCon.Commit())
    End Sub

    <Fact>
    Public Sub SequencesAndCatalogViewsWork()
        Dim nFirst = CLng(CType(oCon.ExecuteQuery("select CINEMA.SEQ_VENDITE.NEXTVAL as id from dual"), IRecordSet).Fields("id").Value)
        Dim nNext = CLng(CType(oCon.ExecuteQuery("select CINEMA.SEQ_VENDITE.NEXTVAL as id from dual"), IRecordSet).Fields("id").Value)
        ' Two NEXTVAL calls in a row differ by exactly one step.
        Assert.Equal(nFirst + 1, nNext)
        ' EOF False means the catalog view returned a matching row.
        Assert.False(CType(oCon.ExecuteQuery("select table_name from user_tables where table_name = 'ELENCO_CINEMA'"), IRecordSet).EOF)
        Assert.False(CType(oCon.ExecuteQuery("select index_name from user_indexes where index_name = 'ELENCO_CINEMA_PKEY'"), IRecordSet).EOF)
    End Sub

    <Fact>
    Public Sub AlterTableAddsADateDefaultingToSysdate()
        oCon.ExecuteNonQuery("insert into drv_test (descr) values ('a')")
        oCon.ExecuteNonQuery("alter table drv_test ADD (DATA_INS DATE DEFAULT SYSDATE NOT NULL)", True)
        oCon.ExecuteNonQuery("insert into drv_test (descr) values ('b')")
        Dim oRS As IRecordSet = oCon.ExecuteQuery("select data_ins from drv_test where descr = 'b'")
        ' Row 'b' was inserted without data_ins, so its value comes from the SYSDATE default.
        Assert.True(Math.Abs((CDate(oRS.Fields("data_ins").Value) - DateTime.Now).TotalMinutes) < 2)
    End Sub

    <Fact>
    Public Sub OuterJoinsAndSubqueriesWithoutAliasWork()
        oCon.ExecuteNonQuery("insert into drv_test (descr) values ('a')")
        oCon.ExecuteNonQuery("insert into drv_test (descr) values ('b')")
        ' Inline view v holds only 'a' with n=1. The (+) outer join keeps 'b' from e, and nvl
        ' turns its missing n into 0. decode sorts 'b' first.
        Dim oRS As IRecordSet = oCon.ExecuteQuery(
            "select e.descr, nvl(v.n, 0) as n from (select descr, count(*) as n from drv_test where descr = 'a' group by descr) v, " &
            "(select descr from drv_test) e where e.descr = v.descr(+) order by decode(e.descr, 'b', 0, 1)")
        Assert.Equal(2D, oRS.RecordCount)
        Assert.Equal("b", oRS.Fields("descr").Value)
        ' Counts come back as Long, so 0L is compared, not 0.
        Assert.Equal(0L, oRS.Fields("n").Value)
        oRS.MoveNext()
        Assert.Equal(1L, oRS.Fields("n").Value)

        oRS = oCon.ExecuteQuery("select sum(n) as n from (select count(*) as n from drv_test union all select count(*) as n from drv_test)")
        ' Each count is 2, and union all keeps both, so the sum is 4. The inline view works
        ' without an alias.
        Assert.Equal(4D, CDec(oRS.Fields("n").Value))
    End Sub

End Class
