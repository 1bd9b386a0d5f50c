' Runs the built program as a process against stand-in event files and a SQLite database made from
' stubs/PrintLog.sqlite.sql, and checks its exit code, output, log files and table; DBAccessClass is
' called directly.
Public Class ProgramTests

    ''' <summary>
    ''' Each instance of this class gets its own temp folder, which holds the event files, the
    ''' SQLite database and Application.log, because Start points EVENTLOG_DIR at it.
    ''' </summary>
    Private ReadOnly Folder As String = IO.Directory.CreateTempSubdirectory().FullName
    Private ReadOnly Output As New Text.StringBuilder
    ''' <summary>
    ''' The program receives this ConnectionString as an argument, so the tests and the program
    ''' share one PrintLog.db file.
    ''' </summary>
    Private ReadOnly DB As New DBAccessClass With {.ConnectionString = "Data Source=" & IO.Path.Combine(Folder, "PrintLog.db")}

    ''' <summary>
    ''' Each argument is added separately, so values with spaces need no quoting.
    ''' </summary>
    Private Function Start(ParamArray Args As String()) As Process
        Dim Info As New ProcessStartInfo("dotnet") With {.RedirectStandardOutput = True}
        Info.ArgumentList.Add(IO.Path.Combine(AppContext.BaseDirectory, "PrintlogToDB.dll"))
        For Each Arg As String In Args
            Info.ArgumentList.Add(Arg)
        Next
        Info.Environment("EVENTLOG_DIR") = Folder
        Dim Program As Process = Process.Start(Info)
        ' The handler runs on another thread, so Output is only touched under its lock; at the end
        ' of the stream e.Data is Nothing and adds an empty line.
        AddHandler Program.OutputDataReceived, Sub(sender, e)
                                                   SyncLock Output
                                                       Output.AppendLine(e.Data)
                                                   End SyncLock
                                               End Sub
        Program.BeginOutputReadLine()
        Return Program
    End Function

    Private Function Run(ParamArray Args As String()) As Integer
        Dim Program As Process = Start(Args)
        ' The timed wait fails the test if the program hangs, and the untimed wait then lets the
        ' asynchronous output reading finish, so OutputText holds every line.
        Assert.True(Program.WaitForExit(30000))
        Program.WaitForExit()
        Return Program.ExitCode
    End Function

    Private Function OutputText() As String
        SyncLock Output
            Return Output.ToString()
        End SyncLock
    End Function

    ''' <summary>
    ''' The minute of TimeCreated is the RecordID, so record 10 is stamped 10:10:00Z. Param2,
    ''' Param3, Param5, Param7 and Param8 carry the document, user, printer, bytes and pages.
    ''' </summary>
    Private Shared Function PrintEvent(EventID As Integer, RecordID As Long, Document As String, User As String, Printer As String, Bytes As String, Pages As String) As String
        Return $"<Event xmlns=""http://schemas.microsoft.com/win/2004/08/events/event""><System><EventID>{EventID}</EventID><EventRecordID>{RecordID}</EventRecordID>" &
               $"<TimeCreated SystemTime=""2026-12-01T10:{RecordID:00}:00Z""/></System><UserData><DocumentPrinted><Param1>{RecordID}</Param1><Param2>{Document}</Param2>" &
               $"<Param3>{User}</Param3><Param4>\\PC</Param4><Param5>{Printer}</Param5><Param6>IP_1</Param6><Param7>{Bytes}</Param7><Param8>{Pages}</Param8></DocumentPrinted></UserData></Event>"
    End Function

    ''' <summary>
    ''' Each call rewrites the whole file, and every new reader loads it again, so the next poll
    ''' sees added events.
    ''' </summary>
    Private Sub WriteLog(Server As String, ParamArray Events As String())
        IO.File.WriteAllText(IO.Path.Combine(Folder, Server & ".xml"), "<?xml version=""1.0""?><Events>" & String.Join(vbLf, Events) & "</Events>")
    End Sub

    Private Function Rows() As List(Of Dictionary(Of String, Object))
        ' Sorting by server and then record keeps row positions stable for the index-based checks
        ' below.
        Return DB.QueryDB("SELECT * FROM PrintLog ORDER BY ServerName, RecordID")
    End Function

    ''' <summary>
    ''' This polls every 200 ms for up to 30 seconds and reports the program's output so far if the
    ''' condition is never met.
    ''' </summary>
    Private Sub WaitFor(Condition As Func(Of Boolean))
        Dim Until As Date = Date.UtcNow.AddSeconds(30)
        Do Until Condition()
            Assert.True(Date.UtcNow < Until, OutputText())
            Threading.Thread.Sleep(200)
        Loop
    End Sub

    <Fact>
    Public Sub NoArgumentsShowsUsageAndExits2()
        Assert.Equal(2, Run())
        Assert.Contains("For DB setup see PrintlogToDB_ReadMe.txt", OutputText())
    End Sub

    ''' <summary>
    ''' An unknown argument or a missing ConnectionString or PrintServer exits with 3. A non-numeric
    ''' Interval exits with 1 through an unhandled exception.
    ''' </summary>
    <Theory>
    <InlineData(3, "ConnectionString:Data Source=x", "PrintServer:a", "Bogus:1")>
    <InlineData(3, "PrintServer:a")>
    <InlineData(3, "ConnectionString:Data Source=x")>
    <InlineData(1, "ConnectionString:Data Source=x", "PrintServer:a", "Interval:ten")>
    Public Sub BadSettingsEndTheProgram(ExitCode As Integer, ParamArray Args As String())
        Assert.Equal(ExitCode, Run(Args))
        If ExitCode = 1 Then Assert.Contains("::ERROR:: Unhandled exception.", OutputText())
    End Sub

    <Fact>
    Public Sub PollingStoresPrintedJobsOnceEach()
        DB.NonQueryDB(IO.File.ReadAllText(IO.Path.Combine(AppContext.BaseDirectory, "PrintLog.sqlite.sql")))
        ' Only event 307 is expected to be stored, so record 11 (805) is skipped. The leading
        ' space and trailing tab of record 10's document must be trimmed, as checked below.
        Dim Srv1 As New List(Of String) From {PrintEvent(307, 10, " Report.docx" & vbTab, "alice", "Laser1", "2048", "3"),
            PrintEvent(805, 11, "x", "x", "x", "1", "1"), PrintEvent(307, 12, "Notes.txt", "bob", "Laser2", "100", "1")}
        WriteLog("srv1", Srv1.ToArray())
        WriteLog("srv2", PrintEvent(842, 5, "x", "x", "x", "1", "1"), PrintEvent(307, 6, "Plan.pdf", "carol", "Laser3", "7", "2"))
        ' srv3 has no file, so reading it throws, yet srv2, which comes after it, must still be
        ' stored.
        Dim Args As String() = {"ConnectionString:" & DB.ConnectionString, "PrintServer:srv1", "PrintServer:srv3", "PrintServer:srv2", "Interval:5"}

        Dim Program As Process = Start(Args)
        Try
            ' The three rows expected are srv1 records 10 and 12 and srv2 record 6.
            WaitFor(Function() Rows().Count = 3)
            Dim Row As Dictionary(Of String, Object) = Rows()(0)
            Assert.Equal("srv1|Report.docx|alice|Laser1|3|2048|10",
                         String.Join("|", Row("ServerName"), Row("JobName"), Row("UserName"), Row("PrinterName"), Row("PageCount"), Row("ByteCount"), Row("RecordID")))
            Assert.Equal(New Date(2026, 12, 1, 10, 10, 0, DateTimeKind.Utc).ToLocalTime(), CDate(Row("TimeStamp")))
            Assert.Equal({"srv1", "srv2"}, Rows().Skip(1).Select(Function(R) R("ServerName").ToString))
            WaitFor(Function() OutputText().Contains("::ERROR:: Work. srv3"))

            ' Only the new record 13 should be added, which gives 10, 12 and 13 for srv1 and then
            ' 6 for srv2.
            Srv1.Add(PrintEvent(307, 13, "New.pdf", "dave", "Laser1", "5", "1"))
            WriteLog("srv1", Srv1.ToArray())
            WaitFor(Function() Rows().Count = 4)
            Assert.Equal({10L, 12L, 13L, 6L}, Rows().Select(Function(R) CLng(R("RecordID"))))
        Finally
            ' Killing in Finally stops the process tree even when an assertion has failed.
            Program.Kill(True)
        End Try

        ' A restart has no bookmark and reads every event again: the rows are updated, none added.
        WriteLog("srv2", PrintEvent(307, 6, "Plan-v2.pdf", "carol", "Laser3", "7", "2"))
        ' The session accepts the credentials but does not use them; this run checks that the
        ' arguments are accepted.
        Program = Start(Args.Concat({"UserName:reader", "UserDomain:CORP", "UserPassword:secret"}).ToArray())
        Try
            ' After sorting, index 3 is srv2's record 6, whose job name the new file changed.
            WaitFor(Function() Rows()(3)("JobName").ToString = "Plan-v2.pdf")
            Assert.Equal(4, Rows().Count)
        Finally
            Program.Kill(True)
        End Try
    End Sub

    <Fact>
    Public Sub LogFolderGetsEveryEntry()
        Dim LogFolder As String = IO.Path.Combine(Folder, "logs")
        IO.Directory.CreateDirectory(LogFolder)
        ' The bad argument ends the program with 3. The entry goes to the one dated file in
        ' LogFolder, and the exit entry goes to Application.log in Folder.
        Assert.Equal(3, Run("LogFolder:" & LogFolder, "Bogus:1"))
        Dim LogFile As String = IO.Directory.GetFiles(LogFolder).Single()
        Assert.Contains("::ERROR:: Unknown argument. Bogus:1", IO.File.ReadAllText(LogFile))
        Assert.Contains("ExitCode: ErrorLoadingSettings", IO.File.ReadAllText(IO.Path.Combine(Folder, "Application.log")))

        ' A folder beneath a file cannot be written, so Log turns file output off and exits with
        ' 4; the exit entry then appears only on the console.
        Assert.Equal(4, Run("LogFolder:" & IO.Path.Combine(LogFile, "sub"), "Bogus:1"))
        Assert.Contains("ExitCode: ErrorWritingLogFile", OutputText())
    End Sub

    <Fact>
    Public Sub DBAccessClassQueriesAndCounts()
        ' The kept connection is opened with the first call's connection string and keeps a temp
        ' table until CloseCON.
        Dim Kept As New DBAccessClass(True)
        ' Later commands use this @Name parameter without adding it again.
        Kept.ParameterAdd("Name", "a")
        ' The connection string is given only on the first call, and the temp table lives only on
        ' that kept connection.
        Kept.NonQueryDB("CREATE TEMP TABLE T (Name TEXT, Note TEXT)", DB.ConnectionString)
        Assert.Equal(1, Kept.NonQueryDB("INSERT INTO T (Name) VALUES (@Name)"))
        Assert.Equal(2, Kept.NonQueryDB("INSERT INTO T (Name) VALUES ('b'), ('c')"))
        Assert.Equal(3, Kept.NonQueryDB("UPDATE T SET Note = 'n'"))
        Kept.NonQueryDB("UPDATE T SET Note = NULL WHERE Name = @Name")
        Dim Rows As List(Of Dictionary(Of String, Object)) = Kept.QueryDB("SELECT Name, Note FROM T ORDER BY Name")
        Assert.Equal({"Name"}, Rows(0).Keys)
        Assert.Equal({"Name", "Note"}, Rows(1).Keys)
        Assert.Equal(DBNull.Value, Kept.QueryDB("SELECT Note FROM T WHERE Name = @Name", "", Nothing, True)(0)("Note"))
        Assert.Equal(1, Kept.NonQueryDB("DELETE FROM T WHERE Name = @Name"))
        Kept.CloseCON()
        ' After CloseCON the temp table is gone, so the query is expected to throw.
        Assert.ThrowsAny(Of Exception)(Function() Kept.QueryDB("SELECT Name FROM T"))
    End Sub

End Class
