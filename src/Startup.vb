Imports System.Web.Http

Module Startup

    Public SelfHostConfiguration As HttpConfiguration, AppPath As String

    Public Function WebConfiguration(BaseURI As String) As System.Web.Http.SelfHost.HttpSelfHostConfiguration
        Try
            ' Under Mono each waiting receive holds a pool thread; the default of 100 per processor
            ' starves the pool within two minutes, and the server stops answering.
            SelfHostConfiguration = New Web.Http.SelfHost.HttpSelfHostConfiguration(BaseURI) With {.MaxConcurrentRequests = 4}
            ' Both routes go to the Test controller. The second route takes the site code from the
            ' path, as in /biofoslive/lokalitet/RD.
            SelfHostConfiguration.Routes.MapHttpRoute("LornetraLive", "biofoslive", New With {.symbol = RouteParameter.Optional, .controller = "Test"})
            SelfHostConfiguration.Routes.MapHttpRoute("LornetraLiveLokalitet", "biofoslive/lokalitet/{lokalitet}", New With {.symbol = RouteParameter.Optional, .controller = "Test"})
            Return SelfHostConfiguration
        Catch ex As Exception
            Console.WriteLine("Error in WebConfiguration " & ex.Message)
        End Try
    End Function
End Module
