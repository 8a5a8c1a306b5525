' Plain data classes carry search output. A SearchResult holds one record's text fields plus lists
' of added authors, ISBN/ISSN values and subjects, each item wrapped in a single-string holder.
' returnResult pairs a count string with a list of results, the mobile subclass adds a DataTable,
' and InvSummary keeps three integer tallies starting at zero.
Imports System.ComponentModel.DataAnnotations
Public Class SearchResult
    Public Property Title As String
    Public Property Author As String
    ''' <summary>
    ''' These three lists have no initializer, so they stay Nothing until a caller assigns one.
    ''' </summary>
    Public Property AddedAuthor As List(Of IAuthor)
    Public Property IsbnIssn As List(Of IIsbnIssn)
    Public Property Published As String
    Public Property Detail As String
    Public Property Subject As List(Of ISubject)
End Class
Public Class IAuthor
    Public Property Values As String
End Class

Public Class IIsbnIssn
    Public Property Values As String
End Class
Public Class ISubject
    Public Property Values As String
End Class
Public Class InvSummary
    Public Property Explore As Integer = 0
    Public Property UnExplore As Integer = 0
    Public Property UnAvailable As Integer = 0
End Class
Public Class returnResult
    Public Property Counts As String
    Public Property Display As List(Of SearchResult)
End Class
Public Class returnResultMobileSearch
    Inherits returnResult
    Public Property Narrow As DataTable
End Class
