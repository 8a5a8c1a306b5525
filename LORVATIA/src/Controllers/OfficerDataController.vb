Imports System.Data
Imports System.Net
Imports System.Web.Http
Imports System.Web.Http.Results

Namespace Controllers
    <APIAuthorize>
    Public Class OfficerDataController
        Inherits ApiController
        ''' <summary>
        ''' สำหรับเรียกข้อมูล officer จาก officer id
        ''' </summary>
        ''' <param name="officerid">officer id</param>
        ''' <remarks>ส่งกลับเป็นข้อมูลในตาราง officer และ Application ที่เกี่ยวข้อง </remarks>
        <HttpGet>
        <Route("api/OfficerData/{officerid}")>
        Function GetValue(ByVal officerid As String) As IHttpActionResult
            Dim dtOfficer As New DataTable
            Dim ds As New DataSet
            Dim ODB As New Officer
            ' No officer row gives 204; otherwise the reply is 200 with the officer table first
            ' and the officer application table second.
            dtOfficer = ODB.OfficerData(officerid)
            If dtOfficer.Rows.Count = 0 Then
                Return StatusCode(HttpStatusCode.NoContent)
            Else
                ds.Tables.Add(dtOfficer.Copy)
                ' Copied because Tables.Add rejects a table that already belongs to a DataSet, and
                ' the copy keeps GetOfficerApplication's own table out of this reply's DataSet.
                Dim dtApp As DataTable = GetOfficerApplication.Copy
                ds.Tables.Add(dtApp)
                Return Ok(ds)
            End If
        End Function
    End Class
End Namespace
