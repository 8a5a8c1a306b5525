Imports System.Net
Imports System.Net.Http.Formatting
Imports System.Web.Http

Namespace Controllers
    <APIAuthorize>
    Public Class AcqSuggestionController
        Inherits ApiController
        ''' <summary>
        ''' Returns a DataSet of two tables, a Counts table with one row holding the row count in
        ''' column num and then a copy of the rows QuerySuggestion found for id; three suggestions
        ''' give num = "3" followed by the three rows.
        ''' </summary>
        Function GetValue(id As Integer) As IHttpActionResult
            Dim A As New Acquisition
            Dim dt As New DataTable
            Dim ds As New DataSet
            Dim dtCount As New DataTable("Counts")
            dtCount.Columns.Add("num")
            dt = A.QuerySuggestion(id.ToString)
            dtCount.Rows.Add(dt.Rows.Count.ToString)
            ds.Tables.Add(dtCount)
            ds.Tables.Add(dt.Copy)
            ' The DataSet is built before this test, so with no rows it is discarded and 204 No
            ' Content is sent instead.
            If dt.Rows.Count = 0 Then
                Return StatusCode(HttpStatusCode.NoContent)
            Else
                Return Ok(ds)
            End If
        End Function
        ''' <summary>
        ''' Form fields are read by name and a missing one comes back as Nothing and is passed on;
        ''' success is only the exact string "true" from InsertSuggestion, and any other result
        ''' becomes 501 Not Implemented.
        ''' </summary>
        Function PostValue(id As Integer, <FromBody> value As FormDataCollection) As IHttpActionResult
            Dim result As String
            Dim Title As String = value.Get("title")
            Dim Author As String = value.Get("author")
            Dim Isn As String = value.Get("isn")
            Dim Prices As String = value.Get("prices")
            Dim amount As String = value.Get("amount")
            Dim Reason As String = value.Get("reason")
            Dim A As New Acquisition
            result = A.InsertSuggestion(id, Title, Author, Isn, Prices, amount, Reason)
            If result = "true" Then
                Return Ok()
            Else
                Return StatusCode(HttpStatusCode.NotImplemented)
            End If
        End Function
    End Class
End Namespace
