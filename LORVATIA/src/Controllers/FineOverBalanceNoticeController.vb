Imports System.Data
Imports System.Web.Http
Imports System.Web.Http.Results

Namespace Controllers
    <APIAuthorize>
    Public Class FineOverBalanceNoticeController
        Inherits ApiController
        ''' <summary>
        ''' Always answers 200 with a one-row table. The flag is the text "true" only when the
        ''' CirPartDeposit setting is on and getLowerDepositNotice returns more than zero; for
        ''' example, 150 gives ("true", "150").
        ''' </summary>
        Function GetValue(ByVal id As Integer) As IHttpActionResult
            Dim c As New Circulation
            Dim dt As New DataTable
            dt.Columns.Add("flaguseinsure")
            dt.Columns.Add("amoutover")
            ' With the setting off, getLowerDepositNotice is never called and the row is ("false",
            ' "0").
            If getParameterbool("CirPartDeposit") Then
                Dim fineamount As Decimal = c.getLowerDepositNotice(id)
                If fineamount > 0 Then
                    dt.Rows.Add("true", fineamount)
                Else
                    dt.Rows.Add("false", "0")
                End If

            Else
                dt.Rows.Add("false", "0")
            End If
            Return Ok(dt)
        End Function
    End Class
End Namespace
