Imports System.Web.Http

Namespace Controllers
    <APIAuthorize>
    Public Class NDDLibraryContactController
        Inherits System.Web.Http.ApiController
        ''' <summary>
        ''' Returns the stored parameter NDDContact as a plain string with 200; an empty value is
        ''' not mapped to 204.
        ''' </summary>
        Function GetValue() As IHttpActionResult
            Dim text As String
            text = GlobalVar.getParameter("NDDContact")
            Return Ok(text)
        End Function

    End Class
End Namespace
