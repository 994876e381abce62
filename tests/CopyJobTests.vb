Public Class CopyJobTests
    ''' <summary>
    ''' Job 7 (SourceID 3) with filter Quality = 192. Its source has two rows in the 24 hour window,
    ''' one older and one that the filter leaves out; its destination a row of another job keyed 3.
    ''' </summary>
    Private Shared Function UseCopyJob() As SqlConnectionClass
        Dim Connection = UseNewDatabase()
        AddJob(Connection, 7, 3, 1, "Quality = 192")
        Connection.SQLExecute("INSERT INTO Samples VALUES ('RD', 'Biogas', 1, DATEADD(minute, -10, GETUTCDATE()), 12.3456, 192), ('RD', 'Biogas', 1, DATEADD(minute, -5, GETUTCDATE()), 20.4, 192), ('RD', 'Biogas', 1, DATEADD(hour, -30, GETUTCDATE()), 99, 192), ('RD', 'Biogas', 1, DATEADD(minute, -1, GETUTCDATE()), 77, 0)")
        ' Keyed 3, which is the job's source id, so the copy must leave this row alone if it keys
        ' destination rows by job id.
        Connection.SQLExecute("INSERT INTO Samples_1 (SourceID, Value) VALUES (3, 1)")
        Return Connection
    End Function

    Private Shared Function Copied(Connection As SqlConnectionClass) As IEnumerable(Of Double)
        Return Values(Connection, "SELECT Value FROM Samples_1 WHERE SourceID = 7").Select(Function(Value) CDbl(Value))
    End Function

    <Fact>
    Public Sub CopiesTheWindowNewestFirstRoundedUnderJobIDAndReplacesOnTheNextRun()
        Dim Connection = UseCopyJob()
        Dim Job = getLornetraLiveJobByID(7, Connection)
        Assert.True(DoJobByJobID(Job, Connection))
        DoJobByJobID(Job, Connection)
        ' The row from 5 minutes ago comes before the one from 10 minutes ago, and 12.3456 is
        ' rounded to 12.35. Two values after two runs shows the second run replaced the rows
        ' rather than adding to them.
        Assert.Equal({20.4, 12.35}, Copied(Connection))
        Assert.Single(Values(Connection, "SELECT Value FROM Samples_1 WHERE SourceID = 3"))
    End Sub

    <Fact>
    Public Sub InactiveJobAndUnreachableSourceLeaveTheDestinationAsItWas()
        Dim Connection = UseCopyJob()
        DoJobByJobID(getLornetraLiveJobByID(7, Connection), Connection)
        ' A row newer than the copied ones, so a copy that ran anyway would change the expected
        ' list.
        Connection.SQLExecute("INSERT INTO Samples VALUES ('RD', 'Biogas', 1, GETUTCDATE(), 50, 192)")
        Connection.SQLExecute("UPDATE Jobs SET Active = 0")
        DoJobByJobID(getLornetraLiveJobByID(7, Connection), Connection)
        Assert.Equal({20.4, 12.35}, Copied(Connection))

        Dim Unreachable As New SqlClient.SqlCommand("UPDATE Jobs SET Active = 1, SourceSrv = @Server")
        ' FreePort gives a port nothing listens on, so the job's source server cannot be reached.
        Unreachable.Parameters.AddWithValue("@Server", "localhost," & FreePort())
        Connection.SQLExecuteCommand(Unreachable)
        Assert.False(DoJobByJobID(getLornetraLiveJobByID(7, Connection), Connection))
        Assert.Equal({20.4, 12.35}, Copied(Connection))
    End Sub

    <Fact>
    Public Sub StartedSchedulersCopyAtTheNextMinuteAndTheValueIsPublished()
        Dim Connection = UseCopyJob()
        ' Active is 0, so this job is expected to get no scheduler.
        AddJob(Connection, 8, 8, 0, "")
        InitLornetraLiveSchedulers()
        Assert.Null(Program.LornetraLiveJobs.Single(Function(Job) Job.JobID = 8).Scheduler)
        Dim NextRuns = Function() Values(Connection, "SELECT Message FROM History WHERE JobID = 7")
        ' Starting the schedulers writes a first Next Run message to History.
        Assert.StartsWith("Next Run", CStr(NextRuns().First()))
        ' A handler that throws after the copy does not stop the next run being set.
        AddHandler Program.LornetraLiveJobs.Single(Function(Job) Job.JobID = 7).Scheduler.ScheduleTrigger, Sub(JobID) Throw New InvalidOperationException()

        ' A second Next Run message appears only after a run, and that run comes at the next
        ' minute, so the wait allows more than a minute.
        WaitFor(Function() NextRuns().Count >= 2, 75)
        Assert.True(NextRuns().Count >= 2)
        UseSiteRD(7)
        TelteVelDataGetter()
        ' The newest copied value, 20.4, is published as a whole number.
        Assert.Equal("20", Program.LiveData.Single().Biogas.Flowdata)
    End Sub
End Class
