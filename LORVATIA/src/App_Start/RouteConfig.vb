Imports System.Web.Routing

Public Module RouteConfig
    Public Sub RegisterRoutes(ByVal routes As RouteCollection)
        ' Requests for .axd handler resources bypass routing and reach their handlers directly.
        routes.Ignore("{resource}.axd/{*pathInfo}")
    End Sub
End Module
