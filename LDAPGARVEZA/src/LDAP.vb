Imports System.DirectoryServices.Protocols
Imports System.Net

Public Class LDAP
    'Define Variable
    Private ldapIden As LdapDirectoryIdentifier
    Private ldapConn As LdapConnection
    Private ldapServer As String
    Private ldapPort As Integer
    Private req As SearchRequest
    Private res As SearchResponse
    Private entry As SearchResultEntry
    Private attr As String() = {"gidnumber", "uidnumber", "uid", "sn", "mail", "cn", "givenname"}
    'Define property for Write
    Private _ErrMsg, _DN, _BaseDN As String
    Private _AttrColl As SearchResultAttributeCollection
    'Public Property for Read Data
    Public ReadOnly Property ErrorMessage() As String
        Get
            Return _ErrMsg
        End Get
    End Property
    Public Property DN() As String
        Get
            Return _DN
        End Get
        Set(ByVal value As String)
            _DN = value
            _BaseDN = value
        End Set
    End Property
    Public ReadOnly Property Attributes() As SearchResultAttributeCollection
        Get
            Return _AttrColl
        End Get
    End Property
    'initial connection class
    Public Sub New(server As String, Optional port As Integer = 389)
        ldapServer = server
        ldapPort = port
    End Sub
    'Validate Password : return true is ok , false is error
    Public Function Login(user As String, pwd As String) As Boolean
        'Results of an earlier login are not kept; DN is the search base again until a user is found
        _DN = _BaseDN
        _AttrColl = Nothing
        'An empty password would be accepted as an unauthenticated bind
        If String.IsNullOrEmpty(pwd) Then
            _ErrMsg = "Password is required"
            Return False
        End If
        'Step1 : Anonymous Connection of server
        Try
            'Identify host of Ldap server
            ldapIden = New LdapDirectoryIdentifier(ldapServer, ldapPort)
            ldapConn = New LdapConnection(ldapIden)
            ldapConn.SessionOptions.ProtocolVersion = 3
            ldapConn.Credential = New NetworkCredential(String.Empty, String.Empty)
            ldapConn.AuthType = AuthType.Basic
            'Verity user and password
            ldapConn.Bind()
        Catch ex As Exception
            _ErrMsg = "Err0-1-1" + ex.Message
            If ldapConn IsNot Nothing Then ldapConn.Dispose()
            Return False
        End Try
        'Step 2 : Search User in LDAP to verify .
        Try
            'Search Request
            req = New SearchRequest(_BaseDN, "(&(objectClass=Person)(uid=" & EscapeFilterValue(user) & "))", SearchScope.Subtree, attr)
            'Send request
            res = CType(ldapConn.SendRequest(req), SearchResponse)
            'Check Quantity of record that searching
            If res.Entries.Count = 1 Then
                'Keep SearchResultEntry
                entry = res.Entries(0)
                'Read DN
                _DN = entry.DistinguishedName
                'Create new Credential of user found.
                ldapConn.Credential = New NetworkCredential(_DN, pwd)
                'Try to connect LDAP by user found with pwd
                ldapConn.Bind()
                'Store LDAP attributes collection
                Me._AttrColl = entry.Attributes
                Return True
            Else
                _ErrMsg = "User not found"
            End If
        Catch ex As Exception
            _ErrMsg = "Err0-1-2" + ex.Message
        Finally
            ldapConn.Dispose()
        End Try
    End Function
    'Escape special characters of a value used in a search filter
    Private Shared Function EscapeFilterValue(value As String) As String
        If value Is Nothing Then
            Return String.Empty
        End If
        Dim sb As New System.Text.StringBuilder()
        For Each ch As Char In value
            Select Case ch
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
                    sb.Append(ch)
            End Select
        Next
        Return sb.ToString()
    End Function
End Class
