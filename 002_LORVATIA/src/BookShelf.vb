Public Class BookShelf

    Public Function getPinItem(ByVal userid As String) As DataTable
        Throw New NotImplementedException("issue 9")
    End Function

    Public Function insertPinItem(ByVal userid As String, ByVal barcode As String) As String
        Throw New NotImplementedException("issue 9")
    End Function

    Public Function removePinItem(ByVal userid As String, ByVal barcode As String) As String
        Throw New NotImplementedException("issue 9")
    End Function

    Public Function relateItem(ByVal bookcase As String, ByVal barcode As String, ByVal limit As Integer) As DataSet
        Throw New NotImplementedException("issue 9")
    End Function

    Public Function searchBookCase(ByVal bookcase As String, ByVal query As String) As DataSet
        Throw New NotImplementedException("issue 9")
    End Function

    Public Function getItemFromBibShelf(ByVal bookshelfid As String, Optional ByVal bibs As String() = Nothing) As DataTable
        Throw New NotImplementedException("issue 9")
    End Function

    Public Function getBookCaseInfo(ByVal id As String) As DataTable
        Throw New NotImplementedException("issue 9")
    End Function

    Public Function getBookCaseMap(ByVal id As String) As DataTable
        Throw New NotImplementedException("issue 9")
    End Function

    Public Function getBookCovers(ByVal id As String) As DataTable
        Throw New NotImplementedException("issue 9")
    End Function

    Public Function getBookShelfInfo(ByVal id As String) As DataTable
        Throw New NotImplementedException("issue 9")
    End Function

    Public Function getBookShelfPoint(ByVal id As String) As DataTable
        Throw New NotImplementedException("issue 9")
    End Function

    Public Function getItemInfo(ByVal id As String) As DataTable
        Throw New NotImplementedException("issue 9")
    End Function

End Class
