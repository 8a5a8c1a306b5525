Public Class CirItem

    Private itemid_ As String

    Public Sub New(ByVal itemid As String)
        itemid_ = itemid
    End Sub

    Public ReadOnly Property itemclassID As String
        Get
            Throw New NotImplementedException("issue 6")
        End Get
    End Property

    Public ReadOnly Property locationID As String
        Get
            Throw New NotImplementedException("issue 6")
        End Get
    End Property

End Class
