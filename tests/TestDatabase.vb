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
    ''' A Jobs row that copies table Samples of the program's database into Samples_1 every minute.
    ''' </summary>
    Friend Function JobRow(JobID As Integer, SourceID As Integer, Active As Integer, Filter As String) As String
        Return String.Format("INSERT INTO Jobs VALUES ({0}, 'Test', {2}, {1}, 'localhost,{3}', '{4}', 'Samples', 'test', 'test', '{4}', 'Samples', 24, 1, 1, 0, '{5}', 2)", JobID, SourceID, Active, Port, Program.Configuration.Database, Filter)
    End Function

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
    ''' The date of a scheduler's "Next Run : date Offset=..." message.
    ''' </summary>
    Friend Function NextRunIn(Message As String) As DateTime
        Return DateTime.Parse(Message.Split({"Next Run : "}, StringSplitOptions.None)(1).Split({" Offset="}, StringSplitOptions.None)(0))
    End Function
End Module
