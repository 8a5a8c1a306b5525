' Shared helpers for the library catalogue, plus data classes for holdings, collections and
' suggested books. They cover month and season labels, the database server clock, book cover links
' and working out a material type from a bib id. Bib ids containing "j" take a separate path in
' both the cover and the material-type helpers. SuggestBook joins suggested titles to the bib
' table and adds a cover link to each row using GetBookCoverUrl.
Imports System.Configuration
Imports Oracle.ManagedDataAccess.Client

Module ModuleOPAC
    ''' <summary>
    ''' Indexed directly by number: 1 to 12 are months, 21 to 24 are seasons, and 0 and 13 to 20 are
    ''' single spaces. The Thai array uses the same layout and keeps the season names in English.
    ''' </summary>
    Public ReadOnly monthsListEN() As String = {" ", "Jan.", "Feb.", "Mar.", "Apr.", "May.", "Jun.", "Jul.", "Aug.", "Sep.", "Oct.", "Nov.", "Dec.", " ", " ", " ", " ", " ", " ", " ", " ", "Spring", "Summer", "Autumn", "Winter"}

    Public ReadOnly monthsListTH() As String = {" ", "มกราคม", "กุมภาพันธ์", "มีนาคม", "เมษายน", "พฤษภาคม", "มิถุนายน", "กรกฎาคม", "สิงหาคม", "กันยายน", "ตุลาคม", "พฤศจิกายน", "ธันวาคม", " ", " ", " ", " ", " ", " ", " ", " ", "Spring", "Summer", "Autumn", "Winter"}

    ''' <summary>
    ''' Returns the database server's clock as a 14-character YYYYMMDDHH24MISS string, or "" if the
    ''' query throws.
    ''' </summary>
    Public Function getServerDateTimeOPAC() As String
        Dim result As String = ""
        Dim strSQL As String = ""
        strSQL = "SELECT to_char(sysdate, 'YYYYMMDDHH24MISS') FROM DUAL"
        Dim db As New db
        Try
            result = db.GetString(strSQL)
        Catch ex As Exception
        Finally
            db.Dispose()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Ids containing "j" get the marker "NoImage". Otherwise "b" is stripped and CInt drops
    ''' leading zeros, so "b0001234" gives BookCoverUrl/bookcover/1234/1234-fc-a.jpg. A non-numeric
    ''' remainder makes CInt throw, and nothing here catches it.
    ''' </summary>
    Public Function GetBookCoverUrl(bibid As String) As String
        Dim url As String
        Dim coverid As String = ""
        If bibid.IndexOf("j") > -1 Then
            url = "NoImage"
        Else
            coverid = CInt(bibid.Replace("b", "").Replace("j", "")).ToString
            url = ConfigurationManager.AppSettings("BookCoverUrl") & "/bookcover/" & coverid & "/" & coverid & "-fc-a.jpg"
        End If
        Return url
    End Function

    ''' <summary>
    ''' Only types "1" and "2" have a query; they read the fixed-field view for books or serials. A
    ''' "m" in the thesis field gives "11", which takes priority over an "o" or "s" in the ebook
    ''' field, which gives "10". With several rows the last one decides, and an exception returns
    ''' the input type unchanged.
    ''' </summary>
    Public Function DefineNewMat(mattypeID As String, bibid As String) As String
        Dim strSQL As String = ""
        Dim dt As New DataTable
        Dim newMatType As String = mattypeID
        Select Case mattypeID
            Case "1"
                strSQL = "select FormOfItem_23 as ebook,NatureOfContents_2427 as thesis "
                strSQL &= " from V_BIB008BK where bibid = :bibid"
            Case "2"
                strSQL = "select FormOfItem_23 as ebook, ' ' as thesis "
                strSQL &= " from V_BIB008CR where bibid = :bibid"
        End Select
        Try
            Dim db As New db
            dt = db.GetDatatable(strSQL, New SQLParam(":bibid", bibid, OracleDbType.Varchar2, 100))
            For Each dr As DataRow In dt.Rows
                If dr("thesis").ToString.Contains("m") Then
                    newMatType = "11"
                ElseIf dr("ebook").ToString.Contains("o") Or dr("ebook").ToString.Contains("s") Then
                    newMatType = "10"
                End If
            Next
        Catch ex As Exception
            dt = Nothing
            newMatType = mattypeID
        End Try
        Return newMatType
    End Function

    ''' <summary>
    ''' Ids containing "j" are type "9" without a query; any other id is looked up in LIB_BIBINFO,
    ''' and a failed lookup gives "".
    ''' </summary>
    Public Function getMaterialByBIBID(BIBID As String) As String
        Dim matType As String = ""
        Dim db As New db
        If BIBID.IndexOf("j") > -1 Then
            matType = "9"
        Else
            GlobalVar.strSQL = "select MATTYPEID from LIB_BIBINFO where BIBID=:bibid"
            Try
                matType = db.GetString(GlobalVar.strSQL, New SQLParam(":bibid", BIBID, OracleDbType.Varchar2, 100))
            Catch ex As Exception
                matType = ""
            End Try
        End If
        Return matType
    End Function

End Module

Public Class HoldingListDisplay
    Public Property holdingid As String
    Public Property Location As String
    Public Property HoldingData As List(Of HoldingDataDisplay)
End Class

Public Class HoldingDataDisplay
    Public Property No As String
    Public Property Subfield As String
    Public Property Old As String
End Class

Public Class MyCollectionList
    Public Property MLID As String
    Public Property NAME As String
    Public Property Collctions As List(Of MyCollection)
    Public Property HaveBibID As Boolean
End Class
Public Class MyCollection
    Public Property MBID As String
    Public Property BIBID As String
    Public Property BookCover As String
    Public Property ADDEDDATE As String
End Class

Public Class SuggestBook
    ''' <summary>
    ''' Titles longer than 30 characters are cut to at most 40 characters and end with "...". The
    ''' bookcoverurl column is added only when rows exist, so an empty result has no such column.
    ''' </summary>
    Public Function GetSuggestAll(id As String) As DataSet
        Dim ds As New DataSet("Results")
        Dim strSQL As String = ""

        strSQL = "Select  bi.bibid,bi.title,author,mattypeid "
        strSQL &= " , case when length(bi.title) > 30 then substr(bi.title,1,40) || '...' else bi.title end as  titleshot"
        strSQL &= " from lib_bibinfo bi,lib_opacsuggest os "
        strSQL &= " where bi.bibid = os.bibid"
        strSQL &= " And os.stype = :stype"

        Dim db As New db
        Dim dtSug As New DataTable("SuggestBook")
        dtSug = db.GetDatatable(strSQL, New SQLParam(":stype", id, OracleDbType.Varchar2, 100))

        If dtSug.Rows.Count > 0 Then
            dtSug.Columns.Add("bookcoverurl")
            For i As Integer = 0 To dtSug.Rows.Count - 1
                dtSug.Rows(i)("bookcoverurl") = GetBookCoverUrl(dtSug.Rows(i)("bibid").ToString)
            Next
        End If
        ds.Tables.Add(dtSug)

        Return ds
    End Function
End Class
