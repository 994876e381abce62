Imports Newtonsoft.Json

Public Class WebApiTests
    ''' <summary>
    ''' Replaces the shared live data with three sites, RD, RA and RL in that order, each built with
    ''' CreateNullData, so both tests see the same list whatever ran before.
    ''' </summary>
    Private Shared Sub UsePlaceholderSites()
        Program.LiveData.Clear()
        For Each Site In {"RD", "RA", "RL"}
            Program.LiveData.Add(New teltevel_data With {.Lokalitet = Site, .Biogas = CreateNullData()})
        Next
    End Sub

    ''' <summary>
    ''' Polls every 100 ms until the URL answers; after ten seconds the catch filter stops matching
    ''' and the last failure reaches the caller.
    ''' </summary>
    Private Shared Function FirstAnswer(Client As Net.Http.HttpClient, Url As String) As String
        Dim Deadline = Now.AddSeconds(10)
        Do
            Try
                Return Client.GetStringAsync(Url).Result
            Catch When Now < Deadline
                Threading.Thread.Sleep(100)
            End Try
        Loop
    End Function

    <Fact>
    Public Sub SelfHostServesAllSitesAndOneSiteMatchedCaseInsensitively()
        UsePlaceholderSites()
        Dim BaseAddress = "http://localhost:" & FreePort()
        Using Server As New Web.Http.SelfHost.HttpSelfHostServer(Startup.WebConfiguration(BaseAddress)), Client As New Net.Http.HttpClient
            ' Opened as Program.Main does: under Mono the task of OpenAsync can fault while the listener still opens.
            Server.OpenAsync()
            ' Only this first request retries, because the server was opened without waiting and
            ' may not be listening yet.
            Dim All = JsonConvert.DeserializeObject(Of List(Of teltevel_data))(FirstAnswer(Client, BaseAddress & "/biofoslive"))
            Assert.Equal({"RD", "RA", "RL"}, All.Select(Function(Site) Site.Lokalitet))
            Assert.Equal("-", All(0).Biogas.Flowdata)
            ' Lowercase "rl" still finds RL.
            Assert.Equal("RL", JsonConvert.DeserializeObject(Of teltevel_data)(Client.GetStringAsync(BaseAddress & "/biofoslive/lokalitet/rl").Result).Lokalitet)
            ' An unknown site gives a JSON null body, not an error.
            Assert.Equal("null", Client.GetStringAsync(BaseAddress & "/biofoslive/lokalitet/XX").Result)
        End Using
    End Sub

    <Fact>
    Public Sub IisRouteTableSendsBothUrlsToTheTestController()
        UsePlaceholderSites()
        Dim Config As New Web.Http.HttpConfiguration
        WebApiConfig.Register(Config)
        Config.EnsureInitialized()
        ' With the HttpServer as the client's handler, requests run through the Web API pipeline
        ' in memory, so no port is opened.
        Using Client As New Net.Http.HttpClient(New Web.Http.HttpServer(Config))
            Assert.Equal(3, JsonConvert.DeserializeObject(Of List(Of teltevel_data))(Client.GetStringAsync("http://localhost/biofoslive").Result).Count)
            Assert.Equal("RA", JsonConvert.DeserializeObject(Of teltevel_data)(Client.GetStringAsync("http://localhost/biofoslive/lokalitet/Ra").Result).Lokalitet)
        End Using
    End Sub
End Class
