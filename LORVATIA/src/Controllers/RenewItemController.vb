Imports System.Net.Http.Formatting
Imports System.Web.Http

Namespace Controllers
    <APIAuthorize>
    Public Class RenewItemController
        Inherits System.Web.Http.ApiController

        ' POST api/RenewItem/username
        Function PostValue(id As String, <FromBody()> ByVal value As FormDataCollection) As IHttpActionResult
            ' Renews a loan by running a fresh checkout of the same item for the same patron;
            ' every outcome is a 200 with one row of barcode, flag and result, where flag is
            ' "true" or "false".
            Dim userid As String = id
            Dim barcode = value.Get("barcode")
            _log.Log("RenewItem rev userid:" + userid + ", Barcode: " + barcode)
            Dim dt As New DataTable
            dt.Columns.Add("barcode")
            dt.Columns.Add("flag")
            dt.Columns.Add("result")
            ' Unknown barcodes stop here, before any patron is loaded.
            Dim itemid = GetItemID(barcode)
            If itemid = "" Then
                dt.Rows.Add(barcode, "false", "ทรัพยากรบาร์โค้ด " & barcode & " ไม่พบข้อมูลทรัพยากร")
                Return Ok(dt)
            End If
            Dim _p As New CirPatron(userid)
            ' Only an item found among the patron's renewable loans may continue; any other item
            ' is refused with its own message.
            If Not _p.IsItemInCirRenew(itemid) Then
                dt.Rows.Add(barcode, "false", "ยืมต่อทรัพยากรบาร์โค้ด " & barcode & " ไม่สำเร็จ เนื่องจากไม่พบรายการยืม")
                Return Ok(dt)
            End If
            ' CheckBlock fills the patron's block data; only dtHardBlock is tested here, and
            ' throwMessage supplies the reason text.
            _p.CheckBlock(userid)
            If _p.dtHardBlock.Rows.Count > 0 Then
                dt.Rows.Add(barcode, "false", "ยืมต่อทรัพยากรบาร์โค้ด " & barcode & " ไม่สำเร็จ เนื่องจาก" & _p.throwMessage)
                Return Ok(dt)
            End If
            Dim _i As New CirItem(itemid)
            Dim cc As New Circulation
            ' setproperty binds patron and item to the Circulation object and must succeed before
            ' Checkout; its failure text, like Checkout's, comes from cc.throwMessage.
            If Not cc.setproperty(_p, _i) Then
                dt.Rows.Add(barcode, "false", "ยืมต่อทรัพยากรบาร์โค้ด " & barcode & " ไม่สำเร็จ เนื่องจาก" & cc.throwMessage)
                Return Ok(dt)
            Else
                If cc.Checkout() Then

                    ' The last action is recorded as CheckOut, not as a separate renew action,
                    ' because the renewal is itself a checkout.
                    Circulation.Lastaction(userid, Circulation.Ciraction.CheckOut)
                    dt.Rows.Add(barcode, "true", "ทำรายการยืมต่อทรัพยากรบาร์โค้ด " & barcode & " เรียบร้อยแล้ว")
                    ' Only the checkout step writes a result log line; earlier refusals are logged
                    ' only by the entry line above.
                    _log.Log("RenewItem rev Userid:" + userid + ", barcode: " + barcode + "- success")
                    Return Ok(dt)
                Else
                    dt.Rows.Add(barcode, "false", "ยืมต่อทรัพยากรบาร์โค้ด " & barcode & " ไม่สำเร็จ เนื่องจาก" & cc.throwMessage)
                    _log.Log("RenewItem rev Userid:" + userid + ", barcode: " + barcode + "- failed")
                    Return Ok(dt)
                End If
            End If

        End Function
    End Class
End Namespace
