Imports System.IO
Imports Xunit

Public Class JournalTests
    ''' <summary>A journal line of 71 characters: day, 取引先, 部門, 伝票No, レジ, 2 more and the rest.</summary>
    Private Shared Function Journal(day As String, slip As Integer) As String
        ' Field widths 8, 5, 3, 8, 3, 2 and 42 add up to 71; slip 1 gives 00000001 and a tail of
        ' ITEM 1 plus 36 dots.
        Return day & "00042" & "010" & slip.ToString("00000000") & "001" & "00" & ("ITEM " & slip).PadRight(42, "."c)
    End Function

    Private Shared Function Jnl(run As ProgramRun, month As String) As String()
        ' Monthly files are named by yyyyMM followed by -K1T00001R001.JNL in the folder run.Janal.
        Return File.ReadAllLines(Path.Combine(run.Janal, month & "-K1T00001R001.JNL"))
    End Function

    <Fact>
    Public Sub JournalsLandOnceEachInMonthlyFiles()
        Using run As New ProgramRun()
            Dim december = Enumerable.Range(1, 5).Select(Function(i) Journal("20261201", i)).ToArray()
            run.WriteFile("0001-JOURNAL.TXT", {Journal("20261130", 1), Journal("20261130", 2)}.Concat(december).ToArray())
            Assert.Equal(0, run.Run())

            ' The first November line comes back split into its seven fields, joined by tabs.
            Assert.Equal({"20261130", "00042", "010", "00000001", "001", "00", "ITEM 1" & New String("."c, 36)}, Jnl(run, "202611")(0).Split(vbTab))
            Assert.Equal(2, Jnl(run, "202611").Length)
            Assert.Equal(5, Jnl(run, "202612").Length)
            ' The December file is expected to be read-only after the run.
            Assert.True(File.GetAttributes(Path.Combine(run.Janal, "202612-K1T00001R001.JNL")).HasFlag(FileAttributes.ReadOnly))
            ' A journal that was appended leaves nothing behind in the register folder.
            Assert.Empty(Directory.GetFiles(run.RegisterDir()))

            ' a second journal repeats four of December's lines (same day, slip and register) and adds one
            run.WriteFile("0002-JOURNAL.TXT", december.Skip(1).Concat({Journal("20261201", 9)}).ToArray())
            Assert.Equal(0, run.Run())
            Dim lines = Jnl(run, "202612")
            ' Five December lines plus only the new slip 9: the four repeated lines are not
            ' appended again.
            Assert.Equal(6, lines.Length)
            ' The new line comes last, and its fourth field is its slip number.
            Assert.Equal("00000009", lines(5).Split(vbTab)(3))
            Assert.Empty(Directory.GetFiles(run.RegisterDir()))
        End Using
    End Sub

    <Fact>
    Public Sub AJournalThatCannotBeAppendedKeepsItsSource()
        Using run As New ProgramRun()
            ' a line too short to cut, and lines for a monthly file whose index cannot be made
            run.WriteFile("0003-JOURNAL.TXT", "20261201000420100")
            Directory.CreateDirectory(run.Janal)
            File.WriteAllText(Path.Combine(run.Janal, "202611-K1T00001R001.JNL"), "bad line" & vbCrLf)
            run.WriteFile("0004-JOURNAL.TXT", Journal("20261130", 1))
            Assert.Equal(0, run.Run())
            ' 0003 holds 17 characters, short of the 71 a line needs. Each source that could not
            ' be appended is kept, renamed with REN- after its number.
            Assert.True(File.Exists(Path.Combine(run.RegisterDir(), "0003-REN-JOURNAL.TXT")))
            Assert.True(File.Exists(Path.Combine(run.RegisterDir(), "0004-REN-JOURNAL.TXT")))
            ' The existing monthly file is left exactly as it was.
            Assert.Equal({"bad line"}, Jnl(run, "202611"))
        End Using
    End Sub

    <Fact>
    Public Sub OldBackupsAreDeletedOnceADay()
        Using run As New ProgramRun()
            Dim backup = Path.Combine(run.RegisterDir(), "BackUP")
            Directory.CreateDirectory(backup)
            ' Both names carry a date prefix; only the old one is given a write time 400 days
            ' back.
            Dim old = Path.Combine(backup, "251101REN-RestSyohin.txt"), recent = Path.Combine(backup, "261201REN-RestSyohin.txt")
            For Each name In {old, recent}
                File.WriteAllText(name, "x")
            Next
            File.SetLastWriteTime(old, Date.Now.AddDays(-400))
            Assert.Equal(0, run.Run())
            Assert.False(File.Exists(old))
            Assert.True(File.Exists(recent))
            ' The date of this deletion pass is saved in the settings.
            Assert.Contains("<XmlLastDelDate>" & run.Today & "</XmlLastDelDate>", run.Settings())

            ' today is saved now: a later run leaves an old backup alone
            File.WriteAllText(old, "x")
            File.SetLastWriteTime(old, Date.Now.AddDays(-400))
            ' On the same day, a fresh old backup survives, because the pass has already run.
            Assert.Equal(0, run.Run())
            Assert.True(File.Exists(old))
        End Using
    End Sub
End Class
