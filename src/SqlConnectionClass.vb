''' <summary>
''' Wraps one SqlClient connection built from the four credentials given to the constructor. Init
''' opens or reopens the connection, and each query method calls Init first when the connection is
''' not open. The query methods return 0 or Nothing instead of throwing on failure. They read
''' cnnDB.State before anything else, so Init must run first and again after Close. Status and error
''' text is raised through InfoMessage.
''' </summary>
Public Class SqlConnectionClass
    Private DBUsername As String
    Private DBPassword As String
    Private DBServername As String
    Private DBDatabasename As String
    ''' <summary>
    ''' Nothing until the first Init, and Nothing again after Close.
    ''' </summary>
    Private cnnDB As SqlClient.SqlConnection
    ''' <summary>
    ''' Raised synchronously on the calling thread.
    ''' </summary>
    Public Event InfoMessage(ByVal Message As String)
    Sub New(ByVal Username As String, ByVal Password As String, ByVal Server As String, ByVal Database As String)
        DBUsername = Username
        DBPassword = Password
        DBServername = Server
        DBDatabasename = Database
    End Sub

    ''' <summary>
    ''' Any state other than Open, including the Closed state of a brand-new connection, raises the
    ''' "Error in INITDB" message, so even a first connect reports it before connecting.
    ''' </summary>
    Public Function Init() As Boolean
        Try
            If IsNothing(cnnDB) Then
                cnnDB = New SqlClient.SqlConnection
            End If
            If cnnDB.State = ConnectionState.Open Then
                Return True
            ElseIf cnnDB.State <> ConnectionState.Open Then
                ' Close is allowed on a Closed or Broken connection. Calling it is what lets a
                ' Broken connection be opened again.
                cnnDB.Close()
                Try
                    RaiseEvent InfoMessage("Error in INITDB, have closed the DB Connection before retry connect. ")
                Catch ex As Exception
                    Console.WriteLine("Error in Eventlog " & ex.Message)
                End Try
            End If
            ' MultipleActiveResultSets lets a reader from SQLQuery stay open while other commands
            ' run on this same connection. Open waits at most 30 s.
            cnnDB.ConnectionString = "user id=" & DBUsername & ";password=" & DBPassword & ";initial catalog=" & DBDatabasename & ";data source=" & DBServername & ";Connect Timeout=30;min pool size=10;max pool size=100;MultipleActiveResultSets=True"
            cnnDB.Open()
            Console.WriteLine("Connected to " & DBDatabasename)
            Try
                RaiseEvent InfoMessage("Connected to " & DBDatabasename)
            Catch ex As Exception
                Console.WriteLine("Error in EventLog " & ex.Message)
            End Try
            Return True
        Catch ex As Exception
            Try
                RaiseEvent InfoMessage("Error in INITDB, when connecting to Database " & ex.Message)
            Catch ex2 As Exception

            End Try
            ' The failure reason goes only to InfoMessage, not to the console.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A second Close finds cnnDB set to Nothing, throws inside the Try and returns False.
    ''' </summary>
    Public Function Close() As Boolean
        Try
            cnnDB.Close()
            cnnDB = Nothing
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A failure and a statement that touches no rows both return 0.
    ''' </summary>
    Public Function SQLExecute(SqlString As String) As Integer
        Dim CMD As New SqlClient.SqlCommand
        If cnnDB.State <> ConnectionState.Open Then
            If Not Init() Then
                Return 0
            End If
        End If
        Try
            CMD.Connection = cnnDB
            CMD.CommandText = SqlString
            Dim RowsAffected As Integer = CMD.ExecuteNonQuery()
            CMD = Nothing
            Return RowsAffected
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Public Function SQLExecuteCommand(Command As SqlClient.SqlCommand) As Integer
        If cnnDB.State <> ConnectionState.Open Then
            If Not Init() Then
                Return 0
            End If
        End If
        Try
            ' This replaces whatever connection the caller set on the command.
            Command.Connection = cnnDB
            Dim RowsAffected As Integer = Command.ExecuteNonQuery()
            Command = Nothing
            Return RowsAffected
        Catch ex As Exception
            Console.WriteLine("SQLExecute failed(" & Command.CommandText & "): " & ex.Message)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' The caller owns the returned reader and must close it, for example with Release. Nothing
    ''' means either no rows or an error.
    ''' </summary>
    Public Function SQLQuery(SqlString As String) As SqlClient.SqlDataReader
        If cnnDB.State <> ConnectionState.Open Then
            If Not Init() Then
                Return Nothing
            End If
        End If
        Try
            Dim CMD As New SqlClient.SqlCommand(SqlString, cnnDB)
            Dim Reader As SqlClient.SqlDataReader = CMD.ExecuteReader()
            If Reader.HasRows = False Then
                Reader.Close()
                Return Nothing
            Else
                Return Reader
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Reads every row and returns the first column of the last one; for rows 3, 7 and 9 it returns
    ''' 9. A NULL or non-integer value throws, and the result is 0.
    ''' </summary>
    Public Function SQLQueryInt(SqlString As String) As Integer
        Dim Reader As SqlClient.SqlDataReader
        If cnnDB.State <> ConnectionState.Open Then
            If Not Init() Then
                Return 0
            End If
        End If
        Try
            Dim CMD As New SqlClient.SqlCommand(SqlString, cnnDB)
            Reader = CMD.ExecuteReader()
            If Reader.HasRows = False Then
                Reader.Close()
                Return 0
            Else
                Dim RedID As Integer
                While Reader.Read()
                    RedID = Reader.GetInt32(0)
                End While
                Reader.Close()
                Return RedID
            End If
        Catch ex As Exception
            If Not IsNothing(Reader) Then Reader.Close()
            Return 0
        End Try
    End Function

    Public Function SQLQueryToDataset(SqlString As String) As DataSet
        Dim DatSet As New DataSet
        If cnnDB.State <> ConnectionState.Open Then
            If Not Init() Then
                Console.WriteLine("SQLQuery failed Failed to Init Connection Again")
                Return Nothing
            End If
        End If
        Try
            Dim SqlCmnd = New SqlClient.SqlCommand(SqlString, cnnDB)
            Dim SqlAdapter = New SqlClient.SqlDataAdapter(SqlCmnd)
            ' Ten seconds, against the SqlCommand default of 30.
            SqlAdapter.SelectCommand.CommandTimeout = 10
            SqlAdapter.Fill(DatSet)
            Return DatSet
        Catch ex As Exception
            Console.WriteLine("SQLQuery failed(" & SqlString & "): " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Passing Nothing, as SQLQuery returns for an empty result, throws inside the Try and returns
    ''' False.
    ''' </summary>
    Public Function Release(ByVal D As SqlClient.SqlDataReader) As Boolean
        Try
            D.Close()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
