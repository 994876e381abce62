' Copies measurement data between SQL Server databases for jobs defined in a Jobs table. Callers
' get a job-database connection from ConnectToDB and load definitions with getLornetraLiveJobs or
' getLornetraLiveJobByID, which map rows through DatasetToJobs or DatasetToJob and DataRowToJob.
' DoJobByJobID then queries each job's own source table, deletes that job's old rows from the
' target table named DestinationTable plus "_1", and inserts the fresh rows through
' AddDataByJobID. getCollectedDataByJobId reads a value back, while AddMessageToHistory and
' UpdateStatusByJobID record outcomes. Failures mostly surface as an empty list, Nothing, "0" or
' False plus a console line, not as exceptions.
Imports System
Imports System.Data
Imports System.Security
Imports System.Security.Permissions
Imports System.Security.Principal
Imports System.Data.SqlClient
Imports System.Text

Module lornetra_live_db

    ''' <summary>
    ''' Passes the four Configuration settings to SqlConnectionClass; any exception while
    ''' constructing yields Nothing, so callers should test the result.
    ''' </summary>
    Public Function ConnectToDB() As SqlConnectionClass
        Try
            ConnectToDB = New SqlConnectionClass(Configuration.DatabaseUsr, Configuration.DatabasePW, Configuration.DatabaseServer, Configuration.Database)
        Catch ex As Exception
            ConnectToDB = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns a list in every case, never Nothing. The list stays empty when Configuration or the
    ''' connection is missing, Init is False, the query returns no DataSet, or anything throws, so
    ''' an empty result does not distinguish "no jobs" from a failure.
    ''' </summary>
    Public Function getLornetraLiveJobs(ByVal JobSQLConnection As SqlConnectionClass) As List(Of lornetra_live_job)
        ' Get the list of source jobs
        Dim Jobs As New List(Of lornetra_live_job)
        Dim dsJob As DataSet
        Try
            If Not IsNothing(Configuration) AndAlso Not IsNothing(JobSQLConnection) AndAlso JobSQLConnection.Init Then
                dsJob = JobSQLConnection.SQLQueryToDataset("Select * from Jobs")
                If Not IsNothing(dsJob) Then
                    Jobs = DatasetToJobs(dsJob)
                End If
            End If
            getLornetraLiveJobs = Jobs
        Catch ex As Exception
            getLornetraLiveJobs = Jobs
        Finally
            ' Clearing the locals does not affect the caller, because the function's return value
            ' already holds the list reference.
            Jobs = Nothing
            dsJob = Nothing
        End Try
    End Function

    ''' <summary>
    ''' JobID is an Integer, so it concatenates as a plain number; for example, 7 gives "Select *
    ''' from Jobs where JobID = 7". If a guard fails or no DataSet comes back, no branch assigns the
    ''' result, so the default Nothing is returned without a console message.
    ''' </summary>
    Public Function getLornetraLiveJobByID(ByVal JobID As Integer, ByVal JobSQLConnection As SqlConnectionClass) As lornetra_live_job
        Try
            ' Get the list of source jobs
            If Not IsNothing(Configuration) AndAlso Not IsNothing(JobSQLConnection) AndAlso JobSQLConnection.Init Then
                Dim Job As lornetra_live_job
                Dim ds As DataSet = JobSQLConnection.SQLQueryToDataset("Select * from Jobs where JobID = " & JobID)
                If Not IsNothing(ds) Then
                    Job = DatasetToJob(ds)
                    If Not IsNothing(Job) Then
                        ' We did it! 
                        getLornetraLiveJobByID = Job
                    Else
                        Console.WriteLine("Error in getLornetraLiveJobByID, Could not find Job : " & JobID)
                        getLornetraLiveJobByID = Nothing
                    End If
                End If
            End If
        Catch ex As Exception
            Console.WriteLine("Error in getLornetraLiveJobByID " & JobID)
            getLornetraLiveJobByID = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Maps only a DataSet with exactly one table. Rows that DataRowToJob rejects are skipped, so
    ''' three rows with one unconvertible Active value yield a list of two.
    ''' </summary>
    Public Function DatasetToJobs(ByVal JobsDataset As DataSet) As List(Of lornetra_live_job)
        ' Takes a dataset and returns list of jobs
        Dim Jobs As New List(Of lornetra_live_job)
        Try
            If Not IsNothing(JobsDataset) AndAlso JobsDataset.Tables.Count = 1 Then
                For Each row As DataRow In JobsDataset.Tables(0).Rows
                    ' create new job 
                    Dim Job As lornetra_live_job = DataRowToJob(row)
                    If Not IsNothing(Job) Then
                        Jobs.Add(Job)
                    End If
                Next
            End If
            DatasetToJobs = Jobs
        Catch ex As Exception
            DatasetToJobs = Jobs
        Finally
            Jobs = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the first row that maps successfully and ignores the rest; zero or several tables,
    ''' or no mappable row, give Nothing.
    ''' </summary>
    Public Function DatasetToJob(ByVal JobsDataset As DataSet) As lornetra_live_job
        ' Takes a dataset and returns job
        Try
            If Not IsNothing(JobsDataset) AndAlso JobsDataset.Tables.Count = 1 Then
                For Each row As DataRow In JobsDataset.Tables(0).Rows
                    ' create new job 
                    Dim Job As lornetra_live_job = DataRowToJob(row)
                    If Not IsNothing(Job) Then
                        DatasetToJob = Job
                        Exit Function
                    End If
                Next
            End If
            DatasetToJob = Nothing
        Catch ex As Exception
            DatasetToJob = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Columns are read by name, so a missing column or a value that cannot convert (DBNull into an
    ''' Integer field, text in Active) throws; the exception is caught and the whole row becomes
    ''' Nothing. Text columns go through ToString, so a DBNull there becomes an empty string instead
    ''' of failing.
    ''' </summary>
    Public Function DataRowToJob(ByVal Row As DataRow) As lornetra_live_job
        ' Takes a datarow and returns a job
        Try
            ' Active is True for any nonzero value, such as 1 or -1, and False for 0; Scheduler is
            ' not read from the row and stays Nothing.
            If Not IsNothing(Row) Then
                'Create a job object;
                DataRowToJob = New lornetra_live_job With {
                    .JobID = Row("JobID"),
                    .JobText = Row("JobText").ToString,
                    .Active = CInt(Row("Active")) <> 0,
                    .SourceID = Row("SourceID"),
                    .SourceSrv = Row("SourceSrv").ToString,
                    .SourceDB = Row("SourceDB").ToString,
                    .SourceTable = Row("SourceTable").ToString,
                    .SourceUsr = Row("SourceUsr").ToString,
                    .SourcePW = Row("SourcePW").ToString,
                    .DestinationDB = Row("DestinationDB").ToString,
                    .DestinationTable = Row("DestinationTable").ToString,
                    .Samples = Row("Samples"),
                    .Resolution = Row("Resolution"),
                    .Interval = Row("Interval"),
                    .Offset = Row("Offset"),
                    .Filter = Row("Filter").ToString,
                    .Digits = Row("Digits")
                    }
            Else
                DataRowToJob = Nothing
            End If
        Catch ex As Exception
            DataRowToJob = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Reads one stored value for a job from DestinationTable plus "_1", matching [SourceID]
    ''' against the job's JobID, just as AddDataByJobID writes it. For example, DestinationTable
    ''' "Flow" with JobID 3 queries Flow_1 where [SourceID] = 3. The value comes back as text; every
    ''' other path gives "0": no job, configuration or connection, failed Init, no rows, a DBNull
    ''' value, or an exception.
    ''' </summary>
    Public Function getCollectedDataByJobId(ByVal Job As lornetra_live_job, ByVal JobSQLConnection As SqlConnectionClass) As String
        Dim DS As DataSet
        getCollectedDataByJobId = "0"
        Try
            If Not IsNothing(Job) Then
                If Not IsNothing(Configuration) Then
                    ' Do we have a configuration? 
                    If Not IsNothing(JobSQLConnection) Then
                        ' we have a JobConnection    
                        If JobSQLConnection.Init Then
                            Dim SQL As String = "SELECT TOP 1 Value FROM " & Job.DestinationTable & "_1 where [SourceID] = " & Job.JobID
                            DS = JobSQLConnection.SQLQueryToDataset(SQL)
                            If Not IsNothing(DS) Then
                                If Not IsNothing(DS.Tables(0)) Then
                                    If DS.Tables(0).Rows.Count <= 0 Then
                                        ' The result still holds its "0" default here, so this log
                                        ' line ends with "0".
                                        Console.WriteLine(DateTime.Now.ToString & " No rows retrievet for JobID " & Job.JobID & " " & getCollectedDataByJobId)
                                    Else
                                        ' TOP 1 returns at most one row, so this loop runs once at
                                        ' most; a DBNull value is logged and control falls through
                                        ' to the final "0".
                                        For Each Row As DataRow In DS.Tables(0).Rows
                                            If Not IsDBNull(Row(0)) Then
                                                getCollectedDataByJobId = Row(0).ToString
                                                Console.WriteLine(DateTime.Now.ToString & " Got data for JobID " & Job.JobID & " " & getCollectedDataByJobId)
                                                Exit Function
                                            Else
                                                Console.WriteLine(DateTime.Now.ToString & " getCollectedDataByJobId Failed to get data for JobID " & Job.JobID)
                                            End If
                                        Next
                                    End If
                                Else
                                    Console.WriteLine(DateTime.Now.ToString & " getCollectedDataByJobId Failed to get data, no tables in dataset for JobID " & Job.JobID)
                                End If
                            Else
                                Console.WriteLine(DateTime.Now.ToString & " getCollectedDataByJobId Failed to get data, no dataset returned for JobID " & Job.JobID)
                            End If
                        Else
                            Console.WriteLine(DateTime.Now.ToString & " getCollectedDataByJobId Could Not Initialize JobSQLConnection for JobID " & Job.JobID)
                        End If
                    Else
                        Console.WriteLine(DateTime.Now.ToString & " getCollectedDataByJobId JobSQLConnection is nothing for JobID " & Job.JobID)
                    End If
                Else
                    Console.WriteLine(DateTime.Now.ToString & " getCollectedDataByJobId Failed to get data, no Configuration for JobID " & Job.JobID)
                    Exit Function
                End If
            Else
                Console.WriteLine(DateTime.Now.ToString & " getCollectedDataByJobId Failed to get data, no dataset returned for JobID " & Job.JobID)
                Exit Function
            End If
            getCollectedDataByJobId = "0"
            Exit Function
        Catch ex As Exception
            Console.WriteLine("Error in getCollectedDataByJobId " & ex.Message)
            getCollectedDataByJobId = "0"
            Exit Function
        Finally
            DS = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Refreshes one job's copy in the target database: it connects to the job's own source server,
    ''' selects recent samples, deletes that job's rows from DestinationTable plus "_1", and
    ''' reinserts the new set. It returns True only when that delete-and-insert step is reached. An
    ''' inactive job, missing credentials, failed Init or a result without tables leave the default
    ''' False. True does not mean every row was stored, because AddDataByJobID logs and swallows its
    ''' own errors.
    ''' </summary>
    Public Function DoJobByJobID(ByVal LornetraLiveJob As lornetra_live_job, ByVal ToDBConnection As SqlConnectionClass) As Boolean

        Dim SourceSQLConnection As SqlConnectionClass
        Dim DS As DataSet

        Try
            If LornetraLiveJob.Active Then
                ' Is job active? 
                If Not String.IsNullOrEmpty(LornetraLiveJob.SourceDB) And
                    Not String.IsNullOrEmpty(LornetraLiveJob.SourceSrv) And
                    Not String.IsNullOrEmpty(LornetraLiveJob.SourceUsr) And
                    Not String.IsNullOrEmpty(LornetraLiveJob.SourcePW) Then
                    ' We infact have enough information.
                    ' Create a connection to the source database of the job.
                    SourceSQLConnection = New SqlConnectionClass(LornetraLiveJob.SourceUsr, LornetraLiveJob.SourcePW, LornetraLiveJob.SourceSrv, LornetraLiveJob.SourceDB)
                    If SourceSQLConnection.Init Then
                        ' We connected to sourcedatabase
                        ' Query the source database for data;
                        Dim SQL As String = ""
                        Dim dateInterval As String = ""
                        Dim SQLFilter As String
                        ' A non-empty Filter is appended after " And " as an extra WHERE
                        ' condition, so it has to be a SQL boolean expression over the source
                        ' table.
                        If Not String.IsNullOrEmpty(LornetraLiveJob.Filter) Then
                            SQLFilter = " And " & LornetraLiveJob.Filter
                        Else
                            SQLFilter = ""
                        End If
                        ' Resolution selects the DATEDIFF unit: Timer gives hour, Dage gives day
                        ' and Uger gives week; any other value leaves it an empty string.
                        Select Case LornetraLiveJob.Resolution
                            Case DataResolution.Timer
                                dateInterval = "hour"
                            Case DataResolution.Dage
                                dateInterval = "day"
                            Case DataResolution.Uger
                                dateInterval = "week"

                        End Select
                        ' With Samples 24 and Resolution Timer, this builds "Select top 24 ...
                        ' where datediff(hour,DateTime,getutcdate()) < 24 order by DateTime desc",
                        ' i.e. at most the 24 newest rows from about the last 24 hours, comparing
                        ' the raw DateTime with UTC now. DATEADD shifts each returned DateTime by
                        ' the server's local-minus-UTC difference in minutes, so 60 turns 10:00
                        ' into 11:00, and it keeps the column name DateTime that AddDataByJobID
                        ' reads.
                        SQL = "Select top " & LornetraLiveJob.Samples & " Areaname, EName, ReductionMethod, DATEADD(minute, DATEDIFF(minute,getutcdate(),getdate()),[DateTime]) As 'DateTime', Value, Quality from " & LornetraLiveJob.SourceTable & " where datediff(" & dateInterval & ",DateTime,getutcdate()) < " & LornetraLiveJob.Samples & SQLFilter & " order by DateTime desc"

                        DS = SourceSQLConnection.SQLQueryToDataset(SQL)
                        If Not IsNothing(DS) AndAlso DS.Tables.Count > 0 Then
                            ' Do we have a Dataset from source connection
                            Console.WriteLine("Query " & LornetraLiveJob.JobID & " " & SQL)
                            Console.WriteLine("Row Count " & DS.Tables(0).Rows.Count)
                            ' Console trace of the six selected columns of every fetched row.
                            For Each Row As DataRow In DS.Tables(0).Rows
                                Console.WriteLine(Row(0).ToString & " " & Row(1).ToString & " " & Row(2).ToString & " " & Row(3).ToString & " " & Row(4).ToString & " " & Row(5).ToString)
                            Next
                            ' We have a dataset.......WE DID IT! 
                            ' Remove from target database 
                            ToDBConnection.SQLExecute("Delete from " & LornetraLiveJob.DestinationTable & "_1 where sourceid = " & LornetraLiveJob.JobID)

                            ' Add to Target
                            Call AddDataByJobID(LornetraLiveJob, DS, ToDBConnection)
                            DoJobByJobID = True

                        Else
                            ' We failed to query the source database
                        End If
                    Else
                        ' Could Not Connect to the source database
                    End If
                Else
                    ' Not enough information to construct connectionSQLConnectionClass.
                    ' Insufficient credentials
                    DoJobByJobID = False
                End If

            End If
        Catch ex As Exception
            Console.WriteLine("Error in DoJobByJobID " & ex.Message)
        Finally
            ' The source connection is closed whenever it was created, including after an
            ' exception.
            DS = Nothing
            If Not IsNothing(SourceSQLConnection) Then
                SourceSQLConnection.Close()
                SourceSQLConnection = Nothing
            End If
        End Try
    End Function


    Public Function DeleteDataByJobID(ByVal LornetraLiveJob As lornetra_live_job, ByVal DBConnection As SqlConnectionClass)
        Try

        Catch ex As Exception

        End Try
    End Function


    ''' <summary>
    ''' Inserts each row of Data's first table into DestinationTable plus "_1", using one
    ''' parameterized command per row and stamping the job's JobID as SourceID. Columns are read by
    ''' name, so Data must carry AreaName, EName, ReductionMethod, DateTime, Value and Quality, as
    ''' DoJobByJobID's query supplies. An exception stops at that row: earlier inserts stay, later
    ''' rows are skipped, and only a console line reports it.
    ''' </summary>
    Public Function AddDataByJobID(ByVal LornetraLiveJob As lornetra_live_job, ByVal Data As DataSet, ByVal ToDBConnection As SqlConnectionClass)
        Try
            For Each row As DataRow In Data.Tables(0).Rows

                Dim mySqlQuery As New StringBuilder
                mySqlQuery.Append("INSERT INTO " & LornetraLiveJob.DestinationTable & "_1 ")
                mySqlQuery.Append("([SourceID], [AreaName], [EName], [ReductionMethod], [DateTime], [Value], [Quality]) Values ")
                mySqlQuery.Append("(@SourceID,@AreaName,@EName,@ReductionMethod,@DateTime,@Value,@Quality)")

                Dim cmd As New SqlClient.SqlCommand()
                cmd.CommandText = mySqlQuery.ToString

                cmd.Parameters.Add("@SourceID", SqlDbType.Int).Value = LornetraLiveJob.JobID
                cmd.Parameters.Add("@AreaName", SqlDbType.NVarChar).Value = row("AreaName")
                cmd.Parameters.Add("@EName", SqlDbType.NVarChar).Value = row("EName")
                cmd.Parameters.Add("@ReductionMethod", SqlDbType.Int).Value = row("ReductionMethod")
                cmd.Parameters.Add("@DateTime", SqlDbType.SmallDateTime).Value = row("DateTime")
                ' Value is rounded with the "N" format and Digits decimals, so Digits 2 turns
                ' 12.3456 into the string "12.35" for the Decimal parameter.
                cmd.Parameters.Add("@Value", SqlDbType.Decimal).Value = Format(row("Value"), "N" & LornetraLiveJob.Digits.ToString)
                cmd.Parameters.Add("@Quality", SqlDbType.Int).Value = row("Quality")

                ToDBConnection.SQLExecuteCommand(cmd)

            Next
        Catch ex As Exception
            Console.WriteLine("Error in AddDataByJobID " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Inserts one History row stamped with local DateTime.Now, which smalldatetime keeps only to
    ''' the minute. It returns True only when SQLExecuteCommand gives a result above zero, and False
    ''' for a missing connection or any exception, so a logging failure never reaches the caller.
    ''' </summary>
    Public Function AddMessageToHistory(ByVal JobID As Integer, ByVal Message As String, ByVal JobSQLConnection As SqlConnectionClass) As Boolean
        ' Add to status to history database
        Try
            Dim mySqlQuery As New StringBuilder
            mySqlQuery.Append("INSERT INTO History ")
            mySqlQuery.Append("([JobID], [Datetime], [Message]) Values ")
            mySqlQuery.Append("(@JobID,@DateTime,@Message)")

            Dim cmd As New SqlClient.SqlCommand()
            cmd.CommandText = mySqlQuery.ToString

            cmd.Parameters.Add("@JobID", SqlDbType.Int).Value = JobID
            cmd.Parameters.Add("@DateTime", SqlDbType.SmallDateTime).Value = DateTime.Now
            cmd.Parameters.Add("@Message", SqlDbType.NVarChar).Value = Message

            If Not IsNothing(JobSQLConnection) Then
                If JobSQLConnection.SQLExecuteCommand(cmd) > 0 Then
                    ' Insert succeeded
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Changes the existing Status row for JobID; an UPDATE never adds a row. As in
    ''' AddMessageToHistory, a SQLExecuteCommand result above zero gives True, and a missing
    ''' connection or any exception gives False.
    ''' </summary>
    Public Function UpdateStatusByJobID(ByVal JobID As Integer, ByVal Status As String, ByVal JobLastRun As DateTime, ByVal JobNextRun As DateTime, ByVal JobSQLConnection As SqlConnectionClass) As Boolean
        Try
            Dim mySqlQuery As New StringBuilder
            mySqlQuery.Append("Update Status ")
            mySqlQuery.Append("SET state=@State, JobLastRun=@JobLastRun, JobNextRun=@JobNextRun where JobID=@JobID")
            Dim cmd As New SqlClient.SqlCommand()
            cmd.CommandText = mySqlQuery.ToString
            cmd.Parameters.Add("@JobID", SqlDbType.Int).Value = JobID
            cmd.Parameters.Add("@JobNextRun", SqlDbType.SmallDateTime).Value = JobNextRun
            cmd.Parameters.Add("@JobLastRun", SqlDbType.SmallDateTime).Value = JobLastRun
            cmd.Parameters.Add("@State", SqlDbType.NVarChar).Value = Status

            ' Query the target database
            If Not IsNothing(JobSQLConnection) Then
                If JobSQLConnection.SQLExecuteCommand(cmd) > 0 Then
                    ' Insert succeeded
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            ' We failed to update the table
            Return False
        End Try
    End Function

End Module
