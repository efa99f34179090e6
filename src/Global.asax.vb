Imports System.Web.Mvc
Imports System.Web.Routing

''' <summary>
''' Starts the site: registers the default route {controller}/{action}/{id}, with Home/Index as
''' the start page.
''' </summary>
Public Class MvcApplication
    Inherits System.Web.HttpApplication

    Protected Sub Application_Start()
        RouteTable.Routes.IgnoreRoute("{resource}.axd/{*pathInfo}")
        RouteTable.Routes.MapRoute(
            name:="Default",
            url:="{controller}/{action}/{id}",
            defaults:=New With {.controller = "Home", .action = "Index", .id = UrlParameter.Optional}
        )
    End Sub
End Class
