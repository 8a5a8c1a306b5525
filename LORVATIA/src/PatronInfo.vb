' Reads and upserts a patron's row in lib_nddcontact, keyed by userid. It handles the contact
' address with province and district names, the email alone, and the delivery point. Each reader
' returns a DataTable. Each writer runs one MERGE through a new db object and returns "error" if
' an exception escapes, otherwise the db object's ErrorMsg. Each writer sets only its own columns,
' so an email or point update leaves an existing row's address fields as they were.
Imports Oracle.ManagedDataAccess.Client
Public Class PatronInfo
    ''' <summary>
    ''' Every method reassigns this from scratch before running its query, so no statement text
    ''' carries over between calls.
    ''' </summary>
    Dim strSQL As String

    ''' <summary>
    ''' ดึงข้อมูลที่อยู่ติดต่อได้
    ''' </summary>
    ''' <param name="userid"></param>
    ''' <returns></returns>
    Public Function GetContactAddress(ByVal userid As String) As DataTable
        ' Starts as an empty table, so a query that throws yields zero rows rather than Nothing.
        Dim tb As New DataTable
        Try
            ' Ids are converted with to_char so they come back as text. The left joins keep the
            ' contact row even when its province or district id has no match, leaving the name
            ' columns null.
            strSQL = " select to_char(userid) as userid, c.ADDRESS, to_char(c.provinceid) as provinceid ,p.provincename, to_char(c.districtid) as districtid ,d.districtname, c.postcode,c.tel,c.email "
            strSQL &= " from lib_nddcontact c left join lib_addprovince p on c.provinceid = p.provinceid"
            strSQL &= " left join lib_adddistrict d on c.districtid = d.districtid "
            strSQL &= " where userid = :userid"
            Dim db As New db
            tb = db.GetDatatable(strSQL, New SQLParam(":userid", userid, OracleDbType.Varchar2, 100))
        Catch ex As Exception
        End Try
        Return tb
    End Function

    ''' <summary>
    ''' ปรับปรุัง / สร้าง ที่อยู่ติดต่อได้
    ''' </summary>
    ''' <param name="nddContact"></param>
    ''' <returns></returns>
    Public Function UpdateContactAddress(ByVal nddContact As GlobalVar.SNDDContact) As String
        Dim db As New db
        Try
            ' MERGE against dual makes this an upsert. An existing row for the userid gets its
            ' address, phone and email fields overwritten; otherwise a new row is inserted with
            ' the same values.
            strSQL = "merge into lib_nddcontact using dual on (userid= :muserid) "
            strSQL &= " WHEN MATCHED THEN UPDATE SET ADDRESS = :iddaddress, PROVINCEID = :iddprovince, DISTRICTID = :idddistrict, POSTCODE= :iddpostcode,TEL= :umobile, EMAIL = :iddemail "
            strSQL &= " when not matched then insert( USERID, ADDRESS, PROVINCEID, DISTRICTID, POSTCODE, EMAIL, TEL) values(:iuserid, :iddaddress, :iddprovince, :idddistrict, :iddpostcode, :iddemail, :imobile)"
            ' Entries follow the order in which placeholders appear in the statement, including
            ' names used twice, so the match key, the update set and the insert values each get
            ' their own entry. Editing the SQL means keeping this array in step. Phone is bound as
            ' :umobile for the update and :imobile for the insert.
            Dim param() As SQLParam = {New SQLParam(":muserid", nddContact.Userid, OracleDbType.Varchar2, 100),
                                         New SQLParam(":iddaddress", nddContact.ADDRESS, OracleDbType.Varchar2, 100),
                                         New SQLParam(":iddprovince", nddContact.Provinceid, OracleDbType.Varchar2, 100),
                                         New SQLParam(":idddistrict", nddContact.Districtid, OracleDbType.Varchar2, 100),
                                         New SQLParam(":iddpostcode", nddContact.Postcode, OracleDbType.Varchar2, 100),
                                         New SQLParam(":umobile", nddContact.Tel, OracleDbType.Varchar2, 100),
                                         New SQLParam(":iddemail", nddContact.Email, OracleDbType.Varchar2, 100),
                                         New SQLParam(":iuserid", nddContact.Userid, OracleDbType.Varchar2, 100),
                                         New SQLParam(":iddaddress", nddContact.ADDRESS, OracleDbType.Varchar2, 100),
                                         New SQLParam(":iddprovince", nddContact.Provinceid, OracleDbType.Varchar2, 100),
                                         New SQLParam(":idddistrict", nddContact.Districtid, OracleDbType.Varchar2, 100),
                                         New SQLParam(":iddpostcode", nddContact.Postcode, OracleDbType.Varchar2, 100),
                                         New SQLParam(":iddemail", nddContact.Email, OracleDbType.Varchar2, 100),
                                        New SQLParam(":imobile", nddContact.Tel, OracleDbType.Varchar2, 100)}
            db.Execute(strSQL, param)
        Catch ex As Exception
            Return "error"
        End Try
        ' Reached only when no exception escaped; the result is whatever the db object recorded
        ' during Execute.
        Return db.ErrorMsg
    End Function

    ''' <summary>
    ''' ดึง email
    ''' </summary>
    ''' <param name="userid"></param>
    ''' <returns></returns>
    Public Function GetContactEmail(ByVal userid As String) As DataTable
        Dim tb As New DataTable
        Try
            ' Reads only the email; a userid with no contact row gives an empty table.
            strSQL = " SELECT to_char(USERID) as USERID, EMAIL FROM LIB_NDDCONTACT WHERE USERID = :userid"
            Dim db As New db
            tb = db.GetDatatable(strSQL, New SQLParam(":userid", userid, OracleDbType.Varchar2, 100))
        Catch ex As Exception
        End Try
        Return tb
    End Function

    ''' <summary>
    ''' ปรับปรุง / เพิ่มใหม่ email
    ''' </summary>
    ''' <param name="nddContact"></param>
    ''' <returns></returns>
    Public Function UpdateContactEmail(ByVal nddContact As GlobalVar.SNDDContact) As String
        Dim db As New db
        Try
            ' Same upsert shape as the address merge, but a new row holds just userid and email,
            ' leaving the other columns empty until another update fills them.
            strSQL = "merge into lib_nddcontact using dual on (userid= :muserid) "
            strSQL &= " WHEN MATCHED THEN UPDATE SET EMAIL = :iddemail "
            strSQL &= " when not matched then insert( USERID, EMAIL) values(:iuserid, :iddemail)"
            Dim param() As SQLParam = {New SQLParam(":muserid", nddContact.Userid, OracleDbType.Varchar2, 100),
                                        New SQLParam(":iddemail", nddContact.Email, OracleDbType.Varchar2, 100),
                                        New SQLParam(":iuserid", nddContact.Userid, OracleDbType.Varchar2, 100),
                                        New SQLParam(":iddemail", nddContact.Email, OracleDbType.Varchar2, 100)}
            db.Execute(strSQL, param)
        Catch ex As Exception
            Return "error"
        End Try
        Return db.ErrorMsg
    End Function

    ''' <summary>
    ''' ดึง pointid
    ''' </summary>
    ''' <param name="userid"></param>
    ''' <returns></returns>
    Public Function GetContactPointid(ByVal userid As String) As DataTable
        Dim tb As New DataTable
        Try
            ' The status test sits in WHERE, so although the point table is left-joined, a contact
            ' is filtered out when its pointid has no matching point row or its point status is
            ' not 1.
            strSQL = " SELECT to_char(USERID) as USERID, n.pointid, p.pointname, p.pointtype, p.mappath"
            strSQL &= " FROM LIB_NDDCONTACT n left join lib_nddpoint p on n.pointid  = p.pointid"
            strSQL &= " WHERE USERID = :userid and n.pointid is not null and p.status =1"
            Dim db As New db
            tb = db.GetDatatable(strSQL, New SQLParam(":userid", userid, OracleDbType.Varchar2, 100))
        Catch ex As Exception
        End Try
        Return tb
    End Function

    ''' <summary>
    ''' ปรับปรุง / เพิ่มใหม่ pointid
    ''' </summary>
    ''' <param name="userid"></param>
    ''' <param name="pointid"></param>
    ''' <returns></returns>
    Public Function UpdateContactPointid(ByVal userid As String, ByVal pointid As String) As String
        Dim db As New db
        Try
            ' Sets only pointid, so an address or email already stored for the user is kept.
            strSQL = "merge into lib_nddcontact using dual on (userid= :muserid) "
            strSQL &= " WHEN MATCHED THEN UPDATE SET pointid = :upointid "
            strSQL &= " when not matched then insert( USERID, pointid) values(:iuserid, :ipointid)"
            Dim param() As SQLParam = {New SQLParam(":muserid", userid, OracleDbType.Varchar2, 100),
                                        New SQLParam(":upointid", pointid, OracleDbType.Varchar2, 100),
                                        New SQLParam(":iuserid", userid, OracleDbType.Varchar2, 100),
                                        New SQLParam(":ipointid", pointid, OracleDbType.Varchar2, 100)}
            db.Execute(strSQL, param)
        Catch ex As Exception
            Return "error"
        End Try
        Return db.ErrorMsg
    End Function

End Class
