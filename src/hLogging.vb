' Writes each entry as one line of its non-empty parts, the time stamp first. Until Setup is
' called, entries go to the console only; after it, also to the Windows Application event log
' under AppName and to the file AppName + date + ".log" in Folder.
Module hLogging

    Private ToConsole As Boolean = True
    Private ToEventLog As Boolean = False
    Private ToFile As Boolean = False
    Private Folder As String = ""
    Private AppName As String = ""

    Public Sub Setup(ToConsole As Boolean, ToEventLog As Boolean, ToFile As Boolean, Folder As String, AppName As String)
        hLogging.ToConsole = ToConsole
        hLogging.ToEventLog = ToEventLog
        hLogging.ToFile = ToFile
        hLogging.Folder = Folder
        hLogging.AppName = AppName
    End Sub

    Public Sub Log(Message As String, s1 As String, s2 As String, s3 As String, s4 As String, s5 As String)
        Dim Parts As New List(Of String) From {Date.Now.ToString("yyyy-MM-dd HH:mm:ss"), Message, s1, s2, s3, s4, s5}
        Parts.RemoveAll(Function(Part) String.IsNullOrEmpty(Part))
        Dim Text As String = String.Join(" ", Parts)

        If ToConsole Then
            Console.WriteLine(Text)
        End If
        If ToEventLog Then
            ' An event source that cannot be written to must not end the program; the console and
            ' the file still get the entry.
            Try
                EventLog.WriteEntry(AppName, Text)
            Catch
            End Try
        End If
        If ToFile Then
            Try
                IO.File.AppendAllText(IO.Path.Combine(Folder, AppName & Date.Now.ToString("yyyyMMdd") & ".log"), Text & vbCrLf)
            Catch
                ' Cleared first, so that ExitApplication's own entry does not try the file again.
                ToFile = False
                ExitApplication(ExitEnum.ErrorWritingLogFile)
            End Try
        End If
    End Sub

    Public Sub Log(Message As String, ex As Exception, StackTrace As Boolean, s1 As String, s2 As String, s3 As String)
        Log(Message, s1, s2, s3, ex.Message, If(StackTrace, ex.StackTrace, ""))
    End Sub

End Module
