' Holds a fine payment request and its result, and loads one user's paid invoice as an InvoiceData
' with a list of its items. getInvoice runs one parameterized query that joins the transaction
' rows to item, title, payment type and member tables, filtered by both invoice id and user id.
' Header fields come from the first row, each row becomes an invBook, and the total is the sum of
' all rows. With no rows the method returns Nothing, and errors are only logged.
Imports OracleClient = Oracle.ManagedDataAccess.Client

Public Class PayResult
    Public result As Boolean
    Public msg As String
    Public InvoiceID As String


End Class

Public Class PayFine
    Public amountPay As Decimal
    Public cpid As String = "1" ' ไม่กำหนดค่าก็ใส่ 1
    Public Refdocid As String ' loantransacid
End Class

Public Class Invoice
    Public Function getInvoice(userid As String, invoiceid As String, Optional format As Boolean = False) As InvoiceData
        Dim dt As DataTable
        Dim result As InvoiceData
        ' The invoice column moves the id's characters 6–7 to the front, then a slash, then
        ' characters 1–5, so "ABCDEFG" becomes "FG/ABCDE".
        Dim sql = "select invoiceid, SUBSTR(f.invoiceid,6,2)||'/'||SUBSTR(f.invoiceid,1,5) invoice, t.cpname paymenttype
,transacdate, transactime 
,i.callno, i.barcode , b.title , f.realpaymoney 
,m.fnamethai || ' ' || m.lnamethai patronname
from lib_cirtransac f  
join lib_circulation c on f.cirid = c.cirid
left join lib_item i on c.itemid = i.itemid 
left join lib_bibinfo b on i.bibid= b.bibid
left join lib_cirpaymenttype t on f.cpid = t.cpid
left join lib_ptuser u on f.userid= u.userid
left join lib_ptmember m on u.memberid = m.memberid 
where f.invoiceid = :invoiceid 
and f.userid = :userid "

        Try
            Dim db As New db
            dt = db.GetDatatable(sql, New SQLParam(":invoiceid", invoiceid, OracleClient.OracleDbType.Varchar2, 100), New SQLParam(":userid", userid, OracleClient.OracleDbType.Varchar2, 100))
            ' Zero rows or a Nothing table leave result as Nothing, which the caller receives.
            If Not IsNothing(dt) AndAlso dt.Rows.Count > 0 Then
                result = New InvoiceData
                result.invoiceid = dt.Rows(0)("invoiceid").ToString
                result.invoice = dt.Rows(0)("invoice").ToString
                ' The sum of the rows' amounts. A null amount throws here and falls into the catch.
                result.total = CStr(dt.AsEnumerable().Sum(Function(r) CDec(r("realpaymoney"))))
                result.paydate = dt.Rows(0)("transacdate").ToString
                result.paytime = dt.Rows(0)("transactime").ToString
                result.paymenttype = dt.Rows(0)("paymenttype").ToString

                Dim lbook As New List(Of invBook)
                For Each r As DataRow In dt.Rows
                    ' amount keeps each row's raw text, while total above is computed through
                    ' CDec.
                    Dim bk As New invBook With {.title = r("title").ToString, .barcode = r("barcode").ToString, .amount = r("realpaymoney").ToString, .callno = r("callno").ToString}
                    lbook.Add(bk)
                Next
                result.booklist = lbook
            End If
        Catch ex As Exception
            ' An exception after result was created returns the partly filled object, not Nothing.
            _log.Log("getInvoice: " & ex.Message)
        End Try

        Return result
    End Function
End Class

Public Class InvoiceData
    Public invoiceid As String = ""
    Public invoice As String = ""
    Public booklist As List(Of invBook)
    Public total As String = ""
    Public paydate As String = ""
    Public paytime As String = ""
    Public paymenttype As String = ""
End Class

Public Class invBook
    Public title As String
    Public barcode As String
    Public callno As String
    Public amount As String
End Class
