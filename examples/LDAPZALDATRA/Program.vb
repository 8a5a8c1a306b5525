' Example: LDAP_ZALDATRA.LDAP.Login against the directory on 127.0.0.1:3890. Arguments: user password.
Imports System.DirectoryServices

Module Program
    Sub Main(args As String())
        Dim l As New LDAP_ZALDATRA.LDAP("127.0.0.1", 3890)
        l.DN = "dc=example,dc=com"
        l.SearchScope = SearchScope.Subtree
        ' Filter and LoadProperty are comma-separated lists, and the user name is concatenated
        ' into the filter exactly as given.
        l.Filter = "objectClass=user,sAMAccountName=" & args(0)
        l.LoadProperty = "mail,sAMAccountName"
        If l.Login(args(0), args(1)) Then
            ' The default indexer is read by the same attribute names listed in LoadProperty.
            Console.WriteLine("LDAPZALDATRA Login(" & args(0) & "): True, mail " & l("mail") & ", sAMAccountName " & l("sAMAccountName"))
        Else
            Console.WriteLine("LDAPZALDATRA Login(" & args(0) & "): False, " & l.ErrorMessage)
        End If
    End Sub
End Module
