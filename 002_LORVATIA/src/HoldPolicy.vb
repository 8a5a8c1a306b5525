Public Class HoldPolicy

    Private patronTypeID_, patronLocationID_, itemClassID_, itemLocationID_ As String

    Public Sub New(ByVal patronTypeID As String, ByVal patronLocationID As String, ByVal itemClassID As String, ByVal itemLocationID As String)
        patronTypeID_ = patronTypeID
        patronLocationID_ = patronLocationID
        itemClassID_ = itemClassID
        itemLocationID_ = itemLocationID
    End Sub

    Public Function getRule() As Boolean
        Throw New NotImplementedException("issue 6")
    End Function

End Class
