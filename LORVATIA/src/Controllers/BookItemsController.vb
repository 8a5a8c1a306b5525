Imports System.Net
Imports System.Web.Http
Imports System.Web.Http.Results

Namespace Controllers
    <APIAuthorize>
    Public Class BookItemsController
        Inherits ApiController
        ''' <summary>
        ''' Picks the OPAC DataSet by the same unanchored b-plus-eight-digits test and always
        ''' answers 200 OK, even when the DataSet holds nothing.
        ''' </summary>
        <HttpGet>
        <Route("api/BookInfo/{id}")>
        Function GetSuggestBook(id As String) As IHttpActionResult
            Dim cata As New Cataloging
            Dim dt As New DataSet
            If System.Text.RegularExpressions.Regex.IsMatch(id, "b[0-9]{8}") Then
                dt = cata.GetBibInfoForOPAC(id)
            Else
                dt = cata.GetJIDInfoForOPAC(id)
            End If
            Return Ok(dt)
        End Function

        <HttpGet>
        <Route("api/GetItems/{bibid}")>
        Function GetItems(bibid As String) As IHttpActionResult
            Dim cata As New Cataloging
            Dim dt As New DataTable
            ' An empty string is passed as the second argument; no item rows give 204 No Content.
            dt = cata.GetItemForOPAC(bibid, "")
            If dt.Rows.Count = 0 Then
                Return StatusCode(HttpStatusCode.NoContent)
            Else
                Return Ok(dt)
            End If
        End Function
        ''' <summary>
        ''' The {num} segment must parse as an Integer for this route to bind, and it is passed
        ''' unchanged to GetBibRelatedForOPAC.
        ''' </summary>
        <HttpGet>
        <Route("api/GetBookRelated/{bibid}/{num}")>
        Function GetBookRelated(bibid As String, num As Integer) As IHttpActionResult
            Dim cata As New Cataloging
            Dim dt As New DataTable
            dt = cata.GetBibRelatedForOPAC(bibid, num)
            If dt.Rows.Count = 0 Then
                Return StatusCode(HttpStatusCode.NoContent)
            Else
                Return Ok(dt)
            End If
        End Function

        <HttpGet>
        <Route("api/GetBookNewMatType/{bibid}")>
        Function GetBookNewMatType(bibid As String) As IHttpActionResult
            Dim Material As String
            Material = getMaterialByBIBID(bibid)
            ' An empty material code gives 204; codes "1" and "2" are refined by DefineNewMat
            ' using the bibid, and any other code is returned as it came.
            If Material = "" Then
                Return StatusCode(HttpStatusCode.NoContent)
            Else
                If Material = "1" Or Material = "2" Then
                    Material = DefineNewMat(Material, bibid)
                End If
                Return Ok(Material)
            End If
        End Function

        ''' <summary>
        ''' ดึง856 ของหนังสือ de_copyableUrlRecord
        ''' </summary>
        ''' <param name="bibid">bibID ของหนังสือ</param>
        ''' <returns>DataTable ที่บอกจำนวนแถวที่บันทึก</returns>
        ''' <remarks></remarks>
        <HttpGet>
        <Route("api/GetBook856/{bibid}")>
        Function GetBook856(bibid As String) As IHttpActionResult
            ' Returns Get856's result directly with 200 OK; there is no empty check here.
            Dim cata As New Cataloging
            Return Ok(cata.Get856(bibid))
        End Function

        ''' <summary>
        ''' Builds one HoldingListDisplay per holding of the record, each with its id, a location
        ''' label and the serial holding display text.
        ''' </summary>
        <HttpGet>
        <Route("api/GetHolding/{bibid}")>
        Function GetHoldingMulti(BibID As String) As IHttpActionResult
            Dim g As New HoldingDisplay

            Dim sql As String = String.Empty

            ' The || operator joins location initial and Thai location name into one column, e.g.
            ' "A - name", so column 1 already holds the full label.
            sql = "select a.holdingid, b.locationinitial||' - '||b.locationnamethai locationnamethai,substr(a.leader,6,1) as leader "
            sql = sql & "from lib_srlmarcholding a, lib_location b "
            ' Single quotes in BibID are doubled so the value stays inside one quoted SQL literal,
            ' e.g. ab'c becomes 'ab''c'.
            sql = sql & "where a.locationid = b.locationid and a.bibid = '" & Replace(BibID, "'", "''") & "'"
            sql = sql & "and substr(a.leader,6,1)<>'d' " 'ไม่เอาลบแล้ว
            ' Ordering by holdingid fixes the order of the returned list.
            sql = sql & "order by a.holdingid"

            Dim db As New db
            Dim dt As New DataTable
            dt = db.GetDatatable(sql)

            Dim resultclass As New List(Of HoldingListDisplay)

            For Each r As DataRow In dt.Rows
                Dim newHoldingListDisplay As New HoldingListDisplay
                ' r(0) and r(1) rely on the select column order, holdingid then location label;
                ' reordering the select changes what lands in these fields.
                newHoldingListDisplay.holdingid = r(0)
                newHoldingListDisplay.Location = r(1)
                ' One further DisplaySerialHoldingNew call is made per holding row, with the
                ' original BibID and that row's holding id.
                newHoldingListDisplay.HoldingData = g.DisplaySerialHoldingNew(BibID, r(0))
                resultclass.Add(newHoldingListDisplay)
            Next

            ' A record without holdings returns an empty list with 200 OK, not 204.
            Return Ok(resultclass)
        End Function
        <HttpGet>
        <Route("api/GetNewHolding/{bibid}")>
        Function GetNewHolding(bibid As String) As IHttpActionResult
            Dim cata As New Cataloging
            Dim dt As Dictionary(Of String, List(Of String))
            dt = cata.GetHolding(bibid)
            ' GetHolding returns a dictionary of string lists; no keys at all gives 204 No
            ' Content.
            If dt.Count = 0 Then
                Return StatusCode(HttpStatusCode.NoContent)
            Else
                Return Ok(dt)
            End If
        End Function
    End Class
End Namespace
