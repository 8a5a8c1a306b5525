// LDAP (My) against slapd on 127.0.0.1:3891 with tests/ldap/accounts.ldif (scripts/test-libs.sh starts it).
using System.DirectoryServices;
using Xunit;

/// <summary>
/// Checks LDAP.Login through fresh instances from NewLdap, each set to the same base DN, secure
/// authentication and subtree search, asserting the return value and what is left in
/// ResultProperties or ErrorMessage.
/// </summary>
public class LoginTests
{
    static LDAP NewLdap() => new LDAP("127.0.0.1", 3891)
    {
        DN = "dc=example,dc=com", AuthType = AuthenticationTypes.Secure, SearchScope = SearchScope.Subtree
    };

    [Fact]
    public void Login_RightPassword_ReadsCnAndSAMAccountName()
    {
        var ldap = NewLdap();
        Assert.True(ldap.Login("bob", "bob-pw"));
        Assert.Equal("Bob Jones", ldap.ResultProperties["cn"][0]);
        Assert.Equal("bob", ldap.ResultProperties["SAMAccountName"][0]);
        // A failed login after a successful one has to clear ResultProperties, not keep the
        // earlier entry.
        Assert.False(ldap.Login("bob", "wrong"));
        Assert.Null(ldap.ResultProperties);
    }

    [Fact]
    public void Login_WrongPassword_False()
    {
        var ldap = NewLdap();
        Assert.False(ldap.Login("bob", "wrong"));
        Assert.StartsWith("Err0-1-1", ldap.ErrorMessage);
        Assert.False(ldap.Login("bob", ""));
        Assert.Equal("Password is required", ldap.ErrorMessage);
    }

    [Fact]
    public void Login_StarInUserName_FindsOnlyThatAccount()
    {
        var ldap = NewLdap();
        // The star is matched literally: only the account named bo* is found, not bob.
        Assert.True(ldap.Login("bo*", "bostar-pw"));
        Assert.Equal("bo*", ldap.ResultProperties["SAMAccountName"][0]);
    }
}
