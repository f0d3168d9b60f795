' Registers areas and routes once at application start, and marks every response as non-cacheable
' at the start of each request.
Imports System.Web
Imports System.Web.Mvc
Imports System.Web.Routing

Partial Public Class MvcApplication
    Inherits System.Web.HttpApplication

    Sub Application_Start()
        AreaRegistration.RegisterAllAreas()
        RegisterRoutes(RouteTable.Routes)
    End Sub

    Sub Application_BeginRequest(ByVal sender As Object, ByVal e As EventArgs)
        Response.Cache.SetCacheability(HttpCacheability.NoCache)
    End Sub

End Class
