' Authenticates a user against an LDAP directory by binding with their own credentials and
' searching for their account beneath the configured DN. Callers set DN, AuthType and SearchScope
' before calling Login, since the constructor stores only server and port. Login leaves its
' outcome in fields read through properties: the found sAMAccountName on success, or a message in
' ErrorMessage on failure.
Imports System.DirectoryServices

''' <summary>
''' Class for taltedex ldap
''' </summary>
Public Class taltedex

    Private ldapServer As String
    Private ldapPort As Integer

    Private entry As DirectoryEntry
    Private searcher As DirectorySearcher
    Private sresult As SearchResult

    Private _ErrMsg As String

    Private _DN As String
	''' <summary>
	''' Secure is used unless a caller sets AuthType before Login.
	''' </summary>
	Private _AuthType As AuthenticationTypes = AuthenticationTypes.Secure
	Private _SearchScope As SearchScope
	Private _ResultProperties As ResultPropertyCollection
    Private _SAMAccountName As String

    ''' <summary>
    ''' Error
    ''' </summary>
    Public ReadOnly Property ErrorMessage() As String
        Get
            Return _ErrMsg
        End Get
    End Property

    ''' <summary>
    ''' set the path to search (DN)
    ''' </summary>
    Public Property DN() As String
        Get
            Return _DN
        End Get
        Set(ByVal value As String)
            _DN = value
        End Set
    End Property


    ''' <summary>
    ''' set AuthType
    ''' </summary>
    Public Property AuthType() As AuthenticationTypes
        Get
            Return _AuthType
        End Get
        Set(ByVal value As AuthenticationTypes)
            _AuthType = value
        End Set
    End Property

    ''' <summary>
    ''' SearchScope
    ''' </summary>
    Public Property SearchScope() As SearchScope
        Get
            Return _SearchScope
        End Get
        Set(ByVal value As SearchScope)
            _SearchScope = value
        End Set
    End Property

    ''' <summary>
    ''' Result properties
    ''' </summary>
    Public ReadOnly Property ResultProperties() As ResultPropertyCollection
        Get
            Return _ResultProperties
        End Get
    End Property

    ''' <summary>
    ''' Get Login IDC
    ''' </summary>
    Public ReadOnly Property SAMAccountName() As String
        Get
            Return _SAMAccountName
        End Get
    End Property
    ''' <summary>
    ''' Port defaults to 389, the standard LDAP port.
    ''' </summary>
    Public Sub New(ByVal server As String, Optional ByVal port As Integer = 389)
        ldapServer = server
        ldapPort = port
    End Sub

    ''' <summary>
    ''' Login function
    ''' </summary>
    ''' <param name="user">username</param>
    ''' <param name="pwd">password</param>
    Public Function Login(ByVal user As String, ByVal pwd As String) As Boolean
        ' Cleared first, so a failed Login never leaves the account name from an earlier
        ' successful call.
        _SAMAccountName = Nothing
        'An empty password would be accepted as an unauthenticated bind
        If String.IsNullOrEmpty(pwd) Then
            _ErrMsg = "Password is required"
            Return False
        End If
        Try
            entry = New DirectoryEntry("LDAP://" + ldapServer + ":" & ldapPort & "/" & _DN, user, pwd, _AuthType)

            searcher = New DirectorySearcher(entry)
            ' The user name is escaped so characters such as * or ( match literally instead of
            ' changing the filter.
            searcher.Filter = "(&(objectCategory=person)(objectClass=user)(SAMAccountName=" + EscapeFilterValue(user) + "))"

            searcher.PropertiesToLoad.Add("sAMAccountName") 'load
            searcher.SearchScope = _SearchScope

            ' FindOne returns Nothing when no object matches, which is reported as an unknown
            ' user.
            sresult = searcher.FindOne

            If sresult Is Nothing Then
                _ErrMsg = "Unable to find user:" + user
                Return False
            End If

            Using userEntry As DirectoryEntry = sresult.GetDirectoryEntry()
                _SAMAccountName = userEntry.Properties("sAMAccountName").Value
            End Using

            Return True
        Catch ex As Exception
            ' The prefix and exception text are joined with no separator.
            _ErrMsg = "Err0-1-1" & ex.Message
            Return False
        Finally
            ' Finally runs on every return path, including the early returns above, so
            ' ResultProperties is always Nothing after Login.
            entry.Dispose()
            searcher.Dispose()
            sresult = Nothing
            _ResultProperties = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Escape a value for use inside an LDAP search filter
    ''' </summary>
    Private Shared Function EscapeFilterValue(ByVal value As String) As String
        ' Each of five filter-special characters becomes a backslash and its two-digit hex code,
        ' e.g. "a(b" becomes "a\28b"; a Nothing value yields an empty string.
        Dim sb As New System.Text.StringBuilder()
        If value IsNot Nothing Then
            For Each c As Char In value
                Select Case c
                    Case "\"c
                        sb.Append("\5c")
                    Case "*"c
                        sb.Append("\2a")
                    Case "("c
                        sb.Append("\28")
                    Case ")"c
                        sb.Append("\29")
                    Case ChrW(0)
                        sb.Append("\00")
                    Case Else
                        sb.Append(c)
                End Select
            Next
        End If
        Return sb.ToString()
    End Function

End Class
