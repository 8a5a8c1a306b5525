''' <summary>
''' Outcome of exploreInvent; starts as NotFound until the code sets another value.
''' </summary>
Public Class ExploreResult
    Public Property ResultType As ResultType = ResultType.NotFound
    Public Property Message As String = ""
End Class
