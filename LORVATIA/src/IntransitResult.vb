''' <summary>
''' Pairs a list of in-transit entries with one order string.
''' </summary>
Public Class IntransitResult
    Public Property Intransits As List(Of Intransitlist)
    Public Property IntransitOrder As String
End Class
