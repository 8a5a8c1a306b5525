''' <summary>
''' Holds an integer status code with a Messages object carrying th and en text.
''' </summary>
Public Class ResponseMessage
    Public Property statusCode As Integer
    Public Property message As Messages
End Class

Public Class Messages
    Public Property th As String
    Public Property en As String
End Class
