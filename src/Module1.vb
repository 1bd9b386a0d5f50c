' Reads its settings from the command line, then polls each configured print server forever at a
' fixed interval, reading event-ID 307 records from the PrintService Operational log and storing
' each print job in the PrintLog table. Main parses the arguments into module-level fields, and
' Work reads those fields to open an event-log session for each server on every poll. Each
' PrintServerClass keeps the bookmark of the last event it read, so later polls resume after that
' event instead of rereading the log. Work turns each event into a JobInfoClass and passes it to
' LoadJobToDB, which updates the row keyed by server name and record ID or inserts one when none
' exists.
Imports System.Diagnostics.Eventing.Reader
Imports System.Security

Module Module1

    ''' <summary>
    ''' This is required: Main exits with ErrorLoadingSettings when no ConnectionString: argument
    ''' gives it a value.
    ''' </summary>
    Private ConnectionString As String = ""

    ''' <summary>
    ''' Work uses these three credentials for its sessions only when UserName is non-empty;
    ''' otherwise the sessions run as the process's own identity.
    ''' </summary>
    Private UserName As String = ""
    Private UserDomain As String = ""
    Private ReadOnly UserPassword As New SecureString

    ''' <summary>
    ''' This list is filled once from the PrintServer arguments, and Main exits if it stays empty.
    ''' Each entry keeps its bookmark only for the life of the process, so after a restart each log
    ''' is read from its start again.
    ''' </summary>
    Private ReadOnly PrintServers As New List(Of PrintServerClass)

    ''' <summary>
    ''' The number of seconds between polls; Main raises any value below 5 to 5.
    ''' </summary>
    Private Interval_s As Integer = 60

    ''' <summary>
    ''' Main passes these values to Environment.Exit as the process exit code.
    ''' </summary>
    Public Enum ExitEnum
        OK = 0
        ErrorUnhandledException = 1
        ErrorNoSettings = 2
        ErrorLoadingSettings = 3
        ErrorWritingLogFile = 4
    End Enum

    Private Class PrintServerClass
        Public Name As String = String.Empty
        ''' <summary>
        ''' Stays Nothing until the first event is read; after that Work sets it after every record
        ''' so that the next poll seeks past it.
        ''' </summary>
        Public Bookmark As EventBookmark = Nothing
        Public Sub New(Name As String)
            Me.Name = Name
        End Sub
    End Class

    Private Class JobInfoClass
        Public TimeStamp As Date
        Public JobName As String = String.Empty
        Public PrintServer As String = String.Empty
        Public PrinterName As String = String.Empty
        Public UserName As String = String.Empty
        Public PageCount As Long = 0
        Public ByteCount As Long = 0
        ''' <summary>
        ''' Together with PrintServer, this is the key LoadJobToDB uses to find an existing row.
        ''' </summary>
        Public RecordID As Long = 0
        Public Sub New()
        End Sub
    End Class

    Public Sub Main()
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf Oups

        ' With no arguments, only the usage text is shown. Element 0 of GetCommandLineArgs is the
        ' program path, so it is removed before parsing.
        If Environment.GetCommandLineArgs().Length >= 2 Then
            Dim SA As New List(Of String)
            SA.AddRange(Environment.GetCommandLineArgs)
            SA.RemoveAt(0)

            For Each Arg As String In SA
                ' Prefixes match without regard to case, and the text after the colon is the
                ' value; the first argument that matches no prefix ends the program.
                If Arg.StartsWith("ConnectionString:", StringComparison.CurrentCultureIgnoreCase) Then
                    ConnectionString = Arg.Substring("ConnectionString:".Length).Trim()

                ElseIf Arg.StartsWith("UserName:", StringComparison.CurrentCultureIgnoreCase) Then
                    UserName = Arg.Substring("UserName:".Length).Trim()

                ElseIf Arg.StartsWith("UserDomain:", StringComparison.CurrentCultureIgnoreCase) Then
                    UserDomain = Arg.Substring("UserDomain:".Length).Trim()

                ElseIf Arg.StartsWith("UserPassword:", StringComparison.CurrentCultureIgnoreCase) Then
                    ' The value is copied into the SecureString one char at a time, because a
                    ' SecureString only accepts appended characters.
                    Dim PasswordText As String = Arg.Substring("UserPassword:".Length).Trim()
                    For n As Integer = 0 To PasswordText.Length - 1
                        UserPassword.AppendChar(PasswordText(n))
                    Next

                ElseIf Arg.StartsWith("PrintServer", StringComparison.CurrentCultureIgnoreCase) Then
                    PrintServers.Add(New PrintServerClass(Arg.Substring("PrintServer:".Length).Trim()))

                ElseIf Arg.StartsWith("Interval:", StringComparison.CurrentCultureIgnoreCase) Then
                    ' Integer.Parse throws on non-numeric text, and that exception reaches the
                    ' unhandled-exception handler Oups registered above.
                    Interval_s = Integer.Parse(Arg.Substring("Interval:".Length))

                ElseIf Arg.StartsWith("LogFolder:", StringComparison.CurrentCultureIgnoreCase) Then
                    hLogging.Setup(True, True, True, Arg.Substring("LogFolder:".Length), "PrintlogToDB")

                Else
                    hLogging.Log("::ERROR:: Unknown argument.", Arg, "", "", "", "")
                    ExitApplication(ExitEnum.ErrorLoadingSettings)

                End If
            Next

            ' Are the settings used at all present?
            If ConnectionString.Length = 0 Then
                ExitApplication(ExitEnum.ErrorLoadingSettings)
            End If
            If PrintServers.Count = 0 Then
                ExitApplication(ExitEnum.ErrorLoadingSettings)
            End If

            hLogging.Log("PrintlogToDB (c) 2017 Renmetix Sybetro.", "::Started::", "Build: Release build: 2026-12-11", "", "", "")

            ' The clamp also catches zero and negative values; for example, Interval:0 becomes 5.
            If Interval_s < 5 Then
                Interval_s = 5
            End If

            ' Starting Interval_s + 1 seconds in the past makes the first check true, so the first
            ' poll runs at once; for example, with 60, dT + 60 s is one second before now.
            Dim dT As Date = Date.UtcNow.AddSeconds(-Interval_s - 1)
            ' Runs one time too many at boot due to delay, is handeled by check for rights.

            Do
                ' A poll runs only when a full interval has passed since the previous poll began,
                ' and the servers are polled one after another. The 2-second sleep means the
                ' timing is only as fine as that sleep.
                If (dT + TimeSpan.FromSeconds(Interval_s)) < Date.UtcNow Then
                    dT = Date.UtcNow

                    For Each PrintServer As PrintServerClass In PrintServers
                        Work(PrintServer)
                    Next

                End If

                Threading.Thread.Sleep(2000)

            Loop

        Else
            Console.WriteLine("PrintlogToDB (c) 2017 Renmetix Sybetro. Build: Release build: 2026-12-11" & vbCrLf &
                              "Use: Run from SchTask at boot, delay 2 minutes." & vbCrLf &
                              "ConnectionString:Data Source=localhost\SQLEXPRESS; Initial Catalog=PrintLog; Integrated Security=True;" & vbCrLf &
                              "UserName: (Optional.)" & vbCrLf &
                              "UserDomain: (Optional.)" & vbCrLf &
                              "UserPassword: (Optional.)" & vbCrLf &
                              "PrintServer: (more than one allowed)" & vbCrLf &
                              "Interval: (Seconds between updates.)" & vbCrLf &
                              "LogFolder:PathName" & vbCrLf &
                              "The printserver is accessed with the user-domain, -name and -password given." & vbCrLf &
                              "If the server is remote, the user must be at least member of the group 'Event Log Readers.'" & vbCrLf &
                              "The printserver must have the eventlog '\Applications and Services Logs\Microsoft\Windows\Printservice\Operational' enabled, and set set to keep a minimum of records." & vbCrLf &
                              "For DB setup see PrintlogToDB_ReadMe.txt" & vbCrLf &
                              "Logging is to console, WinEvtLog and \LogFolder\")

        End If
        ' Reached only after the usage text, since the polling loop never exits; the pause keeps
        ' the text readable before the process ends.
        Threading.Thread.Sleep(5000)
        ExitApplication(ExitEnum.ErrorNoSettings)

    End Sub

    ''' <summary>
    ''' Logs the exception, waits three seconds, then ends the process with exit code 1.
    ''' </summary>
    Public Sub Oups(sender As Object, e As UnhandledExceptionEventArgs)
        hLogging.Log("::ERROR:: Unhandled exception.", DirectCast(e.ExceptionObject, Exception), True, "", "", "")
        Threading.Thread.Sleep(3000)
        ExitApplication(ExitEnum.ErrorUnhandledException)

    End Sub

    Public Sub ExitApplication(Code As ExitEnum)
        hLogging.Log("ExitCode: " & Code.ToString, "", "", "", "", "")
        Environment.Exit(Code)

    End Sub

    ''' <summary>
    ''' Errors from the session, the reader or the database are caught at the end and logged with
    ''' the server name, so a failing server does not stop the others from being polled.
    ''' </summary>
    Private Sub Work(ByRef PrintServer As PrintServerClass)
        Try
            ' The XPath filter selects only events with ID 307.
            Dim ELO As New EventLogQuery("Microsoft-Windows-PrintService/Operational", PathType.LogName, "*[System/EventID=307]")
            If UserName.Length > 0 Then
                ELO.Session = New EventLogSession(PrintServer.Name, UserDomain, UserName, UserPassword, SessionAuthentication.Default)
            Else
                ELO.Session = New EventLogSession(PrintServer.Name)
            End If

            Using ELS As EventLogSession = ELO.Session, ELR As New EventLogReader(ELO)
                ' Without a bookmark, the whole retained log is read. With one, the offset of 1
                ' starts at the event after the bookmarked one, so no event is read twice within
                ' one run.
                If PrintServer.Bookmark Is Nothing Then
                    ELR.Seek(IO.SeekOrigin.Begin, 0)
                Else
                    ELR.Seek(PrintServer.Bookmark, 1)
                End If
                ELR.BatchSize = 512

                Dim cR As Long = 0
                Do
                    ' ReadEvent returns Nothing when no further event arrives within one second,
                    ' and that ends the read for this poll.
                    Using ERec As EventLogRecord = CType(ELR.ReadEvent(TimeSpan.FromSeconds(1)), EventLogRecord)
                        If ERec Is Nothing Then
                            Exit Do
                        End If
                        cR += 1
                        ' Every 10000 records, the count is rewritten in place on one console line
                        ' by the carriage return.
                        If (cR Mod 10000) = 0 Then
                            Console.Write(vbCr)
                            Console.Write("Records processed: ")
                            Console.Write(cR.ToString)
                        End If

                        If ERec.Id = 307 Then

                            Dim JobInfo As New JobInfoClass
                            JobInfo.TimeStamp = ERec.TimeCreated.Value  ' No event-property for time-stamp.
                            ' The property indexes used are 1 for the document, 2 for the user, 4
                            ' for the printer, 6 for bytes and 7 for pages; spaces are trimmed and
                            ' tabs are removed.
                            JobInfo.JobName = ERec.Properties(1).Value.ToString.Trim(" "c).Replace(vbTab, "")
                            JobInfo.PrintServer = PrintServer.Name
                            JobInfo.PrinterName = ERec.Properties(4).Value.ToString.Trim(" "c).Replace(vbTab, "")
                            JobInfo.UserName = ERec.Properties(2).Value.ToString.Trim(" "c).Replace(vbTab, "")
                            JobInfo.RecordID = ERec.RecordId.Value

                            ' A parse failure is logged and the job is still stored, and any count
                            ' not parsed stays 0; for example, if the pages parse but the bytes
                            ' fail, ByteCount stays 0.
                            Try
                                JobInfo.PageCount = Long.Parse(ERec.Properties(7).Value.ToString)
                                JobInfo.ByteCount = Long.Parse(ERec.Properties(6).Value.ToString)
                            Catch ex As Exception
                                hLogging.Log("::ERROR:: PageCount or ByteCount.", ex, False, "", "", "")
                            End Try

                            LoadJobToDB(JobInfo)

                        End If

                        ' Set only after the record has been stored. If LoadJobToDB throws, the
                        ' bookmark still points at the previous record, so the next poll reads the
                        ' failed record again, and the update-or-insert keeps that reread from
                        ' adding a duplicate.
                        PrintServer.Bookmark = ERec.Bookmark
                    End Using
                Loop
                Console.WriteLine()
                Console.WriteLine("Records processed: " & cR.ToString)
            End Using

        Catch ex As Exception
            hLogging.Log("::ERROR:: Work.", ex, True, PrintServer.Name, "", "")

        End Try

    End Sub

    ''' <summary>
    ''' Runs one UPDATE and, only if it changed no rows, an INSERT with the same parameter list, so
    ''' an event read again refreshes its row instead of adding another. A new DBAccessClass per job
    ''' opens and closes its own connection for each statement.
    ''' </summary>
    Private Sub LoadJobToDB(Job As JobInfoClass)
        Dim DBA As New DBAccessClass

        Dim DBParameters As New List(Of DBAccessClass.ParameterClass)
        DBParameters.Add(New DBAccessClass.ParameterClass("TimeStamp", Job.TimeStamp))
        ' Text values are cut to 50 characters, or to 250 for the job name, before they are sent.
        DBParameters.Add(New DBAccessClass.ParameterClass("ServerName", AtMost(Job.PrintServer, 50)))
        DBParameters.Add(New DBAccessClass.ParameterClass("JobName", AtMost(Job.JobName, 250)))
        DBParameters.Add(New DBAccessClass.ParameterClass("PrinterName", AtMost(Job.PrinterName, 50)))
        DBParameters.Add(New DBAccessClass.ParameterClass("UserName", AtMost(Job.UserName, 50)))
        DBParameters.Add(New DBAccessClass.ParameterClass("PageCount", Job.PageCount))
        DBParameters.Add(New DBAccessClass.ParameterClass("ByteCount", Job.ByteCount))
        DBParameters.Add(New DBAccessClass.ParameterClass("RecordID", Job.RecordID))
        ' [Id], ServerName, JobName, TimeStamp, UserName, PrinterName, PageCount, ByteCount, [RecordID]

        If DBA.NonQueryDB("UPDATE [dbo].[PrintLog] SET [TimeStamp] = @TimeStamp, [JobName] = @JobName," &
                          " [PrinterName] = @PrinterName, [UserName] = @UserName, [PageCount] = @PageCount, [ByteCount] = @ByteCount" &
                          " WHERE ([ServerName] = @ServerName) AND ([RecordID] = @RecordID)", ConnectionString, DBParameters) = 0 Then
            DBA.NonQueryDB("INSERT INTO [dbo].[PrintLog] ([TimeStamp], [ServerName], [JobName], [PrinterName], [UserName], [PageCount], [ByteCount], [RecordID])" &
                           " VALUES (@TimeStamp, @ServerName, @JobName, @PrinterName, @UserName, @PageCount, @ByteCount, @RecordID)", ConnectionString, DBParameters)
        End If

    End Sub

    ''' <summary>
    ''' Returns the text unchanged when it fits, else its first MaxChars characters; for example,
    ''' ("LaserPrinter", 5) gives "Laser".
    ''' </summary>
    Private Function AtMost([String] As String, MaxChars As Integer) As String
        If [String].Length <= MaxChars Then
            Return [String]
        Else
            Return [String].Substring(0, MaxChars)
        End If
    End Function

End Module
