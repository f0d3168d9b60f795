Imports System.Web.Mvc
Imports System.Web.Routing

Public Class MvcApplication
    Inherits System.Web.HttpApplication

    ''' <summary>
    ''' An empty URL goes to Report/Index, and id may be omitted.
    ''' </summary>
    Shared Sub RegisterRoutes(ByVal routes As RouteCollection)
        ' Keeps .axd handler requests out of controller routing.
        routes.IgnoreRoute("{resource}.axd/{*pathInfo}")

        ' MapRoute は、要求された URL を URL パターンと照合するために、要求の処理時に
        ' このパターンと既定のパラメーター値を使います。

        ' パラメーターのデフォルト値
        '   id = UrlParameter.Optional は、
        '   ID が URL に存在する必要はないことを表します

        routes.MapRoute( _
            "Default", _
            "{controller}/{action}/{id}", _
            New With {.controller = "Report", .action = "Index", .id = UrlParameter.Optional} _
        )


    End Sub

    Sub Application_Start()
        AreaRegistration.RegisterAllAreas()

        ' Runs after area registration so that area routes are matched before Default.
        RegisterRoutes(RouteTable.Routes)
    End Sub
End Class
