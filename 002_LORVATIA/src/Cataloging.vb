Public Class Cataloging

    Public Function GetBibInfo(ByVal id As String) As DataTable
        Throw New NotImplementedException("issue 7")
    End Function

    Public Function GetBibInfo2(ByVal id As String) As Object
        Throw New NotImplementedException("issue 7")
    End Function

    Public Function GetJIDInfo(ByVal id As String) As DataTable
        Throw New NotImplementedException("issue 7")
    End Function

    Public Function GetJIDInfo2(ByVal id As String) As Object
        Throw New NotImplementedException("issue 7")
    End Function

    Public Function GetBibCard(ByVal id As String) As DataTable
        Throw New NotImplementedException("issue 7")
    End Function

    Public Function GetBibMarc(ByVal id As String) As DataTable
        Throw New NotImplementedException("issue 7")
    End Function

    Public Function GetBibInfoForOPAC(ByVal id As String) As DataSet
        Throw New NotImplementedException("issue 7")
    End Function

    Public Function GetJIDInfoForOPAC(ByVal id As String) As DataSet
        Throw New NotImplementedException("issue 7")
    End Function

    Public Function GetJmarcPage(ByVal jmarcid As String) As DataTable
        Throw New NotImplementedException("issue 7")
    End Function

    Public Function Get856(ByVal bibid As String) As Object
        Throw New NotImplementedException("issue 7")
    End Function

    Public Function GetBibStatistic(ByVal id As String) As DataTable
        Throw New NotImplementedException("issue 7")
    End Function

    Public Function GetItem(ByVal bibid As String, ByVal userid As String) As DataTable
        Throw New NotImplementedException("issue 7")
    End Function

    Public Function GetItemForOPAC(ByVal bibid As String, ByVal userid As String) As DataTable
        Throw New NotImplementedException("issue 7")
    End Function

    Public Function CountItemAvaliable(ByVal bibid As String) As Integer
        Throw New NotImplementedException("issue 7")
    End Function

    Public Function GetHolding(ByVal bibid As String) As Dictionary(Of String, List(Of String))
        Throw New NotImplementedException("issue 7")
    End Function

    Public Function GetLocationName(ByVal id As String) As String
        Throw New NotImplementedException("issue 7")
    End Function

    Public Function GetBibRelatedForOPAC(ByVal bibid As String, ByVal num As Integer) As DataTable
        Throw New NotImplementedException("issue 7")
    End Function

    Public Function GetBibRelated(ByVal id As String) As DataTable
        Throw New NotImplementedException("issue 7")
    End Function

    Public Function GetSuggest(ByVal id As String) As DataTable
        Throw New NotImplementedException("issue 7")
    End Function

    Public Function GetLocation() As DataTable
        Throw New NotImplementedException("issue 7")
    End Function

    Public Function GetCollection() As DataTable
        Throw New NotImplementedException("issue 7")
    End Function

    Public Function GetCountry() As DataTable
        Throw New NotImplementedException("issue 7")
    End Function

    Public Function GetPublisher() As DataTable
        Throw New NotImplementedException("issue 7")
    End Function

    Public Function GetMaterialType() As DataTable
        Throw New NotImplementedException("issue 7")
    End Function

    Public Function GetLanguage() As DataTable
        Throw New NotImplementedException("issue 7")
    End Function

    Public Function getBarColor2(ByVal callno As String, ByVal color1 As String, ByVal color2 As String, ByVal level As Integer) As CallNoFormat
        Throw New NotImplementedException("issue 7")
    End Function

End Class
