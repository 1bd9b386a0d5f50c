' Stand-in for System.Diagnostics.Eventing.Reader, which reads event logs only on Windows. The
' log of a server is read from the file <server>.xml in the folder that the environment variable
' EVENTLOG_DIR names (else the current folder), in the shape that Windows exports an event log:
' <Events><Event><System>...</System><UserData><DocumentPrinted><Param1>...</Param1>...
' Namespaces are ignored. Sign-in is not rebuilt: credentials are accepted and not used.
Imports System.Xml
Imports System.Xml.Linq
Imports System.Xml.XPath

Namespace System.Diagnostics.Eventing.Reader

    Public Enum PathType
        LogName = 1
    End Enum

    Public Enum SessionAuthentication
        [Default] = 0
    End Enum

    Public Class EventLogSession
        Implements IDisposable

        Friend ReadOnly Server As String

        Public Sub New(Server As String)
            Me.Server = Server
        End Sub

        Public Sub New(Server As String, Domain As String, User As String, Password As Security.SecureString, LogOnType As SessionAuthentication)
            Me.Server = Server
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class EventLogQuery
        Public Property Session As EventLogSession
        Friend ReadOnly Query As String

        Public Sub New(Path As String, PathType As PathType, Query As String)
            Me.Query = Query
        End Sub
    End Class

    Public Class EventBookmark
        Friend ReadOnly RecordId As Long

        Friend Sub New(RecordId As Long)
            Me.RecordId = RecordId
        End Sub
    End Class

    Public Class EventProperty
        Public ReadOnly Property Value As Object

        Friend Sub New(Value As Object)
            Me.Value = Value
        End Sub
    End Class

    Public Class EventLogRecord
        Implements IDisposable

        Public ReadOnly Property Id As Integer
        Public ReadOnly Property RecordId As Long?
        Public ReadOnly Property TimeCreated As Date?
        Public ReadOnly Property Properties As New List(Of EventProperty)
        Public ReadOnly Property Bookmark As EventBookmark

        Friend Sub New(Element As XElement)
            Dim System As XElement = Element.Element("System")
            Id = CInt(System.Element("EventID"))
            RecordId = CLng(System.Element("EventRecordID"))
            TimeCreated = XmlConvert.ToDateTime(System.Element("TimeCreated").Attribute("SystemTime").Value, XmlDateTimeSerializationMode.Local)
            Bookmark = New EventBookmark(RecordId.Value)
            Dim Data As XElement = Element.Element("UserData")?.Elements().FirstOrDefault()
            If Data IsNot Nothing Then
                Properties.AddRange(Data.Elements().Select(Function(Param) New EventProperty(Param.Value)))
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class EventLogReader
        Implements IDisposable

        Private ReadOnly Records As List(Of EventLogRecord)
        Private Position As Integer = 0
        Public Property BatchSize As Integer

        ''' <summary>
        ''' Reads the server's file anew, so events appended since the last reader are found.
        ''' A missing file throws, as an unreachable server does.
        ''' </summary>
        Public Sub New(Query As EventLogQuery)
            Dim Folder As String = If(Environment.GetEnvironmentVariable("EVENTLOG_DIR"), "")
            Dim Log As XDocument = XDocument.Load(IO.Path.Combine(Folder, Query.Session.Server & ".xml"))
            For Each Element As XElement In Log.Descendants()
                Element.Name = Element.Name.LocalName
                Element.Attributes().Where(Function(Attribute) Attribute.IsNamespaceDeclaration).Remove()
            Next
            Records = Log.Root.XPathSelectElements(Query.Query).Select(Function(Element) New EventLogRecord(Element)).ToList()
        End Sub

        ''' <summary>
        ''' Only the origin Begin is called.
        ''' </summary>
        Public Sub Seek(Origin As IO.SeekOrigin, Offset As Long)
            Position = CInt(Offset)
        End Sub

        ''' <summary>
        ''' Offset 0 is the bookmarked record itself; when it is no longer in the log, the count
        ''' starts from the first record after it.
        ''' </summary>
        Public Sub Seek(Bookmark As EventBookmark, Offset As Long)
            Dim After As Integer = Records.FindIndex(Function(Record) Record.RecordId.Value > Bookmark.RecordId)
            Position = CInt(Offset) - 1 + If(After < 0, Records.Count, After)
        End Sub

        Public Function ReadEvent(Timeout As TimeSpan) As EventLogRecord
            If Position < 0 OrElse Position >= Records.Count Then
                Return Nothing
            End If
            Position += 1
            Return Records(Position - 1)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
