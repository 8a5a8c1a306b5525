''' <summary>
''' A plain holder of two strings: a request id and jn.
''' </summary>
Public Class StaffNote
    Public Property Requestid As String
    Public Property jn As String
End Class
