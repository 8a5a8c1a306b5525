' pridatec.taltedex against slapd on 127.0.0.1:3891 with tests/ldap/accounts.ldif (scripts/test-libs.sh starts it).
Imports System.DirectoryServices
Imports Xunit

Public Class TaltedexTests
    Private Function NewTaltedex() As pridatec.taltedex
        ' Host and port go to the constructor. The base DN and subtree scope are set before any
        ' Login.
        Dim t As New pridatec.taltedex("127.0.0.1", 3891)
        t.DN = "dc=example,dc=com"
        t.SearchScope = SearchScope.Subtree
        Return t
    End Function

    <Fact>
    Public Sub Login_RightPassword_SetsSAMAccountName()
        Dim t = NewTaltedex()
        Assert.True(t.Login("bob", "bob-pw"))
        Assert.Equal("bob", t.SAMAccountName)
        ' A failed login after a good one leaves SAMAccountName as Nothing.
        Assert.False(t.Login("bob", "wrong"))
        Assert.Null(t.SAMAccountName)
    End Sub

    <Fact>
    Public Sub Login_WrongPassword_False()
        Dim t = NewTaltedex()
        Assert.False(t.Login("bob", "wrong"))
        ' A wrong password gives an ErrorMessage starting with this code. An empty password is
        ' refused with a plain message instead.
        Assert.StartsWith("Err0-1-1", t.ErrorMessage)
        Assert.False(t.Login("bob", ""))
        Assert.Equal("Password is required", t.ErrorMessage)
    End Sub

    <Fact>
    Public Sub Login_StarInUserName_FindsOnlyThatAccount()
        Dim t = NewTaltedex()
        ' The star matches literally, and SAMAccountName keeps it.
        Assert.True(t.Login("bo*", "bostar-pw"))
        Assert.Equal("bo*", t.SAMAccountName)
    End Sub
End Class
