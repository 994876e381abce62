Public Class ConfigurationTests
    <Fact>
    Public Sub FirstStartTemplateReadsBackAsPort9000WithThreeSites()
        Program.ConfigurationFile = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".conf")
        CreateAPIDefaultConfiguration()
        Program.LornetraApiLiveConfiguration = Nothing
        LoadTelteVelConfiguration(Program.ConfigurationFile)
        Assert.Equal(9000, Program.LornetraApiLiveConfiguration.APIPortListener)
        Assert.Equal({"RD", "RA", "RL"}, Program.LornetraApiLiveConfiguration.Jobs.Select(Function(Site) Site.Lokalitet))
        Assert.All(Program.LornetraApiLiveConfiguration.Jobs, Sub(Site) Assert.Equal({0, 0, 0, 0, 0}, {Site.Biogas.JobId, Site.Indloeb.JobId, Site.Varme.JobId, Site.El.JobId, Site.ElSol.JobId}))
    End Sub
End Class
