// Example: LDAP.Login (My) against the directory on 127.0.0.1:3890. Arguments: user password.
using System;
using System.DirectoryServices;

/// <summary>
/// Runs one login with the two arguments and prints True with the found entry's cn and
/// SAMAccountName, or False with ErrorMessage.
/// </summary>
static class Program
{
    static void Main(string[] args)
    {
        var ldap = new LDAP("127.0.0.1", 3890);
        ldap.DN = "dc=example,dc=com";
        ldap.AuthType = AuthenticationTypes.Secure;
        ldap.SearchScope = SearchScope.Subtree;
        // Fewer than two arguments throw IndexOutOfRangeException here, before any login is tried.
        if (ldap.Login(args[0], args[1]))
            Console.WriteLine("My Login(" + args[0] + "): True, cn " + ldap.ResultProperties["cn"][0] + ", SAMAccountName " + ldap.ResultProperties["SAMAccountName"][0]);
        else
            Console.WriteLine("My Login(" + args[0] + "): False, " + ldap.ErrorMessage);
    }
}
