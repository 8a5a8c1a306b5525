Imports System.Net.Http
Imports System.Web.Http
Namespace Controllers
    <APIAuthorize>
    Public Class GroupsumcirController
        Inherits System.Web.Http.ApiController

        ''' <summary>
        ''' Returns, as the 200 body, the boolean that getParameterbool reads for the key grpsumcir;
        ''' no request input is used.
        ''' </summary>
        Function GetValue() As IHttpActionResult
            Return Ok(getParameterbool("grpsumcir"))
        End Function

    End Class
End Namespace
