' Holds ID and name string pairs for location, collection, bookcase and shelf, each starting as an
' empty string rather than Nothing.
Imports System
Public Class ShelfRoot
    Public Property LocationID As String = ""
    Public Property LocationName As String = ""
    Public Property CollectionID As String = ""
    Public Property CollectionName As String = ""
    Public Property BookCaseID As String = ""

    Public Property BookCaseName As String = ""
    Public Property BookShelfID As String = ""


    Public Property BookShelfName As String = ""


End Class
