Public Class Inventory

    Public Function LoadLocation() As DataTable
        Throw New NotImplementedException("issue 9")
    End Function

    Public Function LoadCollection(ByVal locationid As String) As DataTable
        Throw New NotImplementedException("issue 9")
    End Function

    Public Function loadBookCase(ByVal locationid As String, ByVal collectionid As String) As DataTable
        Throw New NotImplementedException("issue 9")
    End Function

    Public Function LoadBookshelf(ByVal invbcid As String) As DataTable
        Throw New NotImplementedException("issue 9")
    End Function

    Public Function getBookCaseInfo(ByVal bookcaseid As String) As ShelfRoot
        Throw New NotImplementedException("issue 9")
    End Function

    Public Function getBookShelfInfo(ByVal bookshelfid As String) As ShelfRoot
        Throw New NotImplementedException("issue 9")
    End Function

    Public Function exploreInvent(ByVal officerid As String, ByVal locationid As String, ByVal collectionid As String, ByVal bookcaseid As String, ByVal bookshelfid As String, ByVal barcode As String, ByVal exploretype As Integer) As ExploreResult
        Throw New NotImplementedException("issue 9")
    End Function

    Public Function resetInvent(ByVal officerid As String, ByVal locationid As String, ByVal collectionid As String, ByVal bookcaseid As String, ByVal bookshelfid As String) As Boolean
        Throw New NotImplementedException("issue 9")
    End Function

    Public Function inventReport(ByVal locationid As String, ByVal collectionid As String, ByVal bookcaseid As String, ByVal bookshelfid As String) As InvSummary
        Throw New NotImplementedException("issue 9")
    End Function

    Public Function LoadResetKey() As Verify
        Throw New NotImplementedException("issue 9")
    End Function

End Class
