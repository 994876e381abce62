' Registers Web API routing: attribute routes first, then two convention routes that send
' "biofoslive" and "biofoslive/lokalitet/{lokalitet}" to the Test controller.
Imports System.Web.Http
Public Module WebApiConfig
    Public Sub Register(ByVal config As HttpConfiguration)
        ' Web API configuration and services

        ' Web API routes
        config.MapHttpAttributeRoutes()

        config.Routes.MapHttpRoute(
            name:="LornetraLive",
            routeTemplate:="biofoslive",
            defaults:=New With {.symbol = RouteParameter.Optional, .controller = "Test"}
        )
        ' The lokalitet segment has no default, so this route only matches when it is present.
        config.Routes.MapHttpRoute(
            name:="LornetraLiveLokalitet",
            routeTemplate:="biofoslive/lokalitet/{lokalitet}",
            defaults:=New With {.symbol = RouteParameter.Optional, .controller = "Test"}
        )
    End Sub
End Module
