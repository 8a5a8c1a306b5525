Public Class Fine

    Public Shared Function GetPayHistory(ByVal userid As String) As DataTable
        Throw New NotImplementedException("issue 5")
    End Function

End Class
