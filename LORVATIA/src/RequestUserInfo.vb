''' <summary>
''' Holds a UserInfos value together with a password string, exposing both through plain read/write
''' properties with no checks or conversion.
''' </summary>
Public Class RequestUserInfo
    Private _UserInfo As UserInfos
    Public Property UserInfo() As UserInfos
        Get
            Return _UserInfo
        End Get
        Set(value As UserInfos)
            _UserInfo = value
        End Set
    End Property

    Private _password As String
    Public Property password() As String
        Get
            Return _password
        End Get
        Set(value As String)
            _password = value
        End Set
    End Property

End Class
