<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the SQL Server stand-in once for all tests and points the program at new databases on it.
''' The tests share the program's module state, so they run one at a time.
''' </summary>
Friend Module TestDatabase
    Friend ReadOnly Port As Integer = SqlServerStandIn.SqlServer.Start(IO.Path.Combine(IO.Path.GetTempPath(), "TelteVelTests" & Guid.NewGuid().ToString("N")), 0)

    ''' <summary>
    ''' A new database with the shipped schema becomes the program's database.
    ''' </summary>
    Friend Function UseNewDatabase() As SqlConnectionClass
        Dim Database = "T" & Guid.NewGuid().ToString("N")
        SqlServerStandIn.SqlServer.RunFile(Database, IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Schema.sql"))
        Program.Configuration = New lornetra_live_configuration With {.DatabaseServer = "localhost," & Port, .Database = Database, .DatabaseUsr = "test", .DatabasePW = "test"}
        Program.TelteVelSQLConnection = ConnectToDB()
        Assert.True(Program.TelteVelSQLConnection.Init)
        Return Program.TelteVelSQLConnection
    End Function

    ''' <summary>
    ''' Adds a Jobs row that copies table Samples of the program's database into Samples_1 every
    ''' minute.
    ''' </summary>
    Friend Sub AddJob(Connection As SqlConnectionClass, JobID As Integer, SourceID As Integer, Active As Integer, Filter As String)
        Dim Command As New SqlClient.SqlCommand("INSERT INTO Jobs VALUES (@JobID, 'Test', @Active, @SourceID, @Server, @Database, 'Samples', 'test', 'test', @Database, 'Samples', 24, 1, 1, 0, @Filter, 2)")
        Command.Parameters.AddWithValue("@JobID", JobID)
        Command.Parameters.AddWithValue("@Active", Active)
        Command.Parameters.AddWithValue("@SourceID", SourceID)
        Command.Parameters.AddWithValue("@Server", Program.Configuration.DatabaseServer)
        Command.Parameters.AddWithValue("@Database", Program.Configuration.Database)
        Command.Parameters.AddWithValue("@Filter", Filter)
        Connection.SQLExecuteCommand(Command)
    End Sub

    ''' <summary>
    ''' Site RD, whose Biogas reads the job: green below 500, orange below 1000.
    ''' </summary>
    Friend Sub UseSiteRD(JobId As Integer)
        Program.LornetraApiLiveConfiguration = New teltevel_conf
        Program.LornetraApiLiveConfiguration.Jobs.Add(New teltevel_job_conf With {.Lokalitet = "RD", .Biogas = New teltevel_job With {.JobId = JobId, .enhed = "m3/h", .ThresholdGreenHigh = 500, .ThresholdOrangeLow = 500, .ThresholdOrangeHigh = 1000}})
        Program.LiveData.Clear()
    End Sub

    Friend Function Values(Connection As SqlConnectionClass, Sql As String) As List(Of Object)
        Return Connection.SQLQueryToDataset(Sql).Tables(0).Rows.Cast(Of DataRow).Select(Function(Row) Row(0)).ToList()
    End Function

    ''' <summary>
    ''' A loopback port that nothing listens on.
    ''' </summary>
    Friend Function FreePort() As Integer
        Dim Listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Listener.Start()
        FreePort = CType(Listener.LocalEndpoint, Net.IPEndPoint).Port
        Listener.Stop()
    End Function

    ''' <summary>
    ''' Checks Condition every half second until it holds or Seconds have passed.
    ''' </summary>
    Friend Sub WaitFor(Condition As Func(Of Boolean), Seconds As Integer)
        Dim Deadline = DateTime.Now.AddSeconds(Seconds)
        While Not Condition() AndAlso DateTime.Now < Deadline
            Threading.Thread.Sleep(500)
        End While
    End Sub

    ''' <summary>
    ''' The date of a scheduler's "Next Run : date Offset=..." message.
    ''' </summary>
    Friend Function NextRunIn(Message As String) As DateTime
        Return DateTime.Parse(Message.Split({"Next Run : "}, StringSplitOptions.None)(1).Split({" Offset="}, StringSplitOptions.None)(0))
    End Function
End Module
