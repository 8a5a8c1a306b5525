Imports System.Net.Http.Formatting
Imports System.Web.Http
Namespace Controllers
    <APIAuthorize>
    Public Class NDDMemberAddressController
        Inherits System.Web.Http.ApiController


        ''' <summary>
        ''' Returns the contact-address table for the member id, or 204 when GetContactAddress finds
        ''' no rows.
        ''' </summary>
        Function GetValue(id As Integer) As IHttpActionResult
            Dim dt As New DataTable
            Dim pf As New PatronInfo
            dt = pf.GetContactAddress(id)
            If dt.Rows.Count = 0 Then
                Return StatusCode(Net.HttpStatusCode.NoContent)
            Else
                Return Ok(dt)
            End If
        End Function
        Function PostValue(id As Integer, <FromBody()> ByVal value As FormDataCollection) As IHttpActionResult

            ' Fields absent from the form come back from FormDataCollection.Get as Nothing and are
            ' stored in the contact as such.
            Dim contact As New SNDDContact
            contact.Userid = id
            contact.ADDRESS = value.Get("address")
            contact.Provinceid = value.Get("provinceid")
            contact.Districtid = value.Get("districtid")
            contact.Postcode = value.Get("postcode")
            contact.Tel = value.Get("tel")
            contact.Email = value.Get("email")
            Dim pf As New PatronInfo
            Dim message As String = pf.UpdateContactAddress(contact)

            ' An empty string from UpdateContactAddress means saved and gives 201 Created; any
            ' other text gives a bare 500, and that text is dropped instead of returned.
            If message = "" Then
                Return StatusCode(Net.HttpStatusCode.Created)
            Else
                Return StatusCode(Net.HttpStatusCode.InternalServerError)
            End If

        End Function
    End Class
End Namespace
