''' <summary>
''' Type returned by LoadResetKey, carrying its code in one string property.
''' </summary>
Public Class Verify
    Public Property VerifyCode As String = ""
End Class
