' Example: LDAP_GARVEZA.LDAP.Login against the directory on 127.0.0.1:3890. Arguments: user password.
Imports System.DirectoryServices.Protocols

Module Program
    Sub Main(args As String())
        Dim l As New LDAP_GARVEZA.LDAP("127.0.0.1", 3890)
        ' DN is set to the base before Login and is printed after a successful login.
        l.DN = "dc=example,dc=com"
        If l.Login(args(0), args(1)) Then
            Console.WriteLine("LDAPGARVEZA Login(" & args(0) & "): True, DN " & l.DN)
            For Each a As DirectoryAttribute In l.Attributes.Values
                ' Only the first value of each attribute is printed, since a(0) indexes that
                ' attribute's values.
                Console.WriteLine("    " & a.Name & " = " & a(0))
            Next
        Else
            Console.WriteLine("LDAPGARVEZA Login(" & args(0) & "): False, " & l.ErrorMessage)
        End If
    End Sub
End Module
