''' <summary>
''' Checks the API configuration's first-start template by writing it and reading it back. Checks
''' how Main reports the two ways the listener can fail to open. Both tests work through the
''' program's shared module state and read what Main prints to the console.
''' </summary>
Public Class ConfigurationTests
    <Fact>
    Public Sub FirstStartTemplateReadsBackAsPort9000WithThreeSites()
        ' A new file under the temp folder, so the template is written fresh rather than over an
        ' earlier configuration.
        Program.ConfigurationFile = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".conf")
        CreateAPIDefaultConfiguration()
        ' Cleared so the asserts see what was read back from the file, not what was left in
        ' memory.
        Program.LornetraApiLiveConfiguration = Nothing
        LoadTelteVelConfiguration(Program.ConfigurationFile)
        Assert.Equal(9000, Program.LornetraApiLiveConfiguration.APIPortListener)
        Assert.Equal({"RD", "RA", "RL"}, Program.LornetraApiLiveConfiguration.Jobs.Select(Function(Site) Site.Lokalitet))
        ' The template leaves all five job ids of every site at zero.
        Assert.All(Program.LornetraApiLiveConfiguration.Jobs, Sub(Site) Assert.Equal({0, 0, 0, 0, 0}, {Site.Biogas.JobId, Site.Indloeb.JobId, Site.Varme.JobId, Site.El.JobId, Site.ElSol.JobId}))
    End Sub

    <Fact>
    Public Sub StartWritesWhyTheServerDoesNotOpen()
        UseNewDatabase()
        ' Main reads its settings beside the assembly that the runner loads.
        Dim Folder = IO.Path.GetDirectoryName(GetType(teltevel_conf).Assembly.Location), Output As New IO.StringWriter, Saved = Console.Out
        Dim DatabaseFile = IO.Path.Combine(Folder, "LORNETRA-LIVE.conf"), ApiFile = IO.Path.Combine(Folder, "LORNETRA-LIVE-API.conf")
        Using Stream = IO.File.Create(DatabaseFile)
            Call New Xml.Serialization.XmlSerializer(GetType(lornetra_live_configuration)).Serialize(Stream, Program.Configuration)
        End Using
        ' Port 0 lets the system pick a free port; holding it open makes it the port in use for
        ' the second start.
        Dim Busy As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Busy.Start()
        Console.SetOut(Output)
        Try
            ' A port out of range fails before the server opens, and Main returns.
            SaveTelteVelConfiguration(ApiFile, New teltevel_conf With {.APIPortListener = 70000})
            Program.Main()
            Assert.Contains("Error in Main", Output.ToString())

            ' A port in use fails the opening, and Main stays in its loop.
            SaveTelteVelConfiguration(ApiFile, New teltevel_conf With {.APIPortListener = CType(Busy.LocalEndpoint, Net.IPEndPoint).Port})
            ' Run on a background thread because this Main does not return, and a background
            ' thread does not keep the test process alive.
            Call New Threading.Thread(AddressOf Program.Main) With {.IsBackground = True}.Start()
            WaitFor(Function() Output.ToString().Contains("Error in OpenAsync"), 10)
            Assert.Contains("Error in OpenAsync", Output.ToString())
        Finally
            Console.SetOut(Saved)
            Busy.Stop()
            IO.File.Delete(DatabaseFile)
            IO.File.Delete(ApiFile)
            ' The timer Main started would otherwise keep firing into later tests, which share
            ' this module state.
            Program.TelteVelTimer?.Dispose()
            Program.TelteVelTimer = Nothing
        End Try
    End Sub
End Class
