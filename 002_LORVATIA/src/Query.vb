Public Class Query

    Public Function AddToTableNtkNttNto(ByVal Ntk As String, ByVal Ntt As String, ByVal Nto As String) As DataTable
        Throw New NotImplementedException("issue 8")
    End Function

End Class
