''' <summary>
''' Sorts DataRows by three string columns named at construction: the first column decides, the
''' second breaks ties and the third breaks remaining ties. Values are compared by their ToString
''' text. A Nothing row, or any exception while reading, counts as equal.
''' </summary>
Public Class InvItemCompare
    Implements IComparer(Of DataRow)
    Private _callnofield As String
    Private _unitfield As String
    Private _copyfield As String

    Public Sub New(callnofield As String, unitfield As String, copyfield As String)
        _callnofield = callnofield
        _unitfield = unitfield
        _copyfield = copyfield
    End Sub

    Public Function Compare(x As DataRow, y As DataRow) As Integer Implements IComparer(Of DataRow).Compare
        If x Is Nothing OrElse y Is Nothing Then
            Return 0
        End If

        ' Ordinal and case-insensitive, so "a10" sorts before "a9": characters compare one by one,
        ' not as numbers.
        Dim comparer = StringComparer.OrdinalIgnoreCase
        Try
            Dim compareCallNo = comparer.Compare(x(_callnofield).ToString(), y(_callnofield).ToString())
            If compareCallNo = 0 Then
                Dim compareUnit = comparer.Compare(x(_unitfield).ToString(), y(_unitfield).ToString())

                If compareUnit = 0 Then
                    Dim compareCopy = comparer.Compare(x(_copyfield).ToString(), y(_copyfield).ToString())
                    Return compareCopy
                Else
                    Return compareUnit
                End If

            Else
                Return compareCallNo
            End If

        Catch ex As Exception
            ' Failures, such as a column name missing from the row's table, make the pair equal
            ' instead of throwing.
            Return 0
        End Try

    End Function

End Class
