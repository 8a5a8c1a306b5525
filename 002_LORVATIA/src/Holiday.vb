Public Class Holiday

    Private locationid_ As String

    Public Sub New(ByVal locationid As String)
        locationid_ = locationid
    End Sub

    Public Function CirCheckHoliday(ByVal duedate As DateTime) As DateTime
        Throw New NotImplementedException("issue 6")
    End Function

End Class
