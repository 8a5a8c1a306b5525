Public Class OpacFunction

    Public Function AutoSuggest(ByVal keyword As String, ByVal location As String, ByVal num As Integer) As DataTable
        Throw New NotImplementedException("issue 8")
    End Function

    ''' <summary>
    ''' The status and place of the copy with barcode id; no row for an unknown barcode.
    ''' </summary>
    Public Function GetItemStatus(ByVal id As String) As DataTable
        Dim strSQL As String = "select i.itemid, i.barcode, i.bibid, i.itemstatusid, s.itemstatusname, l.locationnamethai as locationname"
        strSQL &= " from lib_item i left join lib_itemstatus s on i.itemstatusid = s.itemstatusid"
        strSQL &= " left join lib_location l on i.locationid = l.locationid"
        strSQL &= " where i.barcode = :barcode"
        Dim dt As DataTable = New db().GetDatatable(strSQL, New SQLParam(":barcode", id, OracleDbType.Varchar2, 100))
        dt.TableName = "ItemStatus"
        Return dt
    End Function

    Public Function UploadPicToFTP(ByVal localPath As String, ByVal userid As String, ByVal parameterid As Integer) As Boolean
        Throw New NotImplementedException("issue 8")
    End Function

End Class
