Public Class UserInfos
End Class
