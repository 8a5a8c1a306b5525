Imports System.Web.Http
Namespace Controllers
    <APIAuthorize>
Public Class GetBalanceController
    Inherits System.Web.Http.ApiController

    ''' <summary>
    ''' Returns a one-row table. When the CirPartDeposit parameter is off, the deposit lookup is
    ''' skipped, flaguseinsure is "false" and currentdeposit is left empty.
    ''' </summary>
    Function GetValue(id As Integer) As IHttpActionResult
        Dim oCirculation As New Circulation
        Dim dtResult As New DataTable
        dtResult.Columns.Add("flaguseinsure")
        dtResult.Columns.Add("currentdeposit")
        If GlobalVar.getParameterbool("CirPartDeposit") Then
            dtResult.Rows.Add("true", oCirculation.getCurrentDeposit(id))
        Else
            dtResult.Rows.Add("false", "")
        End If
        Return Ok(dtResult)
    End Function


End Class
End Namespace
