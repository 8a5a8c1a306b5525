' Stand-in for System.DirectoryServices: DirectoryEntry, an LDAP path with the credentials that bind to it.
Imports Novell.Directory.Ldap

Namespace System.DirectoryServices

    Public Class DirectoryEntry
        Implements IDisposable

        Private _Properties As PropertyCollection

        Public Property Path As String = ""
        Public Property Username As String
        Friend Property Password As String
        Public Property AuthenticationType As AuthenticationTypes

        Public Sub New()
        End Sub

        Public Sub New(ByVal path As String, ByVal username As String, ByVal password As String)
            Me.Path = path
            Me.Username = username
            Me.Password = password
        End Sub

        Public Sub New(ByVal path As String, ByVal username As String, ByVal password As String, ByVal authenticationType As AuthenticationTypes)
            Me.New(path, username, password)
            Me.AuthenticationType = authenticationType
        End Sub

        ''' <summary>Binds and reads the entry at Path; a failed bind or a missing entry throws.</summary>
        Public ReadOnly Property NativeObject As Object
            Get
                Dim conn = Bind()
                Try
                    Return conn.Read(BaseDN)
                Finally
                    Release(conn)
                End Try
            End Get
        End Property

        ''' <summary>The attributes of the entry at Path, read once after a bind.</summary>
        Public ReadOnly Property Properties As PropertyCollection
            Get
                If _Properties Is Nothing Then
                    Dim conn = Reader()
                    Try
                        _Properties = New PropertyCollection(conn.Read(BaseDN))
                    Finally
                        Release(conn)
                    End Try
                End If
                Return _Properties
            End Get
        End Property

        ''' <summary>"LDAP://host:port/dn": host, port (389 when absent) and the DN after the slash.</summary>
        Friend ReadOnly Property BaseDN As String
            Get
                Dim rest = Path.Substring(Path.IndexOf("//") + 2)
                Dim slash = rest.IndexOf("/")
                Return If(slash < 0, "", rest.Substring(slash + 1))
            End Get
        End Property

        ''' <summary>
        ''' Opens a connection for one operation (the caller disconnects it) and binds with Username and
        ''' Password. A name that is not a DN is an account name, as AD takes it: an anonymous search on
        ''' sAMAccountName under the path's DN finds its entry, whose DN then binds. No user name leaves
        ''' the connection anonymous.
        ''' </summary>
        Friend Function Bind() As LdapConnection
            Dim rest = Path.Substring(Path.IndexOf("//") + 2)
            Dim server = If(rest.IndexOf("/") < 0, rest, rest.Substring(0, rest.IndexOf("/")))
            Dim port = 389
            If server.Contains(":") Then
                port = CInt(server.Substring(server.LastIndexOf(":") + 1))
                server = server.Substring(0, server.LastIndexOf(":"))
            End If
            Dim conn As New LdapConnection()
            conn.Connect(server, port)
            Try
                If Not String.IsNullOrEmpty(Username) Then
                    Dim dn = Username
                    If Not dn.Contains("=") Then
                        Dim found = conn.Search(BaseDN, LdapConnection.SCOPE_SUB, "(sAMAccountName=" & Escape(Username) & ")", New String() {"1.1"}, False)
                        Dim dns As New List(Of String)
                        While found.hasMore()
                            dns.Add(found.next().DN)
                        End While
                        If dns.Count <> 1 Then
                            Throw New LdapException("Invalid Credentials", LdapException.INVALID_CREDENTIALS, Nothing)
                        End If
                        dn = dns(0)
                    End If
                    conn.Bind(3, dn, If(Password, ""))
                End If
            Catch
                Release(conn)
                Throw
            End Try
            Return conn
        End Function

        ''' <summary>
        ''' A bound connection for one read or search. A user name with an empty password binds as
        ''' nobody, and, as in AD, such a session may not read or search.
        ''' </summary>
        Friend Function Reader() As LdapConnection
            Dim conn = Bind()
            If Not conn.Bound Then
                Release(conn)
                Throw New LdapException("Operations Error", LdapException.OPERATIONS_ERROR, "In order to perform this operation a successful bind must be completed")
            End If
            Return conn
        End Function

        ''' <summary>
        ''' Ends a connection. Novell's Disconnect aborts the connection's reader thread, which now and
        ''' then brings Mono 6.8 down; shutting the socket lets that thread read the end and close the
        ''' connection itself.
        ''' </summary>
        Friend Shared Sub Release(ByVal conn As LdapConnection)
            Dim flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
            Dim inner = GetType(LdapConnection).GetField("conn", flags).GetValue(conn)
            Dim client As Net.Sockets.TcpClient = inner.GetType().GetField("socket", flags).GetValue(inner)
            client.Client.Shutdown(Net.Sockets.SocketShutdown.Both)
        End Sub

        Friend Shared Function Escape(ByVal value As String) As String
            Dim sb As New Text.StringBuilder()
            For Each c As Char In value
                If c = "\"c OrElse c = "*"c OrElse c = "("c OrElse c = ")"c OrElse c = ChrW(0) Then
                    sb.Append("\" & AscW(c).ToString("x2"))
                Else
                    sb.Append(c)
                End If
            Next
            Return sb.ToString()
        End Function

        ''' <summary>Each operation closes its own connection, so nothing stays open.</summary>
        Public Sub Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub

    End Class

    ''' <summary>Properties of a DirectoryEntry by attribute name, case-insensitive.</summary>
    Public Class PropertyCollection
        Private ReadOnly _Entry As LdapEntry

        Friend Sub New(ByVal entry As LdapEntry)
            _Entry = entry
        End Sub

        Default Public ReadOnly Property Item(ByVal propertyName As String) As PropertyValueCollection
            Get
                Return New PropertyValueCollection(_Entry.getAttribute(propertyName))
            End Get
        End Property
    End Class

    Public Class PropertyValueCollection
        Private ReadOnly _Values As String()

        Friend Sub New(ByVal attribute As LdapAttribute)
            _Values = If(attribute Is Nothing, New String() {}, attribute.StringValueArray)
        End Sub

        ''' <summary>Nothing without a value, the value itself when there is one, else all the values.</summary>
        Public ReadOnly Property Value As Object
            Get
                If _Values.Length = 0 Then Return Nothing
                If _Values.Length = 1 Then Return _Values(0)
                Return _Values
            End Get
        End Property
    End Class

End Namespace
