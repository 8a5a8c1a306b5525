Public Module GlobalVar

    Public strSQL As String
    Public _log As New AppLog

    Public dateserver As DateTime
    Public Todate As String
    Public Totime As String
    Public dayofweek As String

    ''' <summary>
    ''' Appends one line per message to LORVATIA.log in the system temp folder.
    ''' </summary>
    Public Class AppLog
        Private Shared ReadOnly _lock As New Object

        Public Sub Log(ByVal message As String)
            Try
                SyncLock _lock
                    IO.File.AppendAllText(IO.Path.Combine(IO.Path.GetTempPath(), "LORVATIA.log"), Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & message & Environment.NewLine)
                End SyncLock
            Catch ex As Exception
            End Try
        End Sub
    End Class

    Public Class sDDRequest
        Public userid As String
        Public itemid As String
        Public DDLOCID As String
    End Class

    Public Class SNDDContact
        Public Userid As String
        Public ADDRESS As String
        Public Provinceid As String
        Public Districtid As String
        Public Postcode As String
        Public Tel As String
        Public Email As String
    End Class

    ''' <summary>
    ''' Server date/time from the database in an Oracle format, e.g. "yyyyMMdd hh24miss".
    ''' thaiCalendar True formats it in the Thai Buddhist calendar, as the stored dates are.
    ''' </summary>
    Public Function GetServerDateTime(ByVal format As String, Optional ByVal thaiCalendar As Boolean = True) As String
        Dim _db As New db
        Dim sql As String
        If Not thaiCalendar Then
            sql = "select to_char(sysdate, :fmt) from dual"
        Else
            sql = "select to_char(sysdate, :fmt, 'NLS_CALENDAR=''THAI BUDDHA''') from dual"
        End If
        Dim result As String = _db.GetString(sql, New SQLParam() {New SQLParam(":fmt", format, OracleDbType.Varchar2, 100)})
        If _db.ErrorMsg <> "" Then _log.Log("GetServerDateTime: " & _db.ErrorMsg)
        Return result
    End Function

    ''' <summary>
    ''' Server time from the database as HHmmss.
    ''' </summary>
    Public Function GetServerTime() As String
        Return GetServerDateTime("hh24miss", True)
    End Function

    ''' <summary>
    ''' The rows of a select; an error is logged under label and gives an empty table.
    ''' </summary>
    Public Function GetRowsOrEmpty(ByVal label As String, ByVal sql As String, ParamArray params() As SQLParam) As DataTable
        Dim _db As New db
        Dim dt As DataTable = _db.GetDatatable(sql, params)
        If dt Is Nothing Then
            _log.Log(label & ": " & _db.ErrorMsg)
            dt = New DataTable
        End If
        Return dt
    End Function

    Public Function getParameter(ByVal key As String) As String
        Dim _db As New db
        Dim result As String = _db.GetString("select value from lib_parameter where key = :key", New SQLParam() {New SQLParam(":key", key, OracleDbType.Varchar2, 100)})
        If _db.ErrorMsg <> "" Then _log.Log("getParameter: " & _db.ErrorMsg)
        Return If(result, "")
    End Function

    ''' <summary>
    ''' A parameter reads True when its value is "true" or a non-zero number.
    ''' </summary>
    Public Function getParameterbool(ByVal key As String) As Boolean
        Dim value As String = getParameter(key).Trim
        Dim flag As Boolean
        Dim num As Decimal
        If Boolean.TryParse(value, flag) Then Return flag
        If Decimal.TryParse(value, num) Then Return num <> 0
        Return False
    End Function

    ''' <summary>
    ''' URL prefix of an image server in LIB_PICPARAMETER: protocol + server/folder/, "" if none.
    ''' </summary>
    Public Function FindImageServer(ByVal parameterid As Integer) As String
        Dim _db As New db
        Dim dt As DataTable = _db.GetDatatable("select picprotocal, serveraddr, folderpath from lib_picparameter where parameterid = :parameterid",
                                               New SQLParam() {New SQLParam(":parameterid", parameterid.ToString, OracleDbType.Varchar2, 100)})
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
            If _db.ErrorMsg <> "" Then _log.Log("FindImageServer: " & _db.ErrorMsg)
            Return ""
        End If
        Return String.Format("{0}{1}/{2}/", dt.Rows(0)("picprotocal").ToString, dt.Rows(0)("serveraddr").ToString, dt.Rows(0)("folderpath").ToString)
    End Function

    ''' <summary>
    ''' The applications of the officer program, as rows of LIB_OFFICERAPP.
    ''' </summary>
    Public Function GetOfficerApplication() As DataTable
        Dim dt As DataTable = GetRowsOrEmpty("GetOfficerApplication", "select appid, appname from lib_officerapp order by appid")
        dt.TableName = "application"
        Return dt
    End Function

    ''' <summary>
    ''' The applications of the member (OPAC) program, as rows of LIB_OPACAPP.
    ''' </summary>
    Public Function GetApplication() As DataTable
        Dim dt As DataTable = GetRowsOrEmpty("GetApplication", "select appid, appname from lib_opacapp order by appid")
        dt.TableName = "application"
        Return dt
    End Function

    ''' <summary>
    ''' Adds a column privilege to dtApp: "1" where LIB_OPACAPPPRIV gives the application to the patron type,
    ''' otherwise "0". notvalid True (a member who is not active or has expired) gives "0" to every application.
    ''' </summary>
    Public Sub CheckPriv(ByVal dtApp As DataTable, ByVal pttypeid As String, ByVal notvalid As Boolean)
        Dim _db As New db
        Dim allowed As New List(Of String)
        If Not notvalid Then
            Dim dt As DataTable = _db.GetDatatable("select appid from lib_opacapppriv where pttypeid = :pttypeid",
                                                   New SQLParam() {New SQLParam(":pttypeid", pttypeid, OracleDbType.Varchar2, 100)})
            If dt Is Nothing Then
                _log.Log("CheckPriv: " & _db.ErrorMsg)
            Else
                For Each dr As DataRow In dt.Rows
                    allowed.Add(dr("appid").ToString)
                Next
            End If
        End If
        If Not dtApp.Columns.Contains("privilege") Then dtApp.Columns.Add("privilege")
        For Each dr As DataRow In dtApp.Rows
            dr("privilege") = If(allowed.Contains(dr("appid").ToString), "1", "0")
        Next
    End Sub

    ''' <summary>
    ''' The itemid of the item with this barcode, "" when no item has it.
    ''' </summary>
    Public Function GetItemID(ByVal barcode As String) As String
        Dim _db As New db
        Dim result As String = _db.GetString("select itemid from lib_item where barcode = :barcode", New SQLParam() {New SQLParam(":barcode", barcode, OracleDbType.Varchar2, 100)})
        If _db.ErrorMsg <> "" Then _log.Log("GetItemID: " & _db.ErrorMsg)
        Return If(result, "")
    End Function

    ''' <summary>
    ''' The news of one type (LIB_OPACNEWS), newest first.
    ''' </summary>
    Public Function GetNews(ByVal newsType As Integer) As DataTable
        Dim dt As DataTable = GetRowsOrEmpty("GetNews", "select newsid, newstitle, newsdetail, newsdate from lib_opacnews where newstype = :newstype order by newsdate desc, newsid desc",
                                               New SQLParam() {New SQLParam(":newstype", newsType.ToString, OracleDbType.Varchar2, 100)})
        dt.TableName = "News"
        Return dt
    End Function

    ''' <summary>
    ''' A stored date "yyyyMMdd" (a Thai-calendar year above 2400 counts back 543 years) as a short date
    ''' in the current culture, so that CType(..., DateTime) reads it back; "" when it is no date.
    ''' </summary>
    Public Function to_ShortDate(ByVal value As String) As String
        Dim d As DateTime
        value = If(value, "").Trim
        If value.Length < 8 OrElse Not DateTime.TryParseExact(value.Substring(0, 8), "yyyyMMdd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) Then
            Return ""
        End If
        If d.Year > 2400 Then d = d.AddYears(-543)
        Return d.ToString("d", Globalization.CultureInfo.CurrentCulture)
    End Function

    ''' <summary>
    ''' Reads the database server's clock into dateserver and sets Todate (yyyyMMdd in the Buddhist era,
    ''' as the point slots are written), Totime (HH:mm:ss, as pointtime) and dayofweek (Sunday = 0).
    ''' </summary>
    Public Function TimeServer() As DateTime
        Dim servertime As String = GetServerDateTime("yyyyMMdd hh24miss", False)
        dateserver = DateTime.ParseExact(servertime, "yyyyMMdd HHmmss", Globalization.CultureInfo.InvariantCulture)
        Todate = (dateserver.Year + 543).ToString & dateserver.ToString("MMdd", Globalization.CultureInfo.InvariantCulture)
        Totime = dateserver.ToString("HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
        dayofweek = CInt(dateserver.DayOfWeek).ToString
        Return dateserver
    End Function

End Module
