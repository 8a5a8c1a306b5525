Public Class Hold

    Private patron_ As CirPatron

    Public Sub New()
    End Sub

    Public Sub New(ByVal patron As CirPatron)
        patron_ = patron
    End Sub

    Public Function PrepareHoldItem(ByVal userid As String, ByVal itemid As String, ByVal policy As HoldPolicy) As Boolean
        Throw New NotImplementedException("issue 6")
    End Function

    Public Function HoldItem(ByVal note As String) As Boolean
        Throw New NotImplementedException("issue 6")
    End Function

    Public Function ThrowMessage() As String
        Throw New NotImplementedException("issue 6")
    End Function

    Public Function CancelItemHold(ByVal holdid As String) As String
        Throw New NotImplementedException("issue 6")
    End Function

End Class
