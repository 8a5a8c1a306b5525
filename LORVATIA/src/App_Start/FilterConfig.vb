Imports System.Web.Mvc

Public Module FilterConfig
    Public Sub RegisterGlobalFilters(ByVal filters As GlobalFilterCollection)
        ' Registered globally, so HandleError applies to every MVC controller action.
        filters.Add(New HandleErrorAttribute())
    End Sub
End Module
