Imports System.Net
Imports System.Net.Http.Formatting
Imports System.Web.Http

Namespace Controllers
    <APIAuthorize>
    Public Class AcqSuggestionEDBController
        Inherits ApiController
        ''' <summary>
        ''' Same form reading as AcqSuggestionController.PostValue, but the route id goes in the
        ''' fifth argument and success is signalled by an empty result string; any other text
        ''' returned by InsertEDBSuggestion gives 501 Not Implemented.
        ''' </summary>
        Function PostValue(id As Integer, <FromBody> value As FormDataCollection) As IHttpActionResult
            Dim result As String
            Dim Title As String = value.Get("title")
            Dim Author As String = value.Get("author")
            Dim vdid As String = value.Get("vdid")
            Dim Prices As String = value.Get("prices")
            Dim Reason As String = value.Get("reason")
            Dim A As New Acquisition
            result = A.InsertEDBSuggestion(Title, Author, vdid, "", id, Reason)
            If result = "" Then
                Return Ok()
            Else
                Return StatusCode(HttpStatusCode.NotImplemented)
            End If
        End Function
    End Class
End Namespace
