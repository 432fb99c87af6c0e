Imports System.IO
Imports System.Text
Imports MySqlConnector

''' <summary>
''' One run of the built program: a copy of its output folder with its own INI files, register
''' folders, log and journal folders, and its own database loaded with the shipped schema.
''' </summary>
Public Class ProgramRun
    Implements IDisposable

    ''' <summary>
    ''' Server-level connection string with no database selected; the constructor and Dispose use it
    ''' as is to create and drop the run's database, and Query appends ";Database=" to reach that
    ''' database.
    ''' </summary>
    Public Const Server As String = "Server=localhost;User ID=h0131mt;Password=h0131mt"
    ''' <summary>
    ''' Every INI file is written and read in this encoding, matching the encoding named in the XML
    ''' declaration that WriteIni writes.
    ''' </summary>
    Public Shared ReadOnly SJIS As Encoding = Encoding.GetEncoding("Shift_JIS")
    ''' <summary>
    ''' A fresh GUID per instance gives each run its own temporary tree, so runs never share INI,
    ''' FTP, LOG or JANAL folders.
    ''' </summary>
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "h0131mt-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Bin As String = Path.Combine(Root, "bin")
    Public ReadOnly Janal As String = Path.Combine(Root, "JANAL")
    Public ReadOnly Today As String = Date.Now.ToString("yyyyMMdd")
    ''' <summary>
    ''' The name is joined unquoted into CREATE and DROP; the 12 hex characters of a GUID keep it a
    ''' plain identifier.
    ''' </summary>
    Private ReadOnly database As String = "h0131mt_" & Guid.NewGuid().ToString("N").Substring(0, 12)

    ''' <summary>The program's folder, a register of company 1 store 1 (with its SYSTM row) when asked for, and the tax masters.</summary>
    Public Sub New(Optional withRegister As Boolean = True)
        ' The program's output folder is found by swapping the test project's path segment for the
        ' source one, so the base directory must contain that segment written with forward
        ' slashes.
        Dim programDir = AppDomain.CurrentDomain.BaseDirectory.Replace("/tests/H0131MT.Tests/", "/src/")
        For Each file In Directory.GetFiles(programDir, "*", SearchOption.AllDirectories)
            ' The path relative to the program folder is kept so subfolders such as INI reappear
            ' under Bin; the leading slash is trimmed so Path.Combine does not treat it as rooted.
            Dim target = Path.Combine(Bin, file.Substring(programDir.Length).TrimStart("/"c))
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            IO.File.Copy(file, target)
        Next
        Directory.CreateDirectory(Path.Combine(Root, "LOG"))
        ' Company 1, terminal 7, a log path inside this run's LOG folder, and a connection string
        ' pointing at this run's database.
        WriteIni("初期設定.xml", "XmlIniData", "<Xml会社>1</Xml会社><Xml端末>7</Xml端末><XmlLOG_PATH>" & Root & "/LOG</XmlLOG_PATH>" &
                 "<Xmlオラクル>" & Server & ";Database=" & database & "</Xmlオラクル>")
        WriteIni("H0103MT_集配信.xml", "XmlData", "<XmlFtpRoot>" & Root & "/FTP</XmlFtpRoot><XmlKaisya>0</XmlKaisya>")
        ' Starts the import's own INI with an empty last-delete date; Settings later reads the
        ' file back to see what the program wrote.
        LastDelDate("")
        Using connection As New MySqlConnection(Server)
            connection.Open()
            Call New MySqlCommand("CREATE DATABASE " & database, connection).ExecuteNonQuery()
        End Using
        ' The shipped schema file is sent as one command, so it must run after the database is
        ' created.
        Exec(IO.File.ReadAllText(Path.Combine(Bin, "H0131MT.sql")))
        If withRegister Then
            Exec("INSERT INTO REGMF (KAISYA, TENPO, CD, OPEN_SW, TANMATU) VALUES (1, 1, 1, 0, 'MATE')")
            Exec("INSERT INTO SYSTM VALUES (1, @p0)", Janal)
        End If
        ' tax code 1: 10 %, 2: 8 %; department 10 takes tax code 1 for its cost
        Exec("INSERT INTO TAXMF VALUES (1, 1, 0, 8, 10, 20191001), (1, 2, 0, 8, 8, 20191001)")
        Exec("INSERT INTO BUMON VALUES (1, 10, 1)")
    End Sub

    ''' <summary>
    ''' Overwrites the named file under Bin/INI with the body wrapped in an XML declaration and the
    ''' given root element.
    ''' </summary>
    Private Sub WriteIni(name As String, root As String, body As String)
        IO.File.WriteAllText(Path.Combine(Bin, "INI", name), "<?xml version=""1.0"" encoding=""Shift_JIS""?><" & root & ">" & body & "</" & root & ">", SJIS)
    End Sub

    Public Sub LastDelDate(value As String)
        WriteIni("H0131MT_レストラン商品ジャーナル取込.xml", "H0131MT_Xml", "<XmlLastDelDate>" & value & "</XmlLastDelDate>")
    End Sub

    Public Function Settings() As String
        Return IO.File.ReadAllText(Path.Combine(Bin, "INI", "H0131MT_レストラン商品ジャーナル取込.xml"), SJIS)
    End Function

    ''' <summary>The folder of register r of store t, company k, under the FTP root.</summary>
    Public Function RegisterDir(Optional k As Integer = 1, Optional t As Integer = 1, Optional r As Integer = 1) As String
        ' With the defaults k=1, t=1, r=1 this gives FTP/KAISYA1/TEN00001/REG001 under Root; the
        ' folder is created so a file can be written into it at once.
        Dim dir = Path.Combine(Root, "FTP", "KAISYA" & k, "TEN" & t.ToString("00000"), "REG" & r.ToString("000"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    Public Sub WriteFile(name As String, ParamArray lines() As String)
        ' Always writes into register 1 of store 1, company 1, joining lines with LF and ending
        ' the file with one more LF.
        IO.File.WriteAllText(Path.Combine(RegisterDir(), name), String.Join(vbLf, lines) & vbLf)
    End Sub

    ''' <summary>A line of RestSyohin.txt: 21 tab-separated fields.</summary>
    Public Shared Function Syohin(code As String, Optional name As String = "ラーメン", Optional deleted As String = "0",
                                  Optional costIn As String = "110", Optional priceIn As String = "324", Optional priceEx As String = "0",
                                  Optional rate1 As String = "8", Optional supplier As String = "5") As String
        ' Field order is fixed by position; the department is always 10, which the constructor
        ' maps to tax code 1.
        Return String.Join(vbTab, {"1", deleted, code, "0", "10", "0", "0", supplier, "0", "0", costIn, priceEx, priceIn, "20261201",
                                   name, "ﾗｰﾒﾝ", "0", rate1, "0", "0", "0"})
    End Function

    ''' <summary>Runs the program as its own process, as the start command does; returns its exit code.</summary>
    Public Function Run() As Integer
        Dim info As New ProcessStartInfo("mono", "H0131MT.exe") With {.WorkingDirectory = Bin, .UseShellExecute = False}
        ' Makes Mono ignore case in file paths.
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        info.EnvironmentVariables("LANG") = "C.UTF-8"
        Using process = Diagnostics.Process.Start(info)
            ' Waits at most 120000 ms, two minutes; a program still running then is killed and the
            ' test fails with a timeout.
            If Not process.WaitForExit(120000) Then
                process.Kill()
                Throw New TimeoutException("H0131MT did not end")
            End If
            Return process.ExitCode
        End Using
    End Function

    Public Sub Exec(sql As String, ParamArray values() As Object)
        Query(sql, values)
    End Sub

    Public Function Query(sql As String, ParamArray values() As Object) As DataTable
        Using connection As New MySqlConnection(Server & ";Database=" & database)
            connection.Open()
            Dim command As New MySqlCommand(sql, connection)
            ' Values bind by position: the first is @p0, the second @p1.
            For i = 0 To values.Length - 1
                command.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Dim table As New DataTable
            ' A statement that returns no rows leaves the table empty, which is why Exec can share
            ' this path.
            table.Load(command.ExecuteReader())
            Return table
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Using connection As New MySqlConnection(Server)
            connection.Open()
            Call New MySqlCommand("DROP DATABASE " & database, connection).ExecuteNonQuery()
        End Using
        ' Cleanup errors from files or folders are swallowed so that deleting the folder cannot
        ' fail a test that has already passed.
        Try
            Directory.Delete(Root, True)
        Catch ex As IOException
        Catch ex As UnauthorizedAccessException
        End Try
    End Sub
End Class
