Imports System.Net.Http.Formatting
Imports System.Web.Http
Namespace Controllers
    <APIAuthorize>
    Public Class HoldItemController
        Inherits System.Web.Http.ApiController

        ''' <summary>
        ''' Places a hold for the user in the route id on the item whose barcode comes in the form
        ''' body; every outcome, success or not, is a 200 with a one-row result and reason table.
        ''' </summary>
        Function PostValue(id As String, <FromBody()> ByVal value As FormDataCollection) As IHttpActionResult
            Dim userid As String = id
            Dim barcode As String = value.Get("barcode")
            Dim dt As New DataTable
            dt.Columns.Add("result")
            dt.Columns.Add("reason")
            Dim message As String = ""

            ' The barcode is resolved to an internal item id first; an empty id means no such
            ' item, and the request stops before any patron or policy is loaded.
            Dim itemid = GetItemID(barcode)
            If itemid = "" Then
                message &= "ไม่พบข้อมูลทรัพยากร"

                dt.Rows.Add("false", message)

                Return Ok(dt)
            End If
            Dim _i As New CirItem(itemid)
            Dim _p As New CirPatron(userid)
            If IsNothing(_p) Then
                message &= "กรุณาระบุรหัสสมาชิกก่อนทำการยืม"
                dt.Rows.Add("false", message)
                Return Ok(dt)
            Else
                If _p Is Nothing Then
                    message &= "กรุณาระบุรหัสสมาชิก"
                    dt.Rows.Add("false", message)
                    Return Ok(dt)
                Else

                    Dim h As New Hold
                    ' The hold rule is chosen from four keys: the patron's type and location and
                    ' the item's class and location; getRule returning False means no limit is
                    ' stored for that pairing, so the hold is refused.
                    Dim _hp As New HoldPolicy(_p.PatrontypeID, _p.LocationID, _i.itemclassID, _i.locationID)
                    If Not _hp.getRule Then
                        message &= "ไม่พบข้อมูลจำนวนที่สามารถจองได้สูงสุดของสมาชิกและทรัพยากรประเภทนี้ในฐานข้อมูล"
                        dt.Rows.Add("false", message)
                        Return Ok(dt)
                    End If
                    ' PrepareHoldItem must succeed before HoldItem runs; either failure appends
                    ' the text from ThrowMessage after the same Thai prefix.
                    If h.PrepareHoldItem(userid, itemid, _hp) Then
                        If Not h.HoldItem("") Then
                            message &= "บันทึกการจองไม่สำเร็จ" & h.ThrowMessage()
                        Else
                            ' Success is tracked by replacing message with the sentinel "true" and
                            ' recording Hold as the patron's last circulation action; the check
                            ' below turns the sentinel into the fixed confirmation text.
                            message = "true"
                            Circulation.Lastaction(userid, Circulation.Ciraction.Hold)
                        End If
                    Else
                        message &= "บันทึกการจองไม่สำเร็จ" & h.ThrowMessage()
                    End If
                    If message = "true" Then
                        dt.Rows.Add("true", "บันทึกรายการจองเสร็จเรียบร้อยแล้ว")
                    Else
                        dt.Rows.Add("false", message)
                    End If
                    Return Ok(dt)
                End If
            End If

        End Function
        ''' <summary>
        ''' Cancels a hold by holdid from the form body for the user in the route id; the Hold is
        ''' built around that patron, and whatever string CancelItemHold returns is sent back
        ''' unchanged in a one-row table with a single message column.
        ''' </summary>
        Function DeleteValue(id As String, <FromBody()> ByVal value As FormDataCollection) As IHttpActionResult
            Dim callfrom As String = id
            Dim holdid = value.Get("holdid")
            ' Logged before any lookup, so the entry exists even when the cancel fails.
            _log.Log("CancelItemHold rev holdid:" + holdid + ", Userid: " + callfrom)
            Dim dt As New DataTable
            dt.Columns.Add("message")

            Dim _p As New CirPatron(callfrom)
            Dim h As New Hold(_p)
            Dim rev As String = h.CancelItemHold(holdid)
            dt.Rows.Add(rev)

            Return Ok(dt)

        End Function

    End Class
End Namespace
