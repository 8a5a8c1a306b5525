' LDAP_ZALDATRA.LDAP against slapd on 127.0.0.1:3891 with tests/ldap/accounts.ldif (scripts/test-libs.sh starts it).
Imports System.DirectoryServices
Imports Xunit

Public Class ZaldatraTests
    Private Function NewLdap(filter As String) As LDAP_ZALDATRA.LDAP
        Dim l As New LDAP_ZALDATRA.LDAP("127.0.0.1", 3891)
        l.DN = "dc=example,dc=com"
        l.SearchScope = SearchScope.Subtree
        l.Filter = filter
        ' Only the listed attributes are loaded, and any other attribute reads as "".
        l.LoadProperty = "mail,sAMAccountName"
        Return l
    End Function

    <Fact>
    Public Sub Login_FilterSelectsBob_ReadsHisMail()
        ' The comma-separated parts are joined into one AND filter, as Filter_EmptyPartsSkipped
        ' shows.
        Dim l = NewLdap("objectClass=user,sAMAccountName=bob")
        Assert.True(l.Login("bob", "bob-pw"))
        Assert.Equal("bob@example.com", l("mail"))
        ' title is not in LoadProperty, so it reads as "".
        Assert.Equal("", l("title"))
        ' A failed login clears the loaded values, so mail reads "" again.
        Assert.False(l.Login("bob", "wrong"))
        Assert.Equal("", l("mail"))
        Assert.False(l.Login("bob", ""))
        Assert.Equal("Password is required", l.ErrorMessage)
    End Sub

    <Fact>
    Public Sub Login_FilterSelectsNobody_False()
        Dim l = NewLdap("objectClass=user,sAMAccountName=nobody")
        ' The filter matches no entry, so even the right password fails and the message names the
        ' user.
        Assert.False(l.Login("bob", "bob-pw"))
        Assert.Equal("Unable to find user:bob", l.ErrorMessage)
    End Sub

    <Fact>
    Public Sub Filter_EmptyPartsSkipped()
        ' Empty parts from leading, doubled and trailing commas are dropped.
        Assert.Equal("(&(objectClass=user)(sAMAccountName=bob))", NewLdap(",objectClass=user,,sAMAccountName=bob,").Filter)
    End Sub
End Class
