' Wraps SqlClient commands: QueryDB returns the result rows as a list of column-name-to-value
' dictionaries, and NonQueryDB returns the affected row count. Both fall back to the instance
' ConnectionString and Parameters when no connection string or parameter list is passed, then hand
' off to a private worker that builds the command and opens the connection if it is closed. With
' KeepConnectionOpen False, each call uses a new connection that is disposed when the call ends.
' With True, one connection is created on first use, kept in StaticCON and reused until CloseCON.
Public Class DBAccessClass

    Public ConnectionString As String = ""
    ''' <summary>
    ''' The default list for calls that pass no parameter list. ParameterAdd appends to it and
    ''' nothing here clears it, so its entries accumulate across calls.
    ''' </summary>
    Public Parameters As New List(Of ParameterClass)

    ' Parameterclass used by optional use of Parameters-list while querying the Database.
    '
    Public Class ParameterClass
        Public Name As String
        Public Value As Object

        ''' <summary>
        ''' With an empty Name, both fields stay Nothing. A Nothing value becomes DBNull.Value, so
        ''' the parameter is sent as SQL NULL.
        ''' </summary>
        Public Sub New(Optional ByVal Name As String = "", Optional ByVal Value As Object = Nothing)
            If Name <> "" Then
                Me.Name = Name
                If Value IsNot Nothing Then
                    Me.Value = Value
                Else
                    Me.Value = DBNull.Value
                End If
            End If
        End Sub
    End Class

    ' This class handles the opening of connections to the SQL database and the subsequent queries and commands.
    '
    Private StaticCON As Data.SqlClient.SqlConnection
    ''' <summary>
    ''' Set only by the constructor, so the connection mode is fixed for the life of the object.
    ''' </summary>
    Private ReadOnly KeepConnectionOpen As Boolean = False

    ''' <summary>
    ''' Closes only the kept connection; the per-call connections are already disposed by their
    ''' Using blocks.
    ''' </summary>
    Public Sub CloseCON()
        If StaticCON IsNot Nothing Then
            StaticCON.Close()
        End If
    End Sub

    Public Sub New(Optional ByVal KeepConnectionOpen As Boolean = False)
        Me.KeepConnectionOpen = KeepConnectionOpen
    End Sub

    Public Sub ParameterAdd(ByVal Name As String, ByVal Value As Object)
        Parameters.Add(New ParameterClass(Name, Value))
    End Sub

    Public Function QueryDB(ByVal CommandString As String, Optional ByVal hConnectionString As String = "", Optional ByVal hParameters As List(Of ParameterClass) = Nothing, Optional ByVal ReturnNull As Boolean = False, Optional ByVal CommandTimeOut As Integer = 30) As List(Of Dictionary(Of String, Object))
        ' An empty connection string argument means the instance field is used.
        If hConnectionString = "" Then
            hConnectionString = ConnectionString
        End If
        If hParameters Is Nothing Then
            hParameters = Parameters
        End If
        If Not KeepConnectionOpen Then
            Using HCON As New Data.SqlClient.SqlConnection(hConnectionString)
                Return hQueryDB(CommandString, hParameters, ReturnNull, CommandTimeOut, HCON)
            End Using

        Else
            ' The kept connection is created with the connection string of the first call, and
            ' later calls reuse it even if they pass another string.
            If StaticCON Is Nothing Then
                StaticCON = New Data.SqlClient.SqlConnection(hConnectionString)
            End If
            Return hQueryDB(CommandString, hParameters, ReturnNull, CommandTimeOut, StaticCON)

        End If
    End Function

    Private Function hQueryDB(ByVal CommandString As String, ByVal hParameters As List(Of ParameterClass), ByVal ReturnNull As Boolean, ByVal CommandTimeOut As Integer, ByRef hCON As Data.SqlClient.SqlConnection) As List(Of Dictionary(Of String, Object))

        ' Returns a list of rows Each containing a Dictionary of (Fieldname, Fieldvalue) entries.

        Dim cOUTPUT As New List(Of Dictionary(Of String, Object))
        Dim SQLCOM As New Data.SqlClient.SqlCommand(CommandString, hCON)
        SQLCOM.CommandTimeout = CommandTimeOut

        ' Each parameter is bound by name with AddWithValue, so its SQL type is inferred from the
        ' .NET type of the value.
        If hParameters IsNot Nothing Then
            For Each Parameter As ParameterClass In hParameters
                SQLCOM.Parameters.AddWithValue(Parameter.Name, Parameter.Value)
            Next
        End If

        ' Opening the connection only when it is closed lets a kept connection stay open across
        ' calls.
        If hCON.State = ConnectionState.Closed Then
            hCON.Open()
        End If

        Dim DBReader As Data.Common.DbDataReader = SQLCOM.ExecuteReader
        For Each DBRecord As Data.Common.DbDataRecord In DBReader

            Dim ColDict As New Dictionary(Of String, Object)

            For cFields As Integer = 0 To DBRecord.FieldCount - 1

                ' When a result has duplicate column names, only the value of the first such
                ' column is kept.
                If Not ColDict.ContainsKey(DBRecord.GetName(cFields)) Then
                    ' With ReturnNull False, NULL fields are left out of the row's dictionary, so
                    ' callers must check ContainsKey. For example, Id 5 with a NULL Name yields
                    ' only Id, while ReturnNull True yields Id plus Name holding DBNull.
                    If Not ReturnNull Then
                        If DBRecord.GetValue(cFields).GetType IsNot GetType(DBNull) Then
                            ColDict.Add(DBRecord.GetName(cFields), DBRecord.GetValue(cFields))
                        End If
                    Else
                        ColDict.Add(DBRecord.GetName(cFields), DBRecord.GetValue(cFields))
                    End If
                End If
            Next
            cOUTPUT.Add(ColDict)
        Next
        ' Closing the reader lets a kept connection run the next command.
        DBReader.Close()
        Return cOUTPUT
    End Function


    Public Function NonQueryDB(ByVal CommandString As String, Optional ByVal hConnectionString As String = "", Optional ByVal hParameters As List(Of ParameterClass) = Nothing, Optional ByVal CommandTimeOut As Integer = 30) As Integer
        If hConnectionString = "" Then
            hConnectionString = ConnectionString
        End If
        If hParameters Is Nothing Then
            hParameters = Parameters
        End If
        If Not KeepConnectionOpen Then
            Using HCON As New Data.SqlClient.SqlConnection(hConnectionString)
                Return hNonQueryDB(CommandString, hParameters, CommandTimeOut, HCON)
            End Using

        Else
            If StaticCON Is Nothing Then
                StaticCON = New Data.SqlClient.SqlConnection(hConnectionString)
            End If
            Return hNonQueryDB(CommandString, hParameters, CommandTimeOut, StaticCON)

        End If
    End Function

    Private Function hNonQueryDB(ByVal CommandString As String, ByVal hParameters As List(Of ParameterClass), ByVal CommandTimeOut As Integer, ByRef hCON As Data.SqlClient.SqlConnection) As Integer
        Dim SQLCOM As New Data.SqlClient.SqlCommand(CommandString, hCON)
        SQLCOM.CommandTimeout = CommandTimeOut

        If hParameters IsNot Nothing Then
            For Each Parameter As ParameterClass In hParameters
                SQLCOM.Parameters.AddWithValue(Parameter.Name, Parameter.Value)
            Next
        End If

        If hCON.State = ConnectionState.Closed Then
            hCON.Open()
        End If

        ' The affected row count; LoadJobToDB treats a 0 from its UPDATE as the signal to INSERT.
        Return SQLCOM.ExecuteNonQuery

    End Function

End Class
