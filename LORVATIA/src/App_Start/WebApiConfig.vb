Imports System.Web.Http
Imports System.Web.Http.Description
Imports LORVATIA.Areas.HelpPage

Public Module WebApiConfig
    Public Sub Register(ByVal config As HttpConfiguration)
        config.MapHttpAttributeRoutes()

        ' Example: api/books/12 picks BooksController with id 12; api/books alone also matches,
        ' since id is optional.
        config.Routes.MapHttpRoute(
            name:="DefaultApi",
            routeTemplate:="api/{controller}/{id}",
            defaults:=New With {.id = RouteParameter.Optional}
        )

        ' The XML documentation file the build writes beside the assembly.
        Dim asm = GetType(WebApiConfig).Assembly
        ' CodeBase gives the assembly's original folder, which under ASP.NET shadow copying
        ' differs from where Location points.
        Dim docPath As String = IO.Path.Combine(IO.Path.GetDirectoryName(New Uri(asm.CodeBase).LocalPath), asm.GetName().Name & ".xml")
        If IO.File.Exists(docPath) Then
            ' Without the file, help pages keep whatever provider is already configured.
            config.Services.Replace(GetType(IDocumentationProvider), New XmlDocumentationProvider(docPath))
        End If
    End Sub
End Module
