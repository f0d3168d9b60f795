Imports System.Web.Mvc
Imports System.Web.Routing

Partial Public Class MvcApplication

    ''' <summary>
    ''' An empty URL goes to Home/Entry, the form's first page, and id may be omitted.
    ''' </summary>
    Shared Sub RegisterRoutes(ByVal routes As RouteCollection)
        routes.IgnoreRoute("{resource}.axd/{*pathInfo}")

        routes.MapRoute( _
            "Default", _
            "{controller}/{action}/{id}", _
            New With {.controller = "Home", .action = "Entry", .id = UrlParameter.Optional} _
        )
    End Sub

End Class
