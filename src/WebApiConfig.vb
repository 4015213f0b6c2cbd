' Makes Web API answer in XML only and registers attribute routes plus a conventional
' controller/id route.
Imports System.Web.Http
Imports System.Net.Http.Formatting

Public Module WebApiConfig
    Public Sub Register(ByVal config As HttpConfiguration)

        ' The formatters are changed on the global configuration rather than on config.
        GlobalConfiguration.Configuration.Formatters.XmlFormatter.UseXmlSerializer = True
        GlobalConfiguration.Configuration.Formatters.Remove(GlobalConfiguration.Configuration.Formatters.JsonFormatter)

        ' Web API routes
        config.MapHttpAttributeRoutes()

        config.Routes.MapHttpRoute(
            name:="DefaultApi",
            routeTemplate:="api/{controller}/{id}",
            defaults:=New With {.id = RouteParameter.Optional}
        )
    End Sub
End Module
