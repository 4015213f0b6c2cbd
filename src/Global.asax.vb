' At application start, registers the Web API configuration through WebApiConfig.Register and
' writes a startup entry to the log file.
Imports System.Web.Http

Public Class Global_asax
    Inherits System.Web.HttpApplication

    Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)

        ' Fires when the application is started
        GlobalConfiguration.Configure(AddressOf WebApiConfig.Register)
        Constants.WriteLogFile(" ----------- API Service Started")
    End Sub


End Class
