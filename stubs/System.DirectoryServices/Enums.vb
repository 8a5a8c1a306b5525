' Stand-in for System.DirectoryServices: the enums the sign-in parts pass.
Namespace System.DirectoryServices

    ''' <summary>Every bind here is a simple bind with the account's DN, whichever value is set.</summary>
    <Flags>
    Public Enum AuthenticationTypes
        None = 0
        Secure = 1
    End Enum

    ''' <summary>Same numbers as LDAP's scopes.</summary>
    Public Enum SearchScope
        Base = 0
        OneLevel = 1
        Subtree = 2
    End Enum

End Namespace
