/*
 * Authenticates a user against a directory server by binding with the given name and password,
 * then searching under the configured DN for a user object with that SAMAccountName. The server
 * and port are fixed at construction. DN, AuthType and SearchScope are settable and are read by
 * Login each time it builds the bind and the search, so they must be set before calling it. Each
 * Login call replaces ResultProperties, and each failing call replaces ErrorMessage.
 */
using System;
using System.DirectoryServices;
using System.Text;

/// <summary>
/// Holds state between calls: ErrorMessage keeps the last failure, and ResultProperties holds the
/// lookup of the last login, null when that login failed.
/// </summary>
public class LDAP
{
    #region Variables
    private string ldapServer;
    private int ldapPort;
    private DirectoryEntry entry;
    private DirectorySearcher searcher;
    private SearchResult sresult;
    private string _ErrMsg;
    private string _DN;
    private ResultPropertyCollection _ResultProperties;
    /// <summary>
    /// Binds use Secure authentication unless a caller changes AuthType before calling Login.
    /// </summary>
    private AuthenticationTypes _AuthType = AuthenticationTypes.Secure;
    /// <summary>
    /// Left unset, this holds the enum's default, Base, so the search examines only the object at
    /// DN itself; set Subtree to find accounts below it.
    /// </summary>
    private SearchScope _SearchScope;
    #endregion

    #region Properties
    public string ErrorMessage
    {
        get
        {
            return _ErrMsg;
        }
    }

    public string DN
    {
        get
        {
            return _DN;
        }
        set
        {
            _DN = value;
        }
    }

    public ResultPropertyCollection ResultProperties
    {
        get
        {
            return _ResultProperties;
        }
    }

    public AuthenticationTypes AuthType
    {
        get
        {
            return _AuthType;
        }
        set
        {
            _AuthType = value;
        }
    }

    public SearchScope SearchScope
    {
        get
        {
            return _SearchScope;
        }
        set
        {
            _SearchScope = value;
        }
    }
    #endregion

    /// <summary>
    /// Only stores the address; nothing connects until Login.
    /// </summary>
    public LDAP(string server, int port = 389)
    {
        ldapServer = server;
        ldapPort = port;
    }

    /// <summary>
    /// Returns true only when the bind succeeds and the account is found. On failure ErrorMessage
    /// is set and ResultProperties is null.
    /// </summary>
    public bool Login(string user, string pwd)
    {
        bool result = false;
        _ResultProperties = null;
        // An empty password would be accepted as an unauthenticated bind
        if (string.IsNullOrEmpty(pwd))
        {
            _ErrMsg = "Password is required";
            return false;
        }
        try
        {
            entry = new DirectoryEntry("LDAP://" + ldapServer + ":" + ldapPort + "/" + _DN, user, pwd);
            entry.AuthenticationType = _AuthType;
            searcher = new DirectorySearcher(entry);
            // Reading NativeObject forces the bind, so wrong credentials or an unreachable server
            // throw here and land in the catch before any search runs.
            object nativeObject = entry.NativeObject;
            // The name is escaped so characters such as * or ( in it cannot widen or break the
            // filter.
            searcher.Filter = "(&(objectClass=user)(SAMAccountName=" + EscapeFilterValue(user) + "))";
            // Search Scope : Base, OneLevel, Subtree
            searcher.SearchScope = _SearchScope;
            searcher.PropertiesToLoad.Add("cn");
            searcher.PropertiesToLoad.Add("SAMAccountName");
            sresult = searcher.FindOne();
            if (sresult == null)
            {
                _ErrMsg = "Unable to find user:" + user;
            }
            else
            {
                result = true;
                _ResultProperties = sresult.Properties;
            }
        }
        catch (Exception err)
        {
            // The exception text is appended directly after the code, with no separator.
            _ErrMsg = "Err0-1-1" + err.Message;
        }
        finally
        {
            // Runs on success, failure and exception alike.
            if (entry != null)
            {
                entry.Dispose();
            }
            if (searcher != null)
            {
                searcher.Dispose();
            }
        }
        return result;
    }

    /// <summary>
    /// Replaces each of the five filter-special characters with a backslash and its two-digit hex
    /// code, and copies every other character. For example, "a*(b" becomes "a\2a\28b". Null or
    /// empty input is returned unchanged.
    /// </summary>
    private static string EscapeFilterValue(string value)
    {
        if (string.IsNullOrEmpty(value))
        {
            return value;
        }
        StringBuilder builder = new StringBuilder();
        foreach (char ch in value)
        {
            switch (ch)
            {
                case '\\':
                    builder.Append("\\5c");
                    break;
                case '*':
                    builder.Append("\\2a");
                    break;
                case '(':
                    builder.Append("\\28");
                    break;
                case ')':
                    builder.Append("\\29");
                    break;
                case '\0':
                    builder.Append("\\00");
                    break;
                default:
                    builder.Append(ch);
                    break;
            }
        }
        return builder.ToString();
    }
}
