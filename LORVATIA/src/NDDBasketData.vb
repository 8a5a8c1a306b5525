''' <summary>
''' Holds one entry's values as plain strings with no validation or conversion. USERID has no
''' setter, and no constructor is declared to assign it.
''' </summary>
Public Class NDDBasketData
    Public Property DDINBASKETID As String
    Public Property DDFORMAT As String

    Public ReadOnly Property USERID As String
    Public Property ITEMID As String
    Public Property JMARCID As String
    Public Property PAGE As String
    Public Property COPYNUM As String
    Public Property LOCATIONID As String
    Public Property FEE As String
    Public Property MATTYPEID As String

End Class
