''' <summary>
''' Main reads two XML settings files beside the executable: one holds the HTTP port and the
''' per-location job thresholds, the other holds the database login. When both load, Main opens a
''' shared database connection, reads the job rows and starts a scheduler for each active job. It
''' then starts a repeating data timer and a self-hosted HTTP server, which it keeps alive with an
''' endless sleep loop. Scheduled jobs do not use the shared connection; UseOwnDBConnection gives
''' each scheduled run a short-lived connection of its own.
''' </summary>
Module Program

    ''' <summary>
    ''' TelteVelSQLConnection is only assigned once Configuration has loaded. TelteVelTimer is held
    ''' in a field so that the running timer stays referenced.
    ''' </summary>
    Public LornetraApiLiveConfiguration As teltevel_conf, TelteVelSQLConnection As SqlConnectionClass, Configuration As lornetra_live_configuration, ConfigurationFile As String, LornetraLiveConfigurationFile As String, TelteVelTimer As Threading.Timer
    ''' <summary>
    ''' Kept when the configured port is 1024 or lower.
    ''' </summary>
    Public BaseAddress As String = "http://localhost:9000"
    Public LiveData As New List(Of teltevel_data)
    ''' <summary>
    ''' InitLornetraLiveSchedulers replaces this whole list with the rows read from the database.
    ''' </summary>
    Public LornetraLiveJobs As New List(Of lornetra_live_job)
    ''' <summary>
    ''' The Main function is the first function to be called at start (exactly like Public Shared Sub Main() in C#)
    ''' </summary>
    Sub Main()
        ' Startup order: API settings file, then database settings file, then connection, timer
        ' and HTTP server. When LORNETRA-LIVE-API.conf is missing, only a template is written and
        ' Main returns, so a second start is needed after editing it.
        Try
            ' AppPath is declared in Startup, and both settings files are looked up in the folder
            ' that holds the assembly.
            AppPath = Reflection.Assembly.GetExecutingAssembly.Location
            ConfigurationFile = IO.Path.GetDirectoryName(AppPath) & "\LORNETRA-LIVE-API.conf"
            LornetraLiveConfigurationFile = IO.Path.GetDirectoryName(AppPath) & "\LORNETRA-LIVE.conf"
            If Not IO.File.Exists(ConfigurationFile) Then
                CreateAPIDefaultConfiguration()
                '' lav default config filen.
            Else
                ' Without LORNETRA-LIVE.conf nothing runs, not even the HTTP listener.
                If IO.File.Exists(LornetraLiveConfigurationFile) Then
                    ' On a missing or malformed file the error is printed and Configuration stays
                    ' Nothing, so the database steps below are skipped.
                    LoadLornetraLiveConfiguration(LornetraLiveConfigurationFile)
                    ' The connection is only created when the database settings deserialized.
                    ' Otherwise TelteVelSQLConnection stays Nothing.
                    If Not IsNothing(Configuration) Then
                        TelteVelSQLConnection = ConnectToDB()
                        ' Add Events
                        AddHandler TelteVelSQLConnection.InfoMessage, AddressOf WriteErrorMessageFromSQLConnectionClass
                        ' Runs after the shared connection exists, because the job rows are read
                        ' through TelteVelSQLConnection.
                        InitLornetraLiveSchedulers()
                    End If
                    ' If this file fails to deserialize, LornetraApiLiveConfiguration stays
                    ' Nothing and Main ends without starting the timer or the server.
                    LoadTelteVelConfiguration(ConfigurationFile)
                    If Not IsNothing(LornetraApiLiveConfiguration) Then
                        If LornetraApiLiveConfiguration.APIPortListener > 1024 Then
                            BaseAddress = "http://localhost:" & LornetraApiLiveConfiguration.APIPortListener
                        Else
                            BaseAddress = "http://localhost:" & 9000
                        End If
                        ' The timer starts before the server opens, and its first fetch runs
                        ' synchronously inside this call.
                        InitTelteVelTimer()
                        Using server As New Web.Http.SelfHost.HttpSelfHostServer(Startup.WebConfiguration(BaseAddress))
                            ' Under Mono the task of OpenAsync can fault while the listener still opens, so a
                            ' fault is written out and the loop goes on.
                            server.OpenAsync().ContinueWith(Sub(Opening) Console.WriteLine("Error in OpenAsync " & Opening.Exception.InnerException.Message), Threading.Tasks.TaskContinuationOptions.OnlyOnFaulted)
                            ' The loop never exits, so Main and the process stay alive and the
                            ' Using block never disposes the server during normal running.
                            Do
                                Threading.Thread.Sleep(3000)
                            Loop
                        End Using
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any startup exception ends Main after this message.
            Console.WriteLine("Error in Main " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Handler for SqlConnectionClass.InfoMessage, which prefixes each message with the current
    ''' local time; a failing console write is ignored.
    ''' </summary>
    Public Sub WriteErrorMessageFromSQLConnectionClass(Message As String)
        Try
            Console.WriteLine(DateTime.Now.ToString & " SQLConnectionClassMessage : " & Message)
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Starts a scheduler for each active job in table Jobs. LornetraLiveJobs holds them, so their
    ''' timers stay referenced.
    ''' </summary>
    Public Sub InitLornetraLiveSchedulers()
        ' One exception ends the whole loop, so any jobs after a failing one get no scheduler, and
        ' nothing is reported.
        Try
            LornetraLiveJobs = getLornetraLiveJobs(TelteVelSQLConnection)
            For Each Job As lornetra_live_job In LornetraLiveJobs
                ' Inactive jobs stay in the list with no Scheduler.
                If Job.Active Then
                    Job.Scheduler = New lornetra_live_Scheduler
                    ' Each For Each iteration has its own Job variable in VB, so each handler runs
                    ' its own job. The JobID argument raised by the scheduler is not used here.
                    AddHandler Job.Scheduler.ScheduleTrigger, Sub(JobID) UseOwnDBConnection(Sub(JobSQLConnection) DoJobByJobID(Job, JobSQLConnection))
                    ' The history entry is keyed by the JobID the scheduler raises, and Status is
                    ' not stored.
                    AddHandler Job.Scheduler.AddHistoryMessage, Sub(JobID, Status, Message) UseOwnDBConnection(Sub(JobSQLConnection) AddMessageToHistory(JobID, Message, JobSQLConnection))
                    ' The handlers are attached first, so any trigger raised during InitScheduler
                    ' already reaches them.
                    Job.Scheduler.InitScheduler(Job.JobID, Job.Resolution, Job.Interval, Job.Offset)
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Scheduled runs fire on timer threads and can overlap, so each gets a connection of its own.
    ''' </summary>
    Public Sub UseOwnDBConnection(ByVal Work As Action(Of SqlConnectionClass))
        ' If Init fails, Work is skipped, but Close still runs on the unopened connection.
        Dim JobSQLConnection As SqlConnectionClass = ConnectToDB()
        If JobSQLConnection.Init Then Work(JobSQLConnection)
        JobSQLConnection.Close()
    End Sub

    Public Sub InitTelteVelTimer()
        Try
            ' The guard stops a second call from creating a second timer.
            If IsNothing(TelteVelTimer) Then
                Dim TimerTick As Threading.TimerCallback = Sub() TelteVelDataGetter()
                ' The first fetch runs now on the calling thread. The timer then fires 5000 ms
                ' later and every 60000 ms after that, at 5 s, 65 s, 125 s and so on. A fetch
                ' longer than 60 s can overlap the next tick.
                TelteVelDataGetter()
                TelteVelTimer = New Threading.Timer(TimerTick, Nothing, 5000, 60000)
            End If
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Builds a template with three locations, RD, RA and RL, each holding five zero-threshold
    ''' jobs, and writes it to ConfigurationFile.
    ''' </summary>
    Public Sub CreateAPIDefaultConfiguration()
        Dim TelteVelSetting As teltevel_conf, JobConfiguration As teltevel_job_conf, DefaultJob As teltevel_job, DefaultJob2 As teltevel_job, JobConfiguration2 As teltevel_job_conf, JobConfiguration3 As teltevel_job_conf
        Try
            TelteVelSetting = New teltevel_conf
            ' This matches the 9000 fallback in BaseAddress, and it passes the over-1024 check in
            ' Main.
            TelteVelSetting.APIPortListener = 9000
            '// Lokalitet
            JobConfiguration = New teltevel_job_conf

            ' Biogas
            DefaultJob = CreateNullLiveApiJob()
            ' Indløb
            DefaultJob2 = CreateNullLiveApiJob()
            ' Varme
            Dim DefaultJob3 = CreateNullLiveApiJob()
            ' El
            Dim DefaultJob4 = CreateNullLiveApiJob()
            ' ElSol
            Dim DefaultJob5 = CreateNullLiveApiJob()

            JobConfiguration.Lokalitet = "RD"
            JobConfiguration.Biogas = DefaultJob
            JobConfiguration.Indloeb = DefaultJob2
            JobConfiguration.Varme = DefaultJob3
            JobConfiguration.El = DefaultJob4
            JobConfiguration.ElSol = DefaultJob5

            JobConfiguration2 = New teltevel_job_conf

            ' Biogas
            CreateNullLiveApiJob()
            ' Indløb
            CreateNullLiveApiJob()
            ' Varme
            CreateNullLiveApiJob()
            ' El
            CreateNullLiveApiJob()
            ' ElSol
            CreateNullLiveApiJob()

            ' RA points at the same five job objects as RD. XmlSerializer writes each reference as
            ' its own element, so the file holds three separate copies.
            JobConfiguration2.Lokalitet = "RA"
            JobConfiguration2.Biogas = DefaultJob
            JobConfiguration2.Indloeb = DefaultJob2
            JobConfiguration2.Varme = DefaultJob3
            JobConfiguration2.El = DefaultJob4
            JobConfiguration2.ElSol = DefaultJob5


            JobConfiguration3 = New teltevel_job_conf

            ' Biogas
            CreateNullLiveApiJob()
            ' Indløb
            CreateNullLiveApiJob()
            ' Varme
            CreateNullLiveApiJob()
            ' El
            CreateNullLiveApiJob()
            ' ElSol
            CreateNullLiveApiJob()

            JobConfiguration3.Lokalitet = "RL"
            JobConfiguration3.Biogas = DefaultJob
            JobConfiguration3.Indloeb = DefaultJob2
            JobConfiguration3.Varme = DefaultJob3
            JobConfiguration3.El = DefaultJob4
            JobConfiguration3.ElSol = DefaultJob5

            ' The locations appear in the file in this order: RD, RA, RL.
            TelteVelSetting.Jobs.Add(JobConfiguration)
            TelteVelSetting.Jobs.Add(JobConfiguration2)
            TelteVelSetting.Jobs.Add(JobConfiguration3)

            ' The save returns False for an empty path, for settings of Nothing, or for any write
            ' error.
            If Not SaveTelteVelConfiguration(ConfigurationFile, TelteVelSetting) Then Console.WriteLine("Error in CreateAPIDefaultConfiguration, could not write " & ConfigurationFile)
        Catch ex As Exception
            Console.WriteLine("Error in CreateAPIDefaultConfiguration " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Every threshold is 0, JobId is 0 and enhed is empty; a loaded file overrides these values.
    ''' </summary>
    Public Function CreateNullLiveApiJob() As teltevel_job
        Dim NullLiveApiJob As teltevel_job = Nothing
        Try
            NullLiveApiJob = New teltevel_job With {
                .enhed = "",
                .JobId = 0,
                .ThresholdGreenHigh = 0,
                .ThresholdGreenLow = 0,
                .ThresholdOrangeHigh = 0,
                .ThresholdOrangeLow = 0,
                .ThresholdRedHigh = 0,
                .ThresholdRedLow = 0
            }
        Catch ex As Exception

        End Try
        ' The result is Nothing only if the initializer threw.
        Return NullLiveApiJob
    End Function

    ''' <summary>
    ''' A missing file changes nothing. A malformed file prints an error and leaves Configuration as
    ''' it was.
    ''' </summary>
    Public Sub LoadLornetraLiveConfiguration(ByRef mypath As String)
        Try
            If IO.File.Exists(mypath) Then
                Dim serializer As New Xml.Serialization.XmlSerializer(GetType(lornetra_live_configuration))
                Using stream As New IO.FileStream(mypath, IO.FileMode.Open)
                    ' Deserialize returns Object, and the assignment relies on an implicit
                    ' narrowing conversion.
                    Configuration = serializer.Deserialize(stream)
                End Using
                serializer = Nothing
            End If
        Catch ex As Exception
            Console.WriteLine("Error in LoadConfiguration " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The object is assigned before the job count is printed. If Jobs is Nothing, the count throws
    ''' and an error is printed, but the loaded configuration is still kept.
    ''' </summary>
    Public Sub LoadTelteVelConfiguration(ByRef mypath As String)
        Try
            If IO.File.Exists(mypath) Then
                Dim serializer As New Xml.Serialization.XmlSerializer(GetType(teltevel_conf))
                Using stream As New IO.FileStream(mypath, IO.FileMode.Open)
                    LornetraApiLiveConfiguration = serializer.Deserialize(stream)
                End Using
                serializer = Nothing

                Console.WriteLine("Loaded " & LornetraApiLiveConfiguration.Jobs.Count & " Jobs")
            End If
        Catch ex As Exception
            Console.WriteLine("Error in LoadTelteVelConfiguration " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The result stays False, the function's default value, unless Serialize completes.
    ''' FileMode.Create truncates an existing file before writing.
    ''' </summary>
    Public Function SaveTelteVelConfiguration(ByRef mypath As String, ByRef mySettings As teltevel_conf) As Boolean
        Try
            If String.IsNullOrEmpty(mypath) = False And IsNothing(mySettings) = False Then
                Dim serializer As New Xml.Serialization.XmlSerializer(GetType(teltevel_conf))
                Using stream As New IO.FileStream(mypath, IO.FileMode.Create, IO.FileAccess.ReadWrite)
                    serializer.Serialize(stream, mySettings)
                    SaveTelteVelConfiguration = True
                End Using
            End If
        Catch ex As Exception
            ' This also turns True back into False when closing the stream throws after the write.
            SaveTelteVelConfiguration = False
        Finally

        End Try
    End Function

End Module
