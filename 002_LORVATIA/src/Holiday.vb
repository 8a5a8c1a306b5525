Public Class Holiday

    Private locationid_ As String

    Public Sub New(ByVal locationid As String)
        locationid_ = locationid
    End Sub

    Public Function CirCheckHoliday(ByVal duedate As DateTime) As DateTime
        ' temporary body for issue 10's tests (issue 6 writes CirCheckHoliday)
        Return duedate
    End Function

End Class
