Imports System.IO
Imports Xunit

Public Class ProductTests
    ''' <summary>
    ''' Asserts that the query returns exactly one row and gives that row back.
    ''' </summary>
    Private Shared Function Row(run As ProgramRun, sql As String, ParamArray values() As Object) As DataRow
        Dim table = run.Query(sql, values)
        Assert.Equal(1, table.Rows.Count)
        Return table.Rows(0)
    End Function

    <Fact>
    Public Sub TheFileLandsInTheProductMaster()
        Using run As New ProgramRun()
            ' An existing product 1002 with SETDATE 20200101, to show that the update keeps that
            ' date but replaces the name, department and price.
            run.Exec("INSERT INTO SYOHN (KAISYA, TENPO, CD, SCD, NM, BUMON, UKINS, SETDATE) VALUES (1, 1, 1002, 0, 'OLD', 3, 999, 20200101)")
            ' The first line adds no product. Of the two product lines, 1001 has an empty 税抜売価 and
            ' 1002 gives every price.
            Dim lines = {"区分" & vbTab & "削除", ProgramRun.Syohin("1001", priceEx:=""), ProgramRun.Syohin("1002", "カレー", costIn:="220", priceIn:="540", priceEx:="480")}
            run.WriteFile("RestSyohin.txt", lines)
            Assert.Equal(0, run.Run())

            Dim added = Row(run, "SELECT * FROM SYOHN WHERE CD = 1001")
            ' A new product gets SETDATE 20261201 and DELDATE 0, with TNMTNO 7 and PGMID H0131MT.
            Assert.Equal({1, 1, "ラーメン", 10, 2, 1, 20261201, 0, 7, "H0131MT"},
                         {added("KAISYA"), added("TENPO"), added("NM"), added("BUMON"), added("TAXNO"), added("TAXNO_D"), added("SETDATE"), added("DELDATE"), added("TNMTNO"), added("PGMID")})
            ' 324 with 8 % in it is 300 without (the empty 税抜売価 is worked out); the cost 110 with the department's 10 % is 100
            Assert.Equal({324D, 300D, 110D, 100D}, {added("UKINS"), added("UKIN"), added("DKINS"), added("DKIN")})

            Dim changed = Row(run, "SELECT * FROM SYOHN WHERE CD = 1002")
            ' The update keeps SETDATE 20200101, sets HENDATE to today, and derives DKIN 200 from
            ' the cost 220 at 10 %.
            Assert.Equal({"カレー", 10, 540D, 480D, 220D, 200D, 20200101, CInt(run.Today)},
                         {changed("NM"), changed("BUMON"), changed("UKINS"), changed("UKIN"), changed("DKINS"), changed("DKIN"), changed("SETDATE"), changed("HENDATE")})

            Dim history = run.Query("SELECT CD, MODE, TNMTNO, PGMID, PRDATE FROM SYOHNPR ORDER BY CD")
            ' One history row per written product, in CD order.
            Assert.Equal({1001L, 1002L}, history.Rows.Cast(Of DataRow).Select(Function(r) r("CD")))
            ' Each history row carries MODE 0, TNMTNO 7, PGMID H0131MT and today's PRDATE.
            Assert.All(history.Rows.Cast(Of DataRow), Sub(r) Assert.Equal({0, 7, "H0131MT", CInt(run.Today)}, {r("MODE"), r("TNMTNO"), r("PGMID"), r("PRDATE")}))

            Dim purchase = Row(run, "SELECT * FROM LASTSIIRE WHERE JAN = 1002")
            ' The last purchase of 1002 is for store 1 and supplier 5, dated 20261201, with the
            ' same four prices as the product row.
            Assert.Equal({1, 5, 20261201, 200D, 220D, 480D, 540D}, {purchase("TENPO"), purchase("SIIRE"), purchase("LDATE"), purchase("DKIN"), purchase("DKINS"), purchase("UKIN"), purchase("UKINS")})
            ' The new product 1001 gets its purchase row too.
            Assert.Single(run.Query("SELECT * FROM LASTSIIRE WHERE JAN = 1001").Rows)

            ' The source is backed up, line for line, as yyMMdd plus REN- plus its name, and
            ' removed from the register folder.
            Dim backup = Path.Combine(run.RegisterDir(), "BackUP", Date.Now.ToString("yyMMdd") & "REN-RestSyohin.txt")
            Assert.Equal(lines, File.ReadAllLines(backup, ProgramRun.SJIS))
            Assert.Empty(Directory.GetFiles(run.RegisterDir()))
        End Using
    End Sub

    <Fact>
    Public Sub BadLinesGoToTheErrorFileWithTheirItems()
        Using run As New ProgramRun()
            ' Five lines: an empty name, a good line, a rate of 7 for tax code 1, a delete flag of
            ' 2 and a 101-character name.
            run.WriteFile("RestSyohin.txt", ProgramRun.Syohin("2001", name:=""), ProgramRun.Syohin("2002"),
                          ProgramRun.Syohin("2003", rate1:="7"), ProgramRun.Syohin("2004", deleted:="2"),
                          ProgramRun.Syohin("2005", name:=New String("ラ"c, 101)))
            Assert.Equal(0, run.Run())

            ' Only the good line reaches SYOHN.
            Assert.Equal({2002L}, run.Query("SELECT CD FROM SYOHN").Rows.Cast(Of DataRow).Select(Function(r) r("CD")))
            Dim errors = File.ReadAllLines(Path.Combine(run.RegisterDir(), "BackUP", "E_" & Date.Now.ToString("yyMMdd") & "REN-RestSyohin.txt"), ProgramRun.SJIS)
            ' Four error lines in input order, each holding the original line followed by the name
            ' of the failing item.
            Assert.Equal(4, errors.Length)
            Assert.StartsWith(ProgramRun.Syohin("2001", name:=""), errors(0))
            Assert.EndsWith("エラー項目：商品名", errors(0))
            Assert.EndsWith("エラー項目：税コード1の税率不正", errors(1))
            Assert.EndsWith("エラー項目：削除フラグ", errors(2))
            ' a name longer than the column: the database refuses the line
            Assert.StartsWith(ProgramRun.Syohin("2005", name:=New String("ラ"c, 101)), errors(3))
        End Using
    End Sub

    <Fact>
    Public Sub ALineThatStopsTheFileKeepsItAndLogsTheFailure()
        Using run As New ProgramRun()
            ' The empty supplier on 2102 stops the file; the test checks only that the source
            ' stays and that a failure is logged.
            run.WriteFile("RestSyohin.txt", ProgramRun.Syohin("2101"), ProgramRun.Syohin("2102", supplier:=""), ProgramRun.Syohin("2103"))
            Assert.Equal(0, run.Run())
            Assert.True(File.Exists(Path.Combine(run.RegisterDir(), "REN-RestSyohin.txt")))
            ' The log is named by today's date and the program name, under the LOG folder.
            Assert.Contains("▲Update Syohn Failure", File.ReadAllText(Path.Combine(run.Root, "LOG", run.Today & "_H0131MT.LOG")))
        End Using
    End Sub

    <Fact>
    Public Sub OneMasterForAllStoresWritesStoreZero()
        Using run As New ProgramRun()
            ' With SNAME MAIN 999 SUB 40 set to 1, both the product and its purchase row are
            ' written for store 0.
            run.Exec("INSERT INTO SNAME VALUES (1, 999, 40, 1)")
            run.WriteFile("RestSyohin.txt", ProgramRun.Syohin("3001"))
            Assert.Equal(0, run.Run())
            Assert.Equal(0, Row(run, "SELECT TENPO FROM SYOHN")("TENPO"))
            Assert.Equal(0, Row(run, "SELECT TENPO FROM LASTSIIRE")("TENPO"))
        End Using
    End Sub

    <Fact>
    Public Sub EveryStoreOfTheCompanyGetsTheProduct()
        Using run As New ProgramRun()
            ' With SNAME MAIN 999 SUB 27 set to 1, the product goes to each store of company 1.
            run.Exec("INSERT INTO SNAME VALUES (1, 999, 27, 1)")
            ' Store 3 belongs to company 2 and must get nothing.
            run.Exec("INSERT INTO TENPO VALUES (1, 1, 'A'), (1, 2, 'B'), (1, 5, 'C'), (2, 3, 'D')")
            run.WriteFile("RestSyohin.txt", ProgramRun.Syohin("3002"))
            Assert.Equal(0, run.Run())
            Assert.Equal({1, 2, 5}, run.Query("SELECT TENPO FROM SYOHN ORDER BY TENPO").Rows.Cast(Of DataRow).Select(Function(r) r("TENPO")))
            Assert.Equal(3, run.Query("SELECT * FROM LASTSIIRE").Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub TheRestaurantsDepartmentIsConverted()
        Using run As New ProgramRun()
            ' Under MAIN 75, SUB 20 holds VALUE1 10 and SUB 30 holds VALUE1 11; both products end
            ' up in department 20.
            run.Exec("INSERT INTO SNAME VALUES (1, 75, 20, 10), (1, 75, 30, 11)")
            run.WriteFile("RestSyohin.txt", ProgramRun.Syohin("3003"), ProgramRun.Syohin("3004"))
            Assert.Equal(0, run.Run())
            Assert.Equal({20, 20}, run.Query("SELECT BUMON FROM SYOHN").Rows.Cast(Of DataRow).Select(Function(r) r("BUMON")))
        End Using
    End Sub

    ' 120 with 8 % holds 8.89 of tax; the cost 100 with 10 % holds 9.0909
    <Theory>
    <InlineData(0, 112, 90.91)>
    <InlineData(1, 111, 90.91)>
    <InlineData(2, 111, 90.9)>
    Public Sub TheTaxIsRoundedAsSNAME33Says(mode As Integer, priceEx As Integer, costEx As Decimal)
        Using run As New ProgramRun()
            ' The InlineData mode goes into SNAME MAIN 999 SUB 33.
            run.Exec("INSERT INTO SNAME VALUES (1, 999, 33, @p0)", mode)
            run.WriteFile("RestSyohin.txt", ProgramRun.Syohin("3005", costIn:="100", priceIn:="120"))
            Assert.Equal(0, run.Run())
            Dim product = Row(run, "SELECT UKIN, DKIN FROM SYOHN")
            ' Traced from the expected values: mode 0 takes tax of 8 and 9.09 (cut down), mode 1
            ' takes 9 and 9.09 (nearest), and mode 2 takes 9 and 9.10 (raised).
            Assert.Equal({CDec(priceEx), costEx}, {product("UKIN"), product("DKIN")})
        End Using
    End Sub

    <Fact>
    Public Sub ADeletedLineSetsDELDATEAndWritesNoPurchase()
        Using run As New ProgramRun()
            run.WriteFile("RestSyohin.txt", ProgramRun.Syohin("3006", deleted:="1"))
            Assert.Equal(0, run.Run())
            ' A delete flag of 1 writes DELDATE as today and writes no purchase row.
            Assert.Equal(CInt(run.Today), Row(run, "SELECT DELDATE FROM SYOHN")("DELDATE"))
            Assert.Empty(run.Query("SELECT * FROM LASTSIIRE").Rows)
        End Using
    End Sub
End Class
