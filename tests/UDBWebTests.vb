' UDBWeb against the UDBW stand-in that stubs/start.sh starts (UDBW_URL points elsewhere).
' One class: UDBWeb is all Shared, so its tests run one at a time.
Public Class UDBWebTests
    Private Shared ReadOnly Url As String = If(Environment.GetEnvironmentVariable("UDBW_URL"), "http://127.0.0.1:5080/")

    Public Sub New()
        UDBWeb.SetConnectionString(Url)
        UDBWeb.Connected()
    End Sub

    <Fact>
    Public Sub ConnectedSignsInAndIsFalseWhereNothingListens()
        Assert.True(UDBWeb.Connected())
        Assert.Equal("1", UDBWeb.ExecuteScalar("SELECT 1"))
        ' Nothing listens on port 9, so Connected must answer False; the constructor restores the
        ' address before the next test.
        UDBWeb.SetConnectionString("http://127.0.0.1:9/")
        Assert.False(UDBWeb.Connected())
    End Sub

    <Fact>
    Public Sub ExecuteWritesWithoutParametersWithOneAndWithAList()
        UDBWeb.Execute("DROP TABLE IF EXISTS t_execute")
        UDBWeb.Execute("CREATE TABLE t_execute (id INT, name VARCHAR(20))")
        ' Execute answers the rows-affected count as an Integer.
        Assert.Equal(1, UDBWeb.Execute("INSERT INTO t_execute VALUES (1, 'a')"))
        Assert.Equal(1, UDBWeb.Execute("INSERT INTO t_execute VALUES (@id, 'b')", New SqlParameter("@id", 2)))
        ' Both rows have id <= 2, so the UPDATE affects 2 rows.
        Assert.Equal(2, UDBWeb.Execute("UPDATE t_execute SET name = @name WHERE id <= @id",
                                       {New SqlParameter("@name", "c"), New SqlParameter("@id", 2)}))
        ' GROUP_CONCAT(id, name) glues each row's id and name, as 1 and 'c' to "1c", and joins the
        ' rows with commas.
        Assert.Equal("1c,2c", UDBWeb.ExecuteScalar("SELECT GROUP_CONCAT(id, name ORDER BY id) FROM t_execute"))
    End Sub

    <Fact>
    Public Sub SelectTableReadsRowsAndEmptiesALoneMinus100Row()
        Dim tb = UDBWeb.SelectTable("SELECT 1 AS id, 'An' AS name UNION ALL SELECT 2, 'Bình'")
        Assert.Equal(2, tb.Rows.Count)
        Assert.Equal("Bình", tb.Rows(1)("name"))
        Assert.Equal("x", UDBWeb.SelectTable("SELECT @v AS v", New SqlParameter("@v", "x")).Rows(0)("v"))
        ' Compared as text, so the check holds whatever numeric type the sum's column gets.
        Assert.Equal("3", UDBWeb.SelectTable("SELECT @a + @b AS v", {New SqlParameter("@a", 1), New SqlParameter("@b", 2)}).Rows(0)("v").ToString())
        ' A result whose only row holds -100 comes back with no rows, whether the -100 is written
        ' in the SQL or sent as a parameter.
        Assert.Equal(0, UDBWeb.SelectTable("SELECT -100 AS v").Rows.Count)
        Assert.Equal(0, UDBWeb.SelectTable("SELECT @v AS v", New SqlParameter("@v", -100)).Rows.Count)
        ' With a second row beside it, the -100 row is kept: 2 rows.
        Assert.Equal(2, UDBWeb.SelectTable("SELECT -100 AS v UNION ALL SELECT 5").Rows.Count)
    End Sub

    <Fact>
    Public Sub ExecuteScalarAnswersTheValueAsText()
        Assert.Equal("3", UDBWeb.ExecuteScalar("SELECT 1 + 2"))
        Assert.Equal("Bình", UDBWeb.ExecuteScalar("SELECT @v", New SqlParameter("@v", "Bình")))
        Assert.Equal("xy", UDBWeb.ExecuteScalar("SELECT CONCAT(@a, @b)", {New SqlParameter("@a", "x"), New SqlParameter("@b", "y")}))
    End Sub

    <Fact>
    Public Sub ExecuteNonQueryAnswersRowsAffectedAsText()
        UDBWeb.Execute("DROP TABLE IF EXISTS t_nonquery")
        UDBWeb.Execute("CREATE TABLE t_nonquery (n INT)")
        ' ExecuteNonQuery answers the same count as Execute, but as text: one INSERT of two rows
        ' gives "2".
        Assert.Equal("2", UDBWeb.ExecuteNonQuery("INSERT INTO t_nonquery VALUES (1), (2)"))
    End Sub

    <Fact>
    Public Sub ExecuteSPRunsAProcedureWithoutParametersWithOneAndWithAList()
        UDBWeb.Execute("DROP TABLE IF EXISTS t_sp")
        UDBWeb.Execute("CREATE TABLE t_sp (n INT)")
        UDBWeb.Execute("CREATE OR REPLACE PROCEDURE p_sp_none() INSERT INTO t_sp VALUES (0)")
        UDBWeb.Execute("CREATE OR REPLACE PROCEDURE p_sp_one(IN p_a INT) INSERT INTO t_sp VALUES (p_a)")
        UDBWeb.Execute("CREATE OR REPLACE PROCEDURE p_sp_two(IN p_a INT, IN p_b INT) INSERT INTO t_sp VALUES (p_a), (p_b)")
        Assert.Equal(1, UDBWeb.ExecuteSP("p_sp_none"))
        Assert.Equal(1, UDBWeb.ExecuteSP("p_sp_one", New SqlParameter("@p_a", 1)))
        ' The count follows the rows the procedure inserts: p_sp_two inserts two rows, so 2.
        Assert.Equal(2, UDBWeb.ExecuteSP("p_sp_two", {New SqlParameter("@p_a", 2), New SqlParameter("@p_b", 3)}))
        ' 0 comes from p_sp_none, 1 from p_sp_one, and 2 and 3 from p_sp_two.
        Assert.Equal("0,1,2,3", UDBWeb.ExecuteScalar("SELECT GROUP_CONCAT(n ORDER BY n) FROM t_sp"))
    End Sub

    <Fact>
    Public Sub SelectTableSPReadsRowsAndEmptiesTheMarkerRows()
        UDBWeb.Execute("CREATE OR REPLACE PROCEDURE p_rows() SELECT 1 AS n UNION ALL SELECT 2")
        UDBWeb.Execute("CREATE OR REPLACE PROCEDURE p_minus() SELECT -100 AS n")
        UDBWeb.Execute("CREATE OR REPLACE PROCEDURE p_echo(IN p_a INT) SELECT p_a AS n")
        UDBWeb.Execute("CREATE OR REPLACE PROCEDURE p_xoa(IN p_a INT) SELECT p_a AS XoaDuLieu")
        UDBWeb.Execute("CREATE OR REPLACE PROCEDURE p_sum(IN p_a INT, IN p_b INT) SELECT p_a + p_b AS n")
        UDBWeb.Execute("CREATE OR REPLACE PROCEDURE p_xoa_sum(IN p_a INT, IN p_b INT) SELECT p_a + p_b AS XoaDuLieu")
        Assert.Equal(2, UDBWeb.SelectTableSP("p_rows").Rows.Count)
        ' Without parameters, a lone -100 row from a procedure is emptied as in SelectTable.
        Assert.Equal(0, UDBWeb.SelectTableSP("p_minus").Rows.Count)
        ' With a parameter, the -100 row from p_echo is kept.
        Assert.Equal("-100", UDBWeb.SelectTableSP("p_echo", New SqlParameter("@p_a", -100)).Rows(0)("n").ToString())
        ' A result column named XoaDuLieu empties the result, whatever its value.
        Assert.Equal(0, UDBWeb.SelectTableSP("p_xoa", New SqlParameter("@p_a", 1)).Rows.Count)
        Dim pair = {New SqlParameter("@p_a", 1), New SqlParameter("@p_b", 2)}
        Assert.Equal("3", UDBWeb.SelectTableSP("p_sum", pair).Rows(0)("n").ToString())
        Assert.Equal(0, UDBWeb.SelectTableSP("p_xoa_sum", pair).Rows.Count)
    End Sub

    <Fact>
    Public Sub RollBackUndoesAndCommitKeepsTheRows()
        UDBWeb.Execute("DROP TABLE IF EXISTS t_transaction")
        UDBWeb.Execute("CREATE TABLE t_transaction (n INT)")
        UDBWeb.BeginTransaction()
        Assert.True(UDBWeb.InTransaction)
        UDBWeb.Execute("INSERT INTO t_transaction VALUES (1)")
        Assert.Equal("1", UDBWeb.ExecuteScalar("SELECT COUNT(*) FROM t_transaction"))
        UDBWeb.RollBack()
        Assert.False(UDBWeb.InTransaction)
        UDBWeb.BeginTransaction()
        UDBWeb.Execute("INSERT INTO t_transaction VALUES (2)")
        UDBWeb.Commit()
        Assert.False(UDBWeb.InTransaction)
        ' The rollback removed row 1, so only the committed 2 is left.
        Assert.Equal("2", UDBWeb.ExecuteScalar("SELECT GROUP_CONCAT(n) FROM t_transaction"))
    End Sub
End Class
