Public Class KeyWordHistory

    Public Sub AddKeyWord(ByVal Ntt As String, ByVal Ntk As String, ByVal source As String)
        Throw New NotImplementedException("issue 8")
    End Sub

End Class
