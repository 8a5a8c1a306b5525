Imports System.Text

Public Class MD5

    ''' <summary>
    ''' Lower-case hex MD5 of the password's UTF-8 bytes, as stored in LIB_PTOFFICER.PASSWORD.
    ''' </summary>
    Public Shared Function GetHast(ByVal password As String) As String
        Using hasher As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
            Dim hash As Byte() = hasher.ComputeHash(Encoding.UTF8.GetBytes(password))
            Dim sb As New StringBuilder
            For Each b As Byte In hash
                sb.Append(b.ToString("x2"))
            Next
            Return sb.ToString
        End Using
    End Function

End Class
