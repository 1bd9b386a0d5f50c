' Stand-in for the Windows event log writer (System.Diagnostics.EventLog), which only exists on
' Windows. WriteEntry appends "source: message" to Application.log in the folder that the
' environment variable EVENTLOG_DIR names, else in the current folder.
Namespace System.Diagnostics

    Public Class EventLog

        Public Shared Sub WriteEntry(Source As String, Message As String)
            IO.File.AppendAllText(IO.Path.Combine(If(Environment.GetEnvironmentVariable("EVENTLOG_DIR"), ""), "Application.log"), Source & ": " & Message & vbCrLf)
        End Sub

    End Class

End Namespace
