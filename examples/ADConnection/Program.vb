' Example: ADConnection.AD.Connection against the directory on 127.0.0.1:3890. Arguments: user password.
Module Program
    Sub Main(args As String())
        Dim ad As New ADConnection.AD
        ad.IPAddressServer = "127.0.0.1"
        ad.Port = "3890"
        ad.Domain = "dc=example,dc=com"
        ' With fewer than two arguments, args(1) throws IndexOutOfRangeException before
        ' Connection() is ever called.
        ad.UserName = args(0)
        ad.Password = args(1)
        ad.Connection()
        Console.WriteLine("ADConnection Connection(" & args(0) & "): ValidUser " & ad.ValidUser)
        ' The directory fields are printed only when Connection() marked the user valid, and
        ' Close() follows either way.
        If ad.ValidUser Then
            Console.WriteLine("    PersonID = " & ad.PersonID & ", FirstName = " & ad.FirstName & ", Lastname = " & ad.Lastname & ", DisplayName = " & ad.DisplayName)
            Console.WriteLine("    SubDivision = " & ad.SubDivision & ", Division = " & ad.Division & ", Email = " & ad.Email & ", Description = " & ad.Description & ", UserGroup = " & ad.UserGroup)
        End If
        ad.Close()
    End Sub
End Module
