Public Class OpacFunction

    ''' <summary>
    ''' Up to num titles of the catalogue (Solr) whose words begin with the keyword's words, at the
    ''' location when one is given.
    ''' </summary>
    Public Function AutoSuggest(ByVal keyword As String, ByVal location As String, ByVal num As Integer) As DataTable
        Dim dt As New DataTable("AutoSuggest")
        dt.Columns.Add("SUGGEST")
        Dim words() As String = If(keyword, "").ToLower.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        If words.Length = 0 Then Return dt
        Dim q As String = String.Join(" AND ", words.Select(Function(w) "title:" & SolrnetSearch.Escape(w) & "*"))
        If If(location, "") <> "" Then q &= " AND location:" & SolrnetSearch.Escape(location)
        Try
            Dim res = SolrnetSearch.SolrSelect(SolrnetSearch.CatalogCore, "q=" & Uri.EscapeDataString(q) & "&fl=title&sort=" & Uri.EscapeDataString("title asc") & "&rows=" & num)
            For Each title In res("response")("docs").Select(Function(d) d("title").ToString).Distinct
                dt.Rows.Add(title)
            Next
        Catch ex As Exception
            _log.Log("AutoSuggest: " & ex.Message)
        End Try
        Return dt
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

    ''' <summary>
    ''' Sends the picture as userid + its extension to the FTP server of the settings, into the folder
    ''' of LIB_PICPARAMETER row parameterid.
    ''' </summary>
    Public Function UploadPicToFTP(ByVal localPath As String, ByVal userid As String, ByVal parameterid As Integer) As Boolean
        Try
            Dim _db As New db
            Dim dt As DataTable = _db.GetDatatable("select serveraddr, folderpath from lib_picparameter where parameterid = :parameterid",
                                                   New SQLParam(":parameterid", parameterid.ToString, OracleDbType.Varchar2, 100))
            If dt Is Nothing OrElse dt.Rows.Count = 0 Then
                _log.Log("UploadPicToFTP: No pic parameter setting was found. " & _db.ErrorMsg)
                Return False
            End If
            Dim request As New System.Net.WebClient
            request.UseDefaultCredentials = False
            request.Credentials = New System.Net.NetworkCredential(System.Configuration.ConfigurationManager.AppSettings("FtpUsr"), System.Configuration.ConfigurationManager.AppSettings("FtpPwd"))
            Dim urlpath As String = System.Configuration.ConfigurationManager.AppSettings("FtpImageUrl").TrimEnd("/"c)
            request.UploadFile(urlpath & "/" & dt.Rows(0)("folderpath").ToString.Trim("/"c) & "/" & userid & IO.Path.GetExtension(localPath), localPath)
        Catch ex As Exception
            _log.Log("UploadPicToFTP: " & ex.Message)
            Return False
        End Try
        Return True
    End Function

End Class
