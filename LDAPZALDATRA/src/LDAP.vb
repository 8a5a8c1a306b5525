' Checks a user's credentials against an LDAP directory by binding with them and running one
' search, then exposes the found entry's attributes. Callers set DN, AuthType, SearchScope, Filter
' and LoadProperty before calling Login, which reads those fields to build the bind path and the
' search. A successful search stores the entry's properties for the default indexer and
' ResultProperties. A failure stores its text for ErrorMessage, which is not cleared by a later
' success.
Imports System.DirectoryServices

Public Class LDAP
    Private ldapServer As String
    Private ldapPort As Integer

    Private entry As DirectoryEntry
    Private searcher As DirectorySearcher
    Private sresult As SearchResult


    'Variables
    Private _ErrMsg As String
    Private _DN As String
    ''' <summary>
    ''' Binds use Secure authentication unless the caller picks another type.
    ''' </summary>
    Private _AuthType As AuthenticationTypes = AuthenticationTypes.Secure
    ''' <summary>
    ''' Left unset, this holds the enum's zero value, Base, so only the entry at DN itself is
    ''' searched.
    ''' </summary>
    Private _SearchScope As SearchScope
    Private _Filter As String = ""
    Private _LoadProperty As String = "SAMAccountName"

    Private _ResultProperties As ResultPropertyCollection

    ''' <summary> Base Distinguished Name </summary>
    Public Property DN As String
        Get
            Return _DN
        End Get
        Set(value As String)
            _DN = value

        End Set
    End Property

    ''' <summary> Authentication Type</summary>

    Public Property AuthType As AuthenticationTypes
        Get
            Return _AuthType
        End Get
        Set(value As AuthenticationTypes)
            _AuthType = value
        End Set
    End Property

    ''' <summary> Search Scope</summary>
    Public Property SearchScope As SearchScope
        Get
            Return _SearchScope
        End Get
        Set(value As SearchScope)
            _SearchScope = value
        End Set
    End Property
    ''' <summary> Filters</summary>
    Public Property Filter As String
        Get
            Return _Filter
        End Get
        Set(value As String)
            ' Each comma-separated term is wrapped in parentheses and ANDed. For example,
            ' "objectClass=user,sAMAccountName=jdoe" becomes
            ' "(&(objectClass=user)(sAMAccountName=jdoe))". Empty terms are skipped, so an empty
            ' value yields "(&)".
            Dim parts = value.Split(",")
            Dim filterText = "(&"
            For Each part In parts
                If part <> "" Then
                    filterText &= "(" & part & ")"
                End If
            Next
            filterText &= ")"
            _Filter = filterText
        End Set
    End Property
    ''' <summary> Load Property</summary>
    Public Property LoadProperty As String
        Get
            Return _LoadProperty
        End Get
        Set(value As String)
            _LoadProperty = value
        End Set
    End Property
    ''' <summary>Get Result Properties</summary>
    Public ReadOnly Property ResultProperties() As ResultPropertyCollection
        Get
            Return _ResultProperties
        End Get
    End Property


    ''' <summary>Get Error Message</summary>
    Public ReadOnly Property ErrorMessage() As String
        Get
            Return _ErrMsg
        End Get
    End Property
    ''' <summary>
    ''' Default indexer: login("mail") returns only the first value of a multi-valued attribute,
    ''' converted to a string.
    ''' </summary>
    Default Public ReadOnly Property GetProperties(ByVal Propertiesname As String) As String
        Get
            If _ResultProperties IsNot Nothing AndAlso _ResultProperties.Item(Propertiesname).Count > 0 Then
                Return _ResultProperties.Item(Propertiesname).Item(0).ToString

            Else
                ' Without a successful login, or without a value of the attribute, an empty string is returned.
                Return ""
            End If
        End Get
    End Property

    ''' <summary>Declare Server and Port for first time</summary>
    ''' <param name="server">Domain Controller Server</param>
    ''' <param name="port">Port for ldap 389 or Global Cata 3268</param>
    Sub New(ByVal server As String, Optional ByVal port As Integer = 389)
        ldapServer = server
        ldapPort = port
    End Sub
    ''' <summary>Process Login</summary>
    ''' <returns>Boolean</returns>
    Public Function Login(ByVal user As String, ByVal pwd As String) As Boolean
        ' Cleared first so that a failed attempt leaves no earlier user's attributes readable
        ' through the indexer.
        _ResultProperties = Nothing
        'An empty password would be accepted as an unauthenticated bind
        If String.IsNullOrEmpty(pwd) Then
            _ErrMsg = "Password is required"
            Return False
        End If

        Try
            entry = New DirectoryEntry("LDAP://" & ldapServer & ":" & ldapPort & "/" & _DN, user, pwd)
            entry.AuthenticationType = _AuthType


            searcher = New DirectorySearcher(entry)
            searcher.SearchScope = _SearchScope

            searcher.Filter = _Filter
            ' LoadProperty is comma-separated, so "cn,mail" asks the server for both attributes.
            ' Empty names are skipped.
            For Each propertyName As String In _LoadProperty.Split(",")
                If propertyName <> "" Then
                    searcher.PropertiesToLoad.Add(propertyName)
                End If
            Next
            ' DirectoryEntry binds only when the directory is first used. Rejected credentials
            ' therefore surface here as an exception and go to the Catch.
            sresult = searcher.FindOne

            'Get Result User
            If sresult Is Nothing Then
                Login = False
                _ErrMsg = "Unable to find user:" + user
            Else
                Login = True
                _ResultProperties = sresult.Properties
            End If

        Catch ex As Exception
            ' Login is never assigned on this path, so the function returns its default, False.
            _ErrMsg = "Err0-1-1" + ex.Message
        Finally
            entry.Dispose()
            searcher.Dispose()
        End Try


    End Function

End Class
