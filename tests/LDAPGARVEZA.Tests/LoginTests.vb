' LDAP_GARVEZA.LDAP against slapd on 127.0.0.1:3891 with tests/ldap/accounts.ldif (scripts/test-libs.sh starts it).
Imports Xunit

Public Class LoginTests
    ''' <summary>
    ''' Each test takes a fresh instance with DN set to the base, because a successful Login
    ''' overwrites DN with the user's own entry, as the checks below show.
    ''' </summary>
    Private Function NewLdap() As LDAP_GARVEZA.LDAP
        Dim l As New LDAP_GARVEZA.LDAP("127.0.0.1", 3891)
        l.DN = "dc=example,dc=com"
        Return l
    End Function

    <Fact>
    Public Sub Login_RightPassword_ReadsTheUsersEntry()
        Dim l = NewLdap()
        Assert.True(l.Login("alice", "alice-pw"))
        Assert.Equal("uid=alice,ou=people,dc=example,dc=com", l.DN)
        For Each name In {"uid", "mail", "cn", "sn", "givenname", "uidnumber", "gidnumber"}
            Assert.True(l.Attributes.Contains(name), name)
        Next
        Assert.Equal("alice@example.com", CStr(l.Attributes("mail")(0)))
        Assert.Equal("1001", CStr(l.Attributes("uidnumber")(0)))
        ' The same instance: the next user is searched under the base again; a failed login keeps no attributes
        Assert.True(l.Login("dan", "dan-pw"))
        Assert.Equal("uid=dan,ou=people,dc=example,dc=com", l.DN)
        Assert.False(l.Login("dan", "wrong"))
        Assert.Null(l.Attributes)
    End Sub

    <Fact>
    Public Sub Login_WrongOrEmptyPassword_False()
        Dim l = NewLdap()
        Assert.False(l.Login("alice", "wrong"))
        ' A wrong password gives a message starting with the code Err0-1-2. A new instance is then
        ' taken, so the empty-password case starts from the base DN and gives its own text.
        Assert.StartsWith("Err0-1-2", l.ErrorMessage)
        l = NewLdap()
        Assert.False(l.Login("alice", ""))
        Assert.Equal("Password is required", l.ErrorMessage)
    End Sub

    <Fact>
    Public Sub Login_StarAsUserName_FindsNoAccount()
        Dim l = NewLdap()
        ' In an LDAP filter a star matches any value, yet Login must not treat it as a wildcard;
        ' it has to report that no account was found.
        Assert.False(l.Login("*", "alice-pw"))
        Assert.Equal("User not found", l.ErrorMessage)
    End Sub
End Class
