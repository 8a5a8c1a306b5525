''' <summary>
''' What the OPAC keeps of a user's own details.
''' </summary>
Public Class UserInfos
    Public Property Firstname As String
    Public Property Lastname As String
    Public Property Email As String
    Public Property Mobile As String
End Class
