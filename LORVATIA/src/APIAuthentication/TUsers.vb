Namespace APIAuthentication.APIAuthentication
    Public Class TUsers
        ''' <summary>
        ''' Shared, so one userId is held for the whole application rather than per request.
        ''' </summary>
        Public Shared Property userId As String
    End Class
End Namespace
