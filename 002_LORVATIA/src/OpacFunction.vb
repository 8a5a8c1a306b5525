Public Class OpacFunction

    Public Function AutoSuggest(ByVal keyword As String, ByVal location As String, ByVal num As Integer) As DataTable
        Throw New NotImplementedException("issue 8")
    End Function

    Public Function GetItemStatus(ByVal id As String) As DataTable
        Throw New NotImplementedException("issue 7")
    End Function

    Public Function UploadPicToFTP(ByVal localPath As String, ByVal userid As String, ByVal parameterid As Integer) As Boolean
        Throw New NotImplementedException("issue 8")
    End Function

End Class
