' Stand-in for System.Data.SqlClient, as there is no SQL Server here: it hands on to
' Microsoft.Data.Sqlite. The connection string's Data Source names the SQLite database file; other
' SQL Server keys are ignored. On opening, the same file is attached as schema dbo, so that names
' such as [dbo].[PrintLog] resolve. As on SQL Server without MultipleActiveResultSets, no command
' runs on a connection while a reader of it is open.
Imports Microsoft.Data.Sqlite

Namespace System.Data.SqlClient

    Public Class SqlConnection
        Inherits SqliteConnection

        Friend OpenReader As SqliteDataReader

        Public Sub New(ConnectionString As String)
            ' Without pooling, each Open starts a new SQLite connection, so dbo is attached once.
            MyBase.New(New SqliteConnectionStringBuilder With {
                .DataSource = CStr(New Common.DbConnectionStringBuilder With {.ConnectionString = ConnectionString}("Data Source")),
                .Pooling = False}.ToString())
        End Sub

        Public Overrides Sub Open()
            MyBase.Open()
            Using Attach As SqliteCommand = CreateCommand()
                Attach.CommandText = "ATTACH DATABASE @File AS dbo"
                Attach.Parameters.AddWithValue("@File", DataSource)
                Attach.ExecuteNonQuery()
            End Using
        End Sub
    End Class

    Public Class SqlCommand
        Inherits SqliteCommand

        Public Sub New(CommandText As String, Connection As SqlConnection)
            MyBase.New(CommandText, Connection)
        End Sub

        Public Overrides Function ExecuteReader(Behavior As CommandBehavior) As SqliteDataReader
            Dim Connection As SqlConnection = CType(MyBase.Connection, SqlConnection)
            If Connection.OpenReader IsNot Nothing AndAlso Not Connection.OpenReader.IsClosed Then
                Throw New InvalidOperationException("A reader is still open on this connection; close it first.")
            End If
            Connection.OpenReader = MyBase.ExecuteReader(Behavior)
            Return Connection.OpenReader
        End Function
    End Class

End Namespace
