Imports System.IO
Imports System.Windows.Forms
Imports Mono.Data.Sqlite
Imports clsTANAKAN_SUB
Imports Xunit

' Each test uses the library as a caller does: a new instance, the key (1, 1, TNMTNO) set, one call,
' against a database of its own made from the shipped schema.
Public Class TANAKANTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for every test, so each test gets its own GUID-named folder, and
    ''' Dispose deletes it with the database inside.
    ''' </summary>
    Private ReadOnly mstrDir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName
    Private ReadOnly mstrDB As String = Path.Combine(mstrDir, "TANAKAN.db")
    ''' <summary>
    ''' The log and the default settings file sit in the application folder, which all tests share;
    ''' xUnit runs the tests of one class one at a time, so the constructor can reset them.
    ''' </summary>
    Private ReadOnly mstrLOG As String = Path.Combine(Application.StartupPath, "clsCommDB.log")

    Public Sub New()
        ' Points the settings file in the application folder at this test's own database.
        File.WriteAllText(Path.Combine(Application.StartupPath, "clsCommDB.ini"), "Data Source=" & mstrDB)
        ' File.Delete ignores a missing file, and clearing the log means the log checks see only
        ' this test's lines.
        File.Delete(mstrLOG)
        ' The whole script goes through one command, so it may hold several statements.
        subExec(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema.sql")))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(mstrDir, True)
    End Sub

    Private Sub subExec(ByVal strSQL As String, ParamArray objValues() As Object)
        Using cnnSqlite As New SqliteConnection("Data Source=" & mstrDB), cmdSqlite As New SqliteCommand(strSQL, cnnSqlite)
            cnnSqlite.Open()
            For intCount As Integer = 0 To objValues.Length - 1
                cmdSqlite.Parameters.AddWithValue("@p" & intCount, objValues(intCount))
            Next
            cmdSqlite.ExecuteNonQuery()
        End Using
    End Sub

    Private Sub subInsert(ByVal strTable As String, ParamArray objValues() As Object)
        ' subInsert("T", a, b) runs "INSERT INTO T VALUES (@p0,@p1)"; with no column list, the
        ' values must follow the table's column order.
        subExec("INSERT INTO " & strTable & " VALUES (" &
                String.Join(",", Enumerable.Range(0, objValues.Length).Select(Function(i) "@p" & i)) & ")", objValues)
    End Sub

    ' SYOHN (KAISYA, TENPO, BUMON, CD, SIIRE, MAKER, KISETU, SSDATE): only 4901234567890 fits company 1, store 1, season 2, date after 20260101
    Private Sub subSYOHN()
        subInsert("SYOHN", 1, 1, 10, 4901234567890L, 0, 0, 2, 20260601)
        subInsert("SYOHN", 1, 2, 20, 4901234567891L, 0, 0, 2, 20260601)
        subInsert("SYOHN", 1, 1, 30, 4901234567892L, 0, 0, 5, 20260601)
        subInsert("SYOHN", 2, 1, 40, 4901234567893L, 0, 0, 2, 20260601)
        ' Fails only the date condition, so jobs that filter on company and season alone still
        ' pick it.
        subInsert("SYOHN", 1, 1, 50, 4901234567894L, 0, 0, 2, 20251201)
    End Sub

    ' The key's rows as "TTENPO,TBUMON,TJAN,TYOU,TANA;…"
    Private Function fncRows(Optional ByVal intTNMTNO As Integer = 1) As String
        ' The rows are ordered by TTENPO, then TJAN, and each is joined as, for example,
        ' "1,10,4901234567890,1,0"; with no rows, group_concat gives NULL, which Convert.ToString
        ' turns into "".
        Using cnnSqlite As New SqliteConnection("Data Source=" & mstrDB), cmdSqlite As New SqliteCommand(
            "SELECT group_concat(R, ';') FROM (SELECT TTENPO || ',' || TBUMON || ',' || TJAN || ',' || TYOU || ',' || TANA AS R" &
            " FROM TANAKAN WHERE KAISYA = 1 AND TENPO = 1 AND TNMTNO = @p0 ORDER BY TTENPO, TJAN)", cnnSqlite)
            cnnSqlite.Open()
            cmdSqlite.Parameters.AddWithValue("@p0", intTNMTNO)
            Return Convert.ToString(cmdSqlite.ExecuteScalar())
        End Using
    End Function

    Private Function fncNew(Optional ByVal intTNMTNO As Integer = 1) As mclsTANAKAN_SUB
        Return New mclsTANAKAN_SUB With {.mintKAISYA = 1, .mintTENPO = 1, .mintTNMTNO = intTNMTNO}
    End Function

    Private Function fncTable(ByVal strColumns As String, ParamArray strRows() As String) As DataTable
        Dim dtbTable As New DataTable
        For Each strColumn As String In strColumns.Split(","c)
            ' Every column is Long, so the split strings are converted on Rows.Add; a column list
            ' with no rows gives the empty table of the clearing test.
            dtbTable.Columns.Add(strColumn, GetType(Long))
        Next
        For Each strRow As String In strRows
            dtbTable.Rows.Add(strRow.Split(","c))
        Next
        Return dtbTable
    End Function

    Private Function fncStores() As DataTable
        ' Store 99999 sits between stores 1 and 2, so each expected string shows whether a job
        ' skips it.
        Return fncTable("TENPO,SYOHN", "1,4901234567890", "99999,4901234567891", "2,4900000000001")
    End Function

    <Fact>
    Public Sub MT0211_registers_live_orders_in_range_and_reads_them_back()
        ' item: store, supplier, maker, HATEN, HATDATE; only 890 and 891 fit
        For Each objRow As Object() In {New Object() {4901234567890L, 1, 100, 200, 3, 20261231},
                                        New Object() {4901234567891L, 2, 100, 200, 1, 0},
                                        New Object() {4901234567892L, 2, 100, 200, 0, 0},
                                        New Object() {4901234567893L, 1, 999, 200, 1, 0},
                                        New Object() {4901234567894L, 1, 100, 999, 1, 0},
                                        New Object() {4901234567895L, 1, 100, 200, 1, 20261201},
                                        New Object() {4901234567896L, 5, 100, 200, 1, 0}}
            ' Company 1, the store, BUMON as store times 10, the JAN, the supplier, the maker,
            ' season 0 and date 0, in the column order noted above subSYOHN.
            subInsert("SYOHN", 1, objRow(1), objRow(1) * 10, objRow(0), objRow(2), objRow(3), 0, 0)
            subInsert("SYOHN_H", 1, objRow(1), objRow(0), objRow(4), objRow(5))
        Next
        Dim objTANAKAN As mclsTANAKAN_SUB = fncNew()
        With objTANAKAN
            ' Against these ranges, 892 has HATEN 0, 893 and 894 lie outside the supplier and
            ' maker ranges, 895's HATDATE falls before mintDate, and 896's store lies outside 1 to
            ' 3.
            .mintTenpo_S = 1 : .mintTenpo_E = 3
            .mintSiire_S = 100 : .mintSiire_E = 100
            .mintMaker_S = 200 : .mintMaker_E = 200
            .mintDate = 20261215
        End With
        Dim dtbTable As New DataTable

        Assert.True(objTANAKAN.FncTANAKAN_SET_MT0211_Go(dtbTable))

        ' The rows carry BUMON from SYOHN, with TYOU 1 and TANA 0, and the same rows come back in
        ' the table handed in as store, BUMON and JAN.
        Assert.Equal("1,10,4901234567890,1,0;2,20,4901234567891,1,0", fncRows())
        Assert.Equal({"1,10,4901234567890", "2,20,4901234567891"},
                     dtbTable.Rows.Cast(Of DataRow).Select(Function(r) String.Join(",", r.ItemArray)))
    End Sub

    <Fact>
    Public Sub MT0223_registers_each_row_but_store_99999()
        Assert.True(fncNew().FncTANAKAN_SET_MT0223_Go(fncStores()))
        ' Store 99999 is left out, and store 2 comes second only because fncRows sorts by TTENPO.
        Assert.Equal("1,0,4901234567890,1,0;2,0,4900000000001,1,0", fncRows())
    End Sub

    <Fact>
    Public Sub MT0714_registers_each_row_but_store_99999_with_TANA_1()
        Assert.True(fncNew().FncTANAKAN_SET_MT0714_Go(fncStores()))
        Assert.Equal("1,0,4901234567890,1,1;2,0,4900000000001,1,1", fncRows())
    End Sub

    <Fact>
    Public Sub MT1251_registers_every_store()
        Assert.True(fncNew().fncTANAKAN_MT1251_SET(fncStores()))
        Assert.Equal("1,0,4901234567890,1,0;2,0,4900000000001,1,0;99999,0,4901234567891,1,0", fncRows())
    End Sub

    <Fact>
    Public Sub Main_To_keeps_store_99999_only_with_gblnAllTenpoOnly()
        Assert.True(fncNew().FncMain_To_TANAKAN_SET_GO(fncStores(), True))
        ' Store 99999 is kept when the flag is True.
        Assert.Equal("1,0,4901234567890,1,0;2,0,4900000000001,1,0;99999,0,4901234567891,1,0", fncRows())

        Assert.True(fncNew().FncMain_To_TANAKAN_SET_GO(fncStores(), False))
        ' The second call replaces the first call's rows under the same key, so store 99999 is
        ' gone rather than left over.
        Assert.Equal("1,0,4901234567890,1,0;2,0,4900000000001,1,0", fncRows())
    End Sub

    <Fact>
    Public Sub SK2512_registers_the_company_s_SYOHN_rows_matching_all_three_conditions()
        subSYOHN()
        ' The three arguments are SQL fragments of an operator and value; 379 is store 2, 380
        ' season 5, 381 company 2 and 382 dated 20251201, which leaves 890 with BUMON 10.
        Assert.True(fncNew().FncTANAKAN_SET_SK2512_Go("= 1", "BETWEEN 2 AND 3", "> 20260101"))
        Assert.Equal("1,10,4901234567890,1,0", fncRows())
    End Sub

    <Fact>
    Public Sub SK5997_registers_each_row_with_TBUMON_0()
        Assert.True(fncNew().fncTANAKAN_SK5997_SET(fncTable("TENPO,JAN", "3,4901234567890", "1,4901234567891")))
        ' The stores come from TENPO and the JANs from JAN; fncRows lists store 1 first.
        Assert.Equal("1,0,4901234567891,1,0;3,0,4901234567890,1,0", fncRows())
    End Sub

    <Fact>
    Public Sub SK5998_registers_each_row_with_TBUMON_TENPOJAN_KOSU()
        Assert.True(fncNew().fncTANAKAN_SK5998_SET(fncTable("GTENPO,TENPOJAN_KOSU,GSYOHN", "2,7,4901234567890", "1,4,4901234567891")))
        ' TBUMON is taken from TENPOJAN_KOSU: 7 for store 2 and 4 for store 1.
        Assert.Equal("1,4,4901234567891,1,0;2,7,4901234567890,1,0", fncRows())
    End Sub

    <Fact>
    Public Sub 集計明細_registers_the_matching_rows_with_BUMON_or_0_by_blnGBUMON()
        subSYOHN()
        ' The fragment uses SYOHN's alias A; 892 (season 5) and 893 (company 2) drop out, while
        ' 894 stays, since no date is tested, and True carries the BUMON values 10, 50 and 20.
        Assert.True(fncNew().fncTANAKAN_集計明細_SET(" WHERE A.KAISYA = 1 AND A.KISETU = 2", True))
        Assert.Equal("1,10,4901234567890,1,0;1,50,4901234567894,1,0;2,20,4901234567891,1,0", fncRows())

        Assert.True(fncNew().fncTANAKAN_集計明細_SET(" WHERE A.KAISYA = 1 AND A.KISETU = 2", False))
        ' The same rows, with TBUMON 0 when the flag is False.
        Assert.Equal("1,0,4901234567890,1,0;1,0,4901234567894,1,0;2,0,4901234567891,1,0", fncRows())
    End Sub

    <Fact>
    Public Sub SUB_SET_reads_the_settings_in_the_path_handed_in_and_registers_the_matching_rows()
        subSYOHN()
        File.WriteAllText(Path.Combine(mstrDir, "clsCommDB.ini"), "Data Source=" & mstrDB)
        ' The settings exist only in mstrDir, so success shows that the path handed in is the one
        ' read.
        File.Delete(Path.Combine(Application.StartupPath, "clsCommDB.ini"))

        Assert.True(fncNew().fncTANAKAN_SUB_SET(mstrDir, " AND TENPO = 1", " AND KISETU = 2", " AND SSDATE > 20260101"))
        Assert.Equal("1,10,4901234567890,1,0", fncRows())
    End Sub

    <Fact>
    Public Sub Count_gives_the_rows_a_job_registered_for_the_key()
        Dim objTANAKAN As mclsTANAKAN_SUB = fncNew()
        objTANAKAN.FncTANAKAN_SET_MT0223_Go(fncStores())

        Assert.True(objTANAKAN.FncTANAKAN_SUB_Count())
        ' Two rows, because store 99999 was skipped.
        Assert.Equal(2, objTANAKAN.mintCount)
    End Sub

    <Fact>
    Public Sub A_job_clears_only_its_own_key_and_an_empty_table_leaves_it_empty()
        ' TANAKAN columns run KAISYA, TENPO, TNMTNO, TTENPO, TBUMON, TJAN, TYOU, TANA; this row is
        ' under key TNMTNO 1 and the next under 2.
        subInsert("TANAKAN", 1, 1, 1, 8, 0, 4909999999991L, 1, 0)
        subInsert("TANAKAN", 1, 1, 2, 8, 0, 4909999999992L, 1, 0)

        Assert.True(fncNew().FncTANAKAN_SET_MT0223_Go(fncTable("TENPO,SYOHN")))
        ' The old row of key 1 is deleted and nothing is added, while key 2 keeps its row.
        Assert.Equal("", fncRows())
        Assert.Equal("8,0,4909999999992,1,0", fncRows(2))
    End Sub

    <Fact>
    Public Sub A_failing_statement_is_rolled_back_reported_as_False_and_logged_with_program_id_and_SQL()
        subInsert("TANAKAN", 1, 1, 1, 8, 0, 4909999999991L, 1, 0)

        ' The unknown column makes the statement fail.
        Assert.False(fncNew().fncTANAKAN_集計明細_SET(" WHERE A.NOSUCH = 1", True))

        ' The earlier row survives, so the delete was undone with the failed insert.
        Assert.Equal("8,0,4909999999991,1,0", fncRows())
        ' The double space before WHERE is there because the fragment handed in starts with a
        ' space.
        Assert.Contains(File.ReadAllLines(mstrLOG), Function(l) l.Contains("ERR clsTANAKAN_SUB ") AndAlso l.Contains("FROM SYOHN A  WHERE A.NOSUCH = 1"))

        ' As a key on TANAKAN would, the database refuses the same row twice.
        subExec("CREATE UNIQUE INDEX TANAKAN_KEY ON TANAKAN (KAISYA, TENPO, TNMTNO, TTENPO, TJAN)")
        subInsert("SYOHN", 1, 1, 10, 4901234567890L, 0, 0, 2, 20260601)
        ' Identical SYOHN rows make the SQL-driven jobs try to write the same TANAKAN row twice.
        subInsert("SYOHN", 1, 1, 10, 4901234567890L, 0, 0, 2, 20260601)
        ' Columns cover every job below (TENPO and SYOHN, TENPO and JAN, GTENPO, TENPOJAN_KOSU and
        ' GSYOHN), and both rows give store 1 and JAN 2.
        Dim dtbTwice As DataTable = fncTable("TENPO,SYOHN,JAN,GTENPO,TENPOJAN_KOSU,GSYOHN", "1,2,2,1,0,2", "1,2,2,1,0,2")

        Assert.False(fncNew().fncTANAKAN_MT1251_SET(dtbTwice))
        Assert.False(fncNew().fncTANAKAN_SK5997_SET(dtbTwice))
        Assert.False(fncNew().fncTANAKAN_SK5998_SET(dtbTwice))
        Assert.False(fncNew().FncTANAKAN_SET_SK2512_Go("= 1", "= 2", "> 0"))
        ' The settings are in the application folder again, and the empty fragments add no
        ' condition, so both copies match.
        Assert.False(fncNew().fncTANAKAN_SUB_SET(Application.StartupPath, " AND TENPO = 1", "", ""))
        ' After all five failures the key still holds only its earlier row.
        Assert.Equal("8,0,4909999999991,1,0", fncRows())
    End Sub

End Class
