Public Class Fine

    ''' <summary>
    ''' Fine payments of the patron (LIB_CIRTRANSAC), the newest first, with the item paid for.
    ''' The invoice column moves characters 6-7 before 1-5, as on the invoice.
    ''' </summary>
    Public Shared Function GetPayHistory(ByVal userid As String) As DataTable
        Dim strSQL As String = "select f.invoiceid, SUBSTR(f.invoiceid,6,2)||'/'||SUBSTR(f.invoiceid,1,5) invoice, t.cpname paymenttype, "
        strSQL &= " f.transacdate, f.transactime, i.barcode, b.title, i.callno, f.realpaymoney "
        strSQL &= " from lib_cirtransac f left join lib_circulation c on f.cirid = c.cirid "
        strSQL &= " left join lib_item i on c.itemid = i.itemid left join lib_bibinfo b on i.bibid = b.bibid "
        strSQL &= " left join lib_cirpaymenttype t on f.cpid = t.cpid "
        strSQL &= " where f.userid = :userid order by f.transacdate desc, f.transactime desc, f.invoiceid"
        Return GetRowsOrEmpty("GetPayHistory", strSQL, New SQLParam(":userid", userid, OracleDbType.Varchar2, 100))
    End Function

End Class
