Imports System.IO
Imports Xunit

Public Class StartTests
    <Fact>
    Public Sub ARegisterEndsWithZeroAndMakesTheJournalFolder()
        Using run As New ProgramRun()
            Assert.Equal(0, run.Run())
            Assert.True(Directory.Exists(run.Janal))
        End Using
    End Sub

    <Fact>
    Public Sub NoRegisterEndsAtOnceAndMakesNoJournalFolder()
        ' Without a register, only the tax rows are loaded; this test adds its own SYSTM row and
        ' two registers instead.
        Using run As New ProgramRun(withRegister:=False)
            run.Exec("INSERT INTO SYSTM VALUES (1, @p0)", run.Janal)
            run.Exec("INSERT INTO REGMF (KAISYA, TENPO, CD, OPEN_SW, TANMATU) VALUES (1, 1, 2, 1, 'MATE'), (1, 1, 3, 0, 'POS')")
            Assert.Equal(0, run.Run())
            ' The journal folder must stay absent, since neither added register matches the
            ' constructor's register row.
            Assert.False(Directory.Exists(run.Janal))
        End Using
    End Sub
End Class
