Imports System.Web.Http
Imports System.Web.Mvc
Imports System.Web.Routing

Public Class WebApiApplication
    Inherits System.Web.HttpApplication

    ''' <summary>
    ''' Runs once at application start. Web API configuration is applied through
    ''' GlobalConfiguration.Configure before MVC's filters, routes and bundles are registered.
    ''' </summary>
    Sub Application_Start()
        AreaRegistration.RegisterAllAreas()
        GlobalConfiguration.Configure(AddressOf WebApiConfig.Register)
        FilterConfig.RegisterGlobalFilters(GlobalFilters.Filters)
        RouteConfig.RegisterRoutes(RouteTable.Routes)
        BundleConfig.RegisterBundles(Web.Optimization.BundleTable.Bundles)
    End Sub
End Class
