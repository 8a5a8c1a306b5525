Public Class Circulation

    Public throwMessage As String = ""

    Public Enum Ciraction
        Hold
        CheckOut
    End Enum

    Public Shared Sub Lastaction(ByVal userid As String, ByVal action As Ciraction)
        Throw New NotImplementedException("issue 6")
    End Sub

    Public Function PatronDetail(ByVal userid As String) As DataTable
        Throw New NotImplementedException("issue 4")
    End Function

    Public Function GetMemberData(ByVal userid As String) As DataTable
        Throw New NotImplementedException("issue 4")
    End Function

    Public Function getPublicPatronData(ByVal userid As String) As DataTable
        Throw New NotImplementedException("issue 4")
    End Function

    Public Function GetPatronType() As DataTable
        Throw New NotImplementedException("issue 4")
    End Function

    Public Function UpdatePatronData(ByVal userid As Integer, ByVal fname As String, ByVal lname As String, ByVal mobile As String, ByVal email As String, ByVal privacy As String) As String
        Throw New NotImplementedException("issue 4")
    End Function

    Public Function UpdateUsernameAndPass(ByVal userid As Integer, ByVal username As String, ByVal password As String) As String
        Throw New NotImplementedException("issue 4")
    End Function

    Public Function checkPrivacy(ByVal userid As String) As Object
        Throw New NotImplementedException("issue 4")
    End Function

    Public Function ConfigPrivacy(ByVal userid As Integer, ByVal flag As Integer) As Boolean
        Throw New NotImplementedException("issue 4")
    End Function

    Public Function PatronBorrow(ByVal userid As String, ByVal sort As String) As DataTable
        Throw New NotImplementedException("issue 5")
    End Function

    Public Function PatronHistory(ByVal userid As String) As DataTable
        Throw New NotImplementedException("issue 5")
    End Function

    Public Function PatronRFine(ByVal userid As String) As DataTable
        Throw New NotImplementedException("issue 5")
    End Function

    Public Function PatronLostItem(ByVal userid As String) As DataTable
        Throw New NotImplementedException("issue 5")
    End Function

    Public Function getCurrentDeposit(ByVal userid As Integer) As Object
        Throw New NotImplementedException("issue 5")
    End Function

    Public Function getLowerDepositNotice(ByVal userid As Integer) As Decimal
        Throw New NotImplementedException("issue 5")
    End Function

    Public Function DuedateNotice(ByVal userid As String) As DataTable
        Throw New NotImplementedException("issue 5")
    End Function

    Public Function getBeforeDuedateNotice(ByVal userid As String) As DataTable
        Throw New NotImplementedException("issue 5")
    End Function

    Public Function GetOverDuebyUser(ByVal userid As String) As DataTable
        Throw New NotImplementedException("issue 5")
    End Function

    Public Function Holdnotice(ByVal userid As String) As DataTable
        Throw New NotImplementedException("issue 5")
    End Function

    Public Function BorrowOtherLocation(ByVal userid As String) As DataTable
        Throw New NotImplementedException("issue 5")
    End Function

    Public Function getDDRequestNotice(ByVal userid As String) As DataTable
        Throw New NotImplementedException("issue 5")
    End Function

    Public Function getDDRequestHistory(ByVal userid As String) As DataTable
        Throw New NotImplementedException("issue 5")
    End Function

    Public Function ableTocheckout(ByVal userid As String, ByVal barcode As String) As DataSet
        Throw New NotImplementedException("issue 6")
    End Function

    Public Function MobileCheckout(ByVal userid As String, ByVal barcode As String) As DataSet
        Throw New NotImplementedException("issue 6")
    End Function

    Public Function setproperty(ByVal patron As CirPatron, ByVal item As CirItem) As Boolean
        Throw New NotImplementedException("issue 6")
    End Function

    Public Function Checkout() As Boolean
        Throw New NotImplementedException("issue 6")
    End Function

    Public Function GetItemHold(ByVal userid As String) As DataTable
        Throw New NotImplementedException("issue 6")
    End Function

    Public Function DDrequestItem(ByVal userid As String, ByVal itemid As String) As String
        Throw New NotImplementedException("issue 6")
    End Function

End Class
