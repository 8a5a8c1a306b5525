''' <summary>
''' Finds OPAC patrons, either by userid or by user name and password, and manages their saved lists
''' of titles in lib_mylist and lib_mylistbib. The patron lookups go through GetRowsOrEmpty, so a
''' failed query gives an empty table and a log line rather than Nothing. GetMylist reads every list
''' of a patron and then, with one further query per list, its titles. SaveMylistBib and
''' DeleteBibOnMylist add or remove one title of a list.
''' </summary>
Public Class MemberOPAC

    ''' <summary>
    ''' The patron with this userid, with its status, expiry date and today's date (both yyyyMMdd in the
    ''' Thai calendar, as the caller compares them as text); no row when there is none.
    ''' </summary>
    Public Function CheckMember(ByVal userid As String) As DataTable
        Dim strSQL As String = ""
        strSQL = "select u.userid, u.username, m.fnamethai, m.lnamethai, m.fnameeng, m.lnameeng, u.pttypeid, t.pttypename, u.locationid, "
        ' The database computes currentdate in the same calendar and eight-digit form as
        ' expiredate, so the two compare correctly as text. For example, "25680105" sorts before
        ' "25681231".
        strSQL &= " u.userstatus, u.expiredate, to_char(sysdate, 'yyyymmdd', 'NLS_CALENDAR=''THAI BUDDHA''') as currentdate"
        strSQL &= " from lib_ptuser u left join lib_ptmember m on u.memberid = m.memberid"
        strSQL &= " left join lib_pttype t on u.pttypeid = t.pttypeid"
        strSQL &= " where u.userid = :userid"
        Return GetRowsOrEmpty("CheckMember", strSQL, New SQLParam(":userid", userid, OracleDbType.Varchar2, 100))
    End Function

    ''' <summary>
    ''' The patron whose user name (any case) and password match; no row when they do not.
    ''' </summary>
    Public Function CheckMember(ByVal username As String, ByVal password As String) As DataTable
        Dim strSQL As String = ""
        strSQL = "select u.userid, u.username, m.fnamethai, m.lnamethai, m.fnameeng, m.lnameeng, u.pttypeid, t.pttypename, u.locationid, "
        strSQL &= " u.userstatus, u.expiredate"
        strSQL &= " from lib_ptuser u left join lib_ptmember m on u.memberid = m.memberid"
        strSQL &= " left join lib_pttype t on u.pttypeid = t.pttypeid"
        ' The user name is lowercased on both sides, so letter case never matters. The password is
        ' compared as the MD5 hex of the given text, and a Nothing password is hashed as an empty
        ' string.
        strSQL &= " where lower(u.username) = :username and u.password = :password"
        Dim dt As DataTable = GetRowsOrEmpty("CheckMember", strSQL, New SQLParam() {
            New SQLParam(":username", LCase(username), OracleDbType.Varchar2, 100),
            New SQLParam(":password", MD5.GetHast(If(password, "")), OracleDbType.Varchar2, 100)
        })
        ' Only this overload names its table.
        dt.TableName = "Member"
        Return dt
    End Function

    ''' <summary>
    ''' The patron's lists with their titles; HaveBibID tells whether bibid is in the list.
    ''' </summary>
    Public Function GetMylist(ByVal userid As String, ByVal bibid As String) As List(Of MyCollectionList)
        Dim _db As New db
        Dim result As New List(Of MyCollectionList)
        ' If the list query fails, the result is an empty list. Otherwise each list below costs
        ' one more query for its titles.
        Dim dtList As DataTable = _db.GetDatatable("select mlid, name from lib_mylist where userid = :userid order by mlid",
                                                   New SQLParam(":userid", userid, OracleDbType.Varchar2, 100))
        If dtList Is Nothing Then
            _log.Log("GetMylist: " & _db.ErrorMsg)
            Return result
        End If
        For Each drList As DataRow In dtList.Rows
            Dim ml As New MyCollectionList
            ml.MLID = drList("mlid").ToString
            ml.NAME = drList("name").ToString
            ml.Collctions = New List(Of MyCollection)
            Dim dtBib As DataTable = _db.GetDatatable("select mbid, bibid, addeddate from lib_mylistbib where mlid = :mlid order by mbid",
                                                      New SQLParam(":mlid", ml.MLID, OracleDbType.Varchar2, 100))
            ' If a list's title query fails, that list is still returned, with no titles.
            If dtBib Is Nothing Then
                _log.Log("GetMylist: " & _db.ErrorMsg)
            Else
                For Each dr As DataRow In dtBib.Rows
                    Dim mc As New MyCollection
                    mc.MBID = dr("mbid").ToString
                    mc.BIBID = dr("bibid").ToString
                    mc.BookCover = GetBookCoverUrl(mc.BIBID)
                    mc.ADDEDDATE = dr("addeddate").ToString
                    ml.Collctions.Add(mc)
                    ' HaveBibID is set on an exact text match with any title of the list;
                    ' otherwise it keeps its starting value.
                    If mc.BIBID = bibid Then ml.HaveBibID = True
                Next
            End If
            result.Add(ml)
        Next
        Return result
    End Function

    Public Function SaveMylistBib(ByVal mlid As String, ByVal bibid As String, ByVal source As String) As Boolean
        Dim _db As New db
        Dim strSQL As String = ""
        strSQL = "insert into lib_mylistbib(mbid, mlid, bibid, addeddate, source)"
        ' The new mbid is one more than the largest in the whole table, so the first row gets 1.
        ' The added date is the database's yyyymmdd in the Thai Buddhist calendar.
        strSQL &= " values((select nvl(max(mbid), 0) + 1 from lib_mylistbib), :mlid, :bibid, to_char(sysdate, 'yyyymmdd', 'NLS_CALENDAR=''THAI BUDDHA'''), :source)"
        Dim result As Boolean = _db.Execute(strSQL, New SQLParam() {
            New SQLParam(":mlid", mlid, OracleDbType.Varchar2, 100),
            New SQLParam(":bibid", bibid, OracleDbType.Varchar2, 100),
            New SQLParam(":source", source, OracleDbType.Varchar2, 100)
        })
        If Not result Then _log.Log("SaveMylistBib: " & _db.ErrorMsg)
        Return result
    End Function

    Public Function DeleteBibOnMylist(ByVal bibid As String, ByVal mlid As Integer) As Boolean
        Dim _db As New db
        ' The delete removes every row of this bibid in the list, so a title saved twice goes
        ' entirely.
        Dim result As Boolean = _db.Execute("delete from lib_mylistbib where mlid = :mlid and bibid = :bibid", New SQLParam() {
            New SQLParam(":mlid", mlid.ToString, OracleDbType.Varchar2, 100),
            New SQLParam(":bibid", bibid, OracleDbType.Varchar2, 100)
        })
        If Not result Then _log.Log("DeleteBibOnMylist: " & _db.ErrorMsg)
        Return result
    End Function

End Class
