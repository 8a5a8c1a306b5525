''' <summary>
''' Closed days of one location, rows of lib_holiday.
''' </summary>
Public Class Holiday

    Private locationid_ As String

    Public Sub New(ByVal locationid As String)
        locationid_ = locationid
    End Sub

    ''' <summary>
    ''' The first day on or after duedate that is not a holiday of the location; the time of day is kept.
    ''' </summary>
    Public Function CirCheckHoliday(ByVal duedate As DateTime) As DateTime
        Dim strSQL As String = "select count(*) from lib_holiday where locationid = :locationid and trunc(holidaydate) = to_date(:holidaydate, 'yyyymmdd')"
        Dim db As New db
        Do While db.ExecuteScalar(strSQL, New SQLParam(":locationid", locationid_, OracleDbType.Varchar2, 100),
                                  New SQLParam(":holidaydate", duedate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture), OracleDbType.Varchar2, 100)) > 0
            duedate = duedate.AddDays(1)
        Loop
        If db.ErrorMsg <> "" Then _log.Log("CirCheckHoliday: " & db.ErrorMsg)
        Return duedate
    End Function

End Class
