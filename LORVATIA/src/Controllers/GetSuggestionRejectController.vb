Imports System.Data
Imports System.Net
Imports System.Web.Http
Imports System.Web.Http.Results

Namespace Controllers
    <APIAuthorize>
    Public Class GetSuggestionRejectController
        Inherits ApiController

        ''' <summary>
        ''' Rejected suggestions for the id come back behind a Counts table. Zero rows gives 204, so
        ''' a 200 always carries num of 1 or more.
        ''' </summary>
        Function GetSuggestionReject(ByVal id As Integer) As IHttpActionResult
            Dim acq As New Acquisition
            Dim ds As New DataSet
            Dim dtCount As New DataTable("Counts")
            dtCount.Columns.Add("num")
            Dim dt As DataTable
            dt = acq.GetSuggestionReject(id)
            dtCount.Rows.Add(dt.Rows.Count.ToString)
            ds.Tables.Add(dtCount)


            ' Copied because Tables.Add throws for a table that is already in a DataSet.
            ds.Tables.Add(dt.Copy)
            If dt.Rows.Count = 0 Then
                Return StatusCode(HttpStatusCode.NoContent)
            End If

            Return Ok(ds)
        End Function
    End Class
End Namespace
