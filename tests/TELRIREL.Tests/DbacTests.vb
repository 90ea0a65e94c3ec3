''' <summary>
''' Exercises DBAC against the PostgreSQL test database in three ways: a plain session that fills,
''' executes, reads and lists tables; a transactional session whose rollback is left to the caller;
''' and the dialect helpers, whose SQL fragments are checked as text and also run on the server. The
''' constructor reloads mst_tiku with two rows before each test.
''' </summary>
Public Class DbacTests

    Public Sub New()
        Start()
        ' Clearing the table first leaves exactly these two rows, which the counts below rely on.
        Exec("delete from mst_tiku")
        Exec("insert into mst_tiku values (1,'東京'),(2,'大阪')")
    End Sub

    <Fact>
    Public Sub DbacOpensFillsExecutesListsAndCloses()
        Dim dba As New DBAC(Nothing, False)
        dba.OpenDB(False)
        Assert.False(dba.IsClose)
        Dim dt As New DataTable
        dba.Fill("select * from mst_tiku order by tiku_code", dt)
        Assert.Equal({"東京", "大阪"}, dt.Rows.Cast(Of DataRow).Select(Function(r) r("tiku_name")))
        dba.ExecuteNonQuery("update mst_tiku set tiku_name = '京都' where tiku_code = 2")
        Assert.Equal("京都", dba.ExecuteScalar("select tiku_name from mst_tiku where tiku_code = 2"))
        Dim rdr = dba.ExecuteReader("select count(*) from mst_tiku")
        Assert.True(rdr.Read())
        ' count(*) comes back as a PostgreSQL bigint, hence the Long.
        Assert.Equal(2L, rdr(0))
        rdr.Close()
        ' True while the delete removes a row and False when it removes none, but a missing table
        ' raises the server's exception instead of returning False.
        Assert.True(dba.ExecuteExists("delete from mst_tiku where tiku_code = 1"))
        Assert.False(dba.ExecuteExists("delete from mst_tiku where tiku_code = 1"))
        Assert.IsType(Of Npgsql.PostgresException)(Record.Exception(Function() dba.ExecuteExists("delete from mst_none")))
        ' Upper-case names are found although the catalog holds them in lower case, as the
        ' TableList check shows.
        Assert.True(dba.IsTableExist("MST_TIKU"))
        Assert.False(dba.IsTableExist("MST_NONE"))
        Assert.Contains("mst_tiku", dba.TableList.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("TABLE_NAME"))))
        Assert.NotNull(dba.IndexList)
        dba.CloseDB()
        ' The delete is still there after CloseDB with no commit, so a session opened with False
        ' applies each statement at once.
        Assert.Equal(1L, Exec("select count(*) from mst_tiku"))
    End Sub

    <Fact>
    Public Sub DbacTransactionIsLeftToCaller()
        Dim dba As New DBAC(Nothing, False)
        dba.OpenDB(True)
        dba.ExecuteNonQuery("insert into mst_tiku values (3,'名古屋')")
        Assert.Equal(3L, dba.ExecuteScalar("select count(*) from mst_tiku"))
        ' The caller ends the transaction through trn, and after the rollback the third row is
        ' gone.
        dba.trn.Rollback()
        dba.CloseDB()
        Assert.Equal(2L, Exec("select count(*) from mst_tiku"))
    End Sub

    <Fact>
    Public Sub DbacDialectHelpersGivePostgreSql()
        Dim dba As New DBAC(Nothing, False)
        Assert.Equal(3, dba.INT_DBMODE)
        Assert.Equal("'", dba.DateSepa)
        Assert.Equal(" || ", dba.AndSepa)
        Assert.Equal(" case  when a=1 then 'x' else 'z' end ", dba.sqlCase({"a=1", "'x'", "'z'"}))
        ' Two items give an empty string, while five give two when/then pairs plus an else, so
        ' tiku_code 2 yields '二'.
        Assert.Equal("", dba.sqlCase({"a=1", "'x'"}))
        Assert.Equal("NUMERIC", dba.SQLType("Int"))
        Assert.Equal("NUMERIC", dba.SQLType("Double"))
        Assert.Equal("VARCHAR(20)", dba.SQLType("String", 20))
        Assert.Equal("TIMESTAMP", dba.SQLType("DateTime"))
        Assert.Equal("BYTEA", dba.SQLType("Byte[]"))
        Assert.Equal("BOOLEAN", dba.SQLType("BOOLEAN"))
        ' The helpers' SQL runs on the server as written.
        dba.OpenDB(False)
        Dim sql As String = "select " & dba.sqlCase({"tiku_code = 1", "'一'", "tiku_code = 2", "'二'", "'他'"})
        sql &= ", " & dba.sqlNumber("'12.5'") & ", " & dba.sqlDate("'2026/03/01'", "YYYY/MM/DD")
        ' With a format, sqlChar renders that part of the date, here the current year as text.
        sql &= ", " & dba.sqlDate("'2026-03-02'") & ", " & dba.sqlChar("tiku_code") & ", " & dba.sqlChar("current_date", "YYYY")
        sql &= " from mst_tiku where tiku_code = 2"
        Dim dt As New DataTable
        dba.Fill(sql, dt)
        dba.CloseDB()
        Assert.Equal(New Object() {"二", 12.5D, #3/1/2026#, #3/2/2026#, "2", Today.Year.ToString()}, dt.Rows(0).ItemArray)
    End Sub
End Class
