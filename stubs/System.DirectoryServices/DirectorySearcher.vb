' Stand-in for System.DirectoryServices: DirectorySearcher and its results, one LDAP search under the search root.
Imports System.Collections.Specialized
Imports Novell.Directory.Ldap

Namespace System.DirectoryServices

    Public Class DirectorySearcher
        Implements IDisposable

        Private _Filter As String = "(objectClass=*)"

        Public Property SearchRoot As DirectoryEntry
        Public Property SearchScope As SearchScope = SearchScope.Subtree
        Public ReadOnly Property PropertiesToLoad As New StringCollection()

        Public Sub New()
        End Sub

        Public Sub New(ByVal searchRoot As DirectoryEntry)
            Me.SearchRoot = searchRoot
        End Sub

        ''' <summary>A filter given without its outer parentheses gets them.</summary>
        Public Property Filter As String
            Get
                Return _Filter
            End Get
            Set(ByVal value As String)
                _Filter = If(value.StartsWith("("), value, "(" & value & ")")
            End Set
        End Property

        ''' <summary>
        ''' Binds with the search root's credentials (a failed bind throws) and returns the first entry
        ''' found, with the properties to load or all of them when none are named; Nothing when none.
        ''' </summary>
        Public Function FindOne() As SearchResult
            Dim attrs As String() = Nothing
            If PropertiesToLoad.Count > 0 Then
                attrs = New String(PropertiesToLoad.Count - 1) {}
                PropertiesToLoad.CopyTo(attrs, 0)
            End If
            Dim conn = SearchRoot.Reader()
            Try
                Dim found = conn.Search(SearchRoot.BaseDN, SearchScope, _Filter, attrs, False)
                If Not found.hasMore() Then Return Nothing
                Return New SearchResult(SearchRoot, found.next())
            Finally
                DirectoryEntry.Release(conn)
            End Try
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

    Public Class SearchResult
        Private ReadOnly _Root As DirectoryEntry

        Public ReadOnly Property Path As String
        Public ReadOnly Property Properties As New ResultPropertyCollection()

        Friend Sub New(ByVal root As DirectoryEntry, ByVal entry As LdapEntry)
            _Root = root
            Dim prefix = root.Path.Substring(0, root.Path.Length - root.BaseDN.Length)
            Path = If(prefix.EndsWith("/"), prefix, prefix & "/") & entry.DN
            For Each attribute As LdapAttribute In entry.getAttributeSet()
                Properties.Add(attribute.Name, attribute.StringValueArray)
            Next
        End Sub

        ''' <summary>The found entry, with the search root's credentials.</summary>
        Public Function GetDirectoryEntry() As DirectoryEntry
            Return New DirectoryEntry(Path, _Root.Username, _Root.Password, _Root.AuthenticationType)
        End Function
    End Class

    ''' <summary>Found attributes by name, case-insensitive; an absent one gives an empty collection.</summary>
    Public Class ResultPropertyCollection
        Private ReadOnly _Values As New Dictionary(Of String, ResultPropertyValueCollection)(StringComparer.OrdinalIgnoreCase)

        Friend Sub Add(ByVal name As String, ByVal values As String())
            _Values(name) = New ResultPropertyValueCollection(values)
        End Sub

        Default Public ReadOnly Property Item(ByVal name As String) As ResultPropertyValueCollection
            Get
                If _Values.ContainsKey(name) Then Return _Values(name)
                Return New ResultPropertyValueCollection(New String() {})
            End Get
        End Property
    End Class

    Public Class ResultPropertyValueCollection
        Inherits ReadOnlyCollectionBase

        Friend Sub New(ByVal values As String())
            InnerList.AddRange(values)
        End Sub

        Default Public ReadOnly Property Item(ByVal index As Integer) As Object
            Get
                Return InnerList(index)
            End Get
        End Property
    End Class

End Namespace
