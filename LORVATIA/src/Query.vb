Public Class Query

    ''' <summary>
    ''' One row per search term: Ntk (field), Ntt (term) and Nto (operator joining it to the terms
    ''' before it), each a "|"-separated list; a missing field or operator is left "" (any field, AND).
    ''' </summary>
    Public Function AddToTableNtkNttNto(ByVal Ntk As String, ByVal Ntt As String, ByVal Nto As String) As DataTable
        Dim dt As New DataTable("Keyword")
        dt.Columns.Add("Ntk")
        dt.Columns.Add("Ntt")
        dt.Columns.Add("Nto")
        If Ntt Is Nothing Then Return dt
        Dim keys() As String = If(Ntk, "").Split("|"c)
        Dim terms() As String = Ntt.Split("|"c)
        Dim ops() As String = If(Nto, "").Split("|"c)
        For i As Integer = 0 To terms.Length - 1
            If terms(i).Trim <> "" Then
                dt.Rows.Add(If(i < keys.Length, keys(i).Trim, ""), terms(i).Trim, If(i < ops.Length, ops(i).Trim.ToUpper, ""))
            End If
        Next
        Return dt
    End Function

End Class
