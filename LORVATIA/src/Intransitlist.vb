''' <summary>
''' One in-transit entry: its text and a date string for display.
''' </summary>
Public Class Intransitlist
    Public Property Intransit As String
    Public Property DisplayDate As String
End Class
