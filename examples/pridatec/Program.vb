' Example: pridatec.taltedex.Login against the directory on 127.0.0.1:3890. Arguments: user password.
Imports System.DirectoryServices

Module Program
    Sub Main(args As String())
        Dim t As New pridatec.taltedex("127.0.0.1", 3890)
        t.DN = "dc=example,dc=com"
        ' Bind type and scope are set before Login takes the credentials; SAMAccountName is read
        ' only after success, ErrorMessage only after failure.
        t.AuthType = AuthenticationTypes.Secure
        t.SearchScope = SearchScope.Subtree
        If t.Login(args(0), args(1)) Then
            Console.WriteLine("pridatec Login(" & args(0) & "): True, SAMAccountName " & t.SAMAccountName)
        Else
            Console.WriteLine("pridatec Login(" & args(0) & "): False, " & t.ErrorMessage)
        End If
    End Sub
End Module
