Imports System.Data
Imports System.Web.Http
Imports System.Web.Http.Results

Namespace Controllers
    <APIAuthorize>
    Public Class OpacMemberController
        Inherits ApiController

        ''' <summary>
        ''' Replies 200 with CheckMember's table for the posted username and password even when it
        ''' is empty, unlike the 204 replies elsewhere in these controllers.
        ''' </summary>
        <HttpPost>
        <Route("api/opacLogin")>
        Function opacLogin(<FromBody> user As Userlogin) As IHttpActionResult
            Dim mo As New MemberOPAC
            Dim dt As New DataTable
            dt = mo.CheckMember(user.username, user.password)
            Return Ok(dt)
        End Function

        ''' <summary>
        ''' Returns PatronHistory's table directly, with no Counts table and no 204 for an empty
        ''' history.
        ''' </summary>
        <HttpGet>
        <Route("api/opacMemberHistory/{userid}")>
        Function opacMemberHistory(ByVal userid As String) As IHttpActionResult
            Dim c As New Circulation
            Dim dt As New DataTable
            dt = c.PatronHistory(userid)
            Return Ok(dt)
        End Function

        ''' <summary>
        ''' Same as the history route, but uses PatronBorrow with an empty sort value.
        ''' </summary>
        <HttpGet>
        <Route("api/opacMemberBorrow/{userid}")>
        Function opacMemberBorrow(ByVal userid As String) As IHttpActionResult
            Dim c As New Circulation
            Dim dt As New DataTable
            dt = c.PatronBorrow(userid, "")
            Return Ok(dt)
        End Function

        ''' <summary>
        ''' Sends the list from GetMylist for the given user and bib as is, with a 200 even when it
        ''' is empty.
        ''' </summary>
        <HttpGet>
        <Route("api/opacMemberCollection/{userid}/{bibid}")>
        Function opacMemberCollection(ByVal userid As String, ByVal bibid As String) As IHttpActionResult
            Dim mo As New MemberOPAC
            Dim ml As New List(Of MyCollectionList)
            ml = mo.GetMylist(userid, bibid)

            Return Ok(ml)
        End Function

        ''' <summary>
        ''' Saves the body's BIBID into list MLID with the source "OPAC"; the Note property is not
        ''' read.
        ''' </summary>
        <HttpPut>
        <Route("api/opacMemberCollectionAddBib")>
        Function opacMemberCollectionAddBib(<FromBody> Collection As Collection) As IHttpActionResult
            Dim mo As New MemberOPAC
            Return Ok(mo.SaveMylistBib(Collection.MLID, Collection.BIBID, "OPAC"))
        End Function

        ''' <summary>
        ''' mlid arrives as route text and CInt converts it, so a value that is not a number throws
        ''' before the delete. Note that bibid is passed first, then the converted number.
        ''' </summary>
        <HttpDelete>
        <Route("api/opacMemberCollectionDeleteBib/{mlid}/{bibid}")>
        Function opacMemberCollectionDeleteBib(ByVal mlid As String, ByVal bibid As String) As IHttpActionResult
            Dim mo As New MemberOPAC
            Return Ok(mo.DeleteBibOnMylist(bibid, CInt(mlid)))
        End Function
    End Class
    Public Class Collection
        Public Property MLID As String
        Public Property BIBID As String
        Public Property Note As String
    End Class
    ''' <summary>
    ''' Bound from the login body; only username and password are read here.
    ''' </summary>
    Public Class Userlogin
        Public Property username As String
        Public Property password As String
        Public Property sitname As String
        Public Property locationID As String
    End Class
End Namespace
