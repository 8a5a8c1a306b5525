' Authenticates a user against an Active Directory server over LDAP and exposes selected
' attributes of that user's account. Callers first set the server, port, domain, credentials and,
' if needed, the authentication type through write-only properties, then call Connection.
' Connection clears earlier results, binds with those credentials, searches for the account by
' sAMAccountName and copies single-valued attributes into fields that read-only properties return.
' ValidUser becomes True only when that path succeeds and the account has a mail value. Close
' releases the directory entry built by the last Connection.
Imports Microsoft.VisualBasic
Imports System.DirectoryServices

Public Class AD


    Dim DirEntry_DirectoryEntry As DirectoryEntry = New DirectoryEntry
    Dim DirSearch_DirectorySearch As DirectorySearcher = New DirectorySearcher
    Dim str_RootPath As String
    Dim sr_SearchResult As SearchResult
    ''' <summary>
    ''' Defaults to Secure, so Windows authentication is requested unless the caller sets
    ''' Authentication before Connection.
    ''' </summary>
    Dim _aut_Authentication As AuthenticationTypes = AuthenticationTypes.Secure

    
    ''' <summary>
    ''' Stays False until Connection reads a non-empty email; any exception inside Connection sets
    ''' it back to False.
    ''' </summary>
    Dim _bool_ValidUser As Boolean = False
    Dim _str_Domain As String
    Dim _str_IPAddress As String
    Dim _str_Port As String
    Dim _str_UserName As String
    Dim _str_Password As String
    Dim _str_PersonID As String = ""
    Dim _str_SubDivision As String = ""
    Dim _str_Division As String = ""
    Dim _str_UserGroup As String = ""
    Dim _str_FirstName As String = ""
    Dim _str_LastName As String = ""
    Dim _str_DisplayName As String = ""
    Dim _str_Description As String = ""
    Dim _str_Email As String = ""
    Dim _str_CallLib As String = "Library Call"
    ''' <summary>
    ''' These three, like the CallLib text above, are never reassigned in this class, so SearchRt,
    ''' FindOne and ConSuccess always return "".
    ''' </summary>
    Dim _str_SearchRoot As String = ""
    Dim _str_FindOne As String = ""
    Dim _str_ConSuccess As String = ""


    ''' <summary>
    ''' Setters only store values and nothing contacts the server here, so every connection setting
    ''' must be assigned before Connection runs.
    ''' </summary>
    WriteOnly Property Authentication() As AuthenticationTypes
        Set(ByVal Value As AuthenticationTypes)
            _aut_Authentication = Value
        End Set
    End Property

    WriteOnly Property Domain() As String
        Set(ByVal Value As String)
            _str_Domain = Value
        End Set
    End Property

    WriteOnly Property IPAddressServer() As String
        Set(ByVal Value As String)
            _str_IPAddress = Value
        End Set
    End Property


    WriteOnly Property Port() As String
        Set(ByVal Value As String)
            _str_Port = Value
        End Set
    End Property


    WriteOnly Property UserName() As String
        Set(ByVal Value As String)
            _str_UserName = Value
        End Set
    End Property
    WriteOnly Property Password() As String
        Set(ByVal Value As String)
            _str_Password = Value
        End Set
    End Property
    ''' <summary>
    ''' These values stay "" until a successful Connection. UserGroup comes from the title
    ''' attribute, PersonID from cn, SubDivision from Department and Division from Company.
    ''' </summary>
    ReadOnly Property UserGroup() As String
        Get
            Return _str_UserGroup
        End Get
    End Property

    ReadOnly Property PersonID() As String
        Get
            Return _str_PersonID
        End Get
    End Property
    ReadOnly Property SubDivision() As String
        Get
            Return _str_SubDivision
        End Get
    End Property

    ReadOnly Property Division() As String
        Get
            Return _str_Division
        End Get
    End Property
    ReadOnly Property DisplayName() As String
        Get
            Return _str_DisplayName
        End Get
    End Property
    ReadOnly Property FirstName() As String
        Get
            Return _str_FirstName
        End Get
    End Property
    ReadOnly Property Lastname() As String
        Get
            Return _str_LastName
        End Get
    End Property
    ReadOnly Property Description() As String
        Get
            Return _str_Description
        End Get
    End Property
    ReadOnly Property Email() As String
        Get
            Return _str_Email
        End Get
    End Property
    ReadOnly Property ValidUser() As Boolean
        Get
            Return _bool_ValidUser
        End Get
    End Property

    ReadOnly Property CallLib() As String
        Get
            Return _str_CallLib
        End Get
    End Property

    ReadOnly Property SearchRt() As String
        Get
            Return _str_SearchRoot
        End Get
    End Property
    ReadOnly Property FindOne() As String
        Get
            Return _str_FindOne
        End Get
    End Property

    ReadOnly Property ConSuccess() As String
        Get
            Return _str_ConSuccess
        End Get

    End Property
    ''' <summary>
    ''' Results come from one search plus a bind check, both under the caller's credentials. Any
    ''' failure, including wrong credentials or an unreachable server, ends in the Catch with
    ''' ValidUser False and the other fields left "".
    ''' </summary>
    Sub Connection()
        'ติดต่อกับ Sever Active Directory 
        Dim obj_NativeObject As Object
        ' Results of an earlier call are not kept.
        _bool_ValidUser = False
        _str_PersonID = ""
        _str_SubDivision = ""
        _str_Division = ""
        _str_UserGroup = ""
        _str_FirstName = ""
        _str_LastName = ""
        _str_DisplayName = ""
        _str_Description = ""
        _str_Email = ""
        'An empty password would be accepted as an unauthenticated bind
        If String.IsNullOrEmpty(_str_Password) Then Exit Sub
        Try
            str_RootPath = "LDAP://" & _str_IPAddress & ":" & _str_Port
            With DirEntry_DirectoryEntry
                .AuthenticationType = _aut_Authentication
                .Path = str_RootPath & "/" & _str_Domain
                ' This replaces the entry configured just above. Only the entry built here, with
                ' the user's own credentials and the authentication type, becomes the search root
                ' and is bound and closed later.
                DirEntry_DirectoryEntry = New DirectoryEntry(str_RootPath & "/" & _str_Domain, _str_UserName, _str_Password, _aut_Authentication)
            End With
            DirSearch_DirectorySearch.SearchRoot = DirEntry_DirectoryEntry
            ' The user name is escaped so characters such as * or ( cannot change the filter; for
            ' example "a*b" becomes "sAMAccountName=a\2ab".
            DirSearch_DirectorySearch.Filter = "sAMAccountName=" & EscapeLdapFilter(_str_UserName)
            ' FindOne returns Nothing when no account matches. The following Properties lookups
            ' then throw, and the Catch turns that into an invalid user.
            sr_SearchResult = DirSearch_DirectorySearch.FindOne()
            ' Reading NativeObject needs a bound entry, so it fails through the Catch if the
            ' credentials are not accepted.
            obj_NativeObject = DirEntry_DirectoryEntry.NativeObject
            'ถ้า Variable นี้ไม่ใช่ Null Value (หรือเท่ากับ Nothing) แสดงว่า Connect ติดกับ Server Active Directory นี้ได้นั่นเอง
            If Not (obj_NativeObject Is Nothing) Then

                ' Attributes are copied only when they hold exactly one value. An absent or
                ' multi-valued attribute leaves its field "".
                If sr_SearchResult.Properties("cn").Count = 1 Then
                    ' IIf returns Object, and assigning it to the String field converts it back to
                    ' text.
                    _str_PersonID = IIf(sr_SearchResult.Properties("cn")(0) Is Nothing, "", _
                        sr_SearchResult.Properties("cn")(0).ToString)
                End If

                If sr_SearchResult.Properties("givenName").Count = 1 Then
                    _str_FirstName = IIf(sr_SearchResult.Properties("givenName")(0) Is Nothing, "", _
                        sr_SearchResult.Properties("givenName")(0).ToString)
                End If
                If sr_SearchResult.Properties("sn").Count = 1 Then
                    _str_LastName = IIf(sr_SearchResult.Properties("sn")(0) Is Nothing, "", _
                        sr_SearchResult.Properties("sn")(0).ToString)
                End If

                If sr_SearchResult.Properties("DisplayName").Count = 1 Then
                    _str_DisplayName = IIf(sr_SearchResult.Properties("DisplayName")(0) Is Nothing, "", _
                        sr_SearchResult.Properties("DisplayName")(0).ToString)
                End If

                If sr_SearchResult.Properties("Department").Count = 1 Then
                    _str_SubDivision = IIf(sr_SearchResult.Properties("Department")(0) Is Nothing, "", _
                        sr_SearchResult.Properties("Department")(0).ToString)
                End If

                If sr_SearchResult.Properties("Company").Count = 1 Then
                    _str_Division = IIf(sr_SearchResult.Properties("Company")(0) Is Nothing, "", _
                        sr_SearchResult.Properties("Company")(0).ToString)
                End If

                If sr_SearchResult.Properties("Mail").Count = 1 Then
                    _str_Email = IIf(sr_SearchResult.Properties("Mail")(0) Is Nothing, "", _
                        sr_SearchResult.Properties("Mail")(0).ToString)
                End If

                If sr_SearchResult.Properties("Description").Count = 1 Then
                    _str_Description = IIf(sr_SearchResult.Properties("Description")(0) Is Nothing, "", _
                        sr_SearchResult.Properties("Description")(0).ToString)
                End If

                If sr_SearchResult.Properties("title").Count = 1 Then
                    _str_UserGroup = IIf(sr_SearchResult.Properties("title") Is Nothing, "", _
                        sr_SearchResult.Properties("title")(0).ToString)
                End If

                ' Because the comparison is against "", any non-empty mail value marks the user
                ' valid. An account that binds but lacks exactly one mail value stays invalid.
                If StrComp(_str_Email, "", vbTextCompare) <> 0 Then
                    _bool_ValidUser = True
                End If

            End If

        Catch ex As Exception

            ' The error itself is discarded, so callers can tell only that validation failed, not
            ' why.
            _bool_ValidUser = False

        End Try

    End Sub
    ''' <summary>
    ''' Closes only the entry created by the most recent Connection. A failure is reported in a
    ''' message box rather than rethrown, so callers never see an exception from Close.
    ''' </summary>
    Sub Close()
        Try
            DirEntry_DirectoryEntry.Close()
        Catch ex As Exception
            MsgBox("เกิดข้อผิดพลาดในการยกเลิการติดต่อกับฐานข้อมูล Active Directory")
        End Try
    End Sub
    ''' <summary>
    ''' Replaces the LDAP filter special characters backslash, asterisk, both parentheses and NUL
    ''' with a backslash and two hex digits, and copies every other character unchanged. For example
    ''' "j(o)" becomes "j\28o\29", and Nothing yields "".
    ''' </summary>
    Private Function EscapeLdapFilter(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Dim sb As New System.Text.StringBuilder
        For Each c As Char In value
            Select Case c
                ' Backslash gets its own escape so a backslash already in the name cannot join the
                ' following characters into a different escape sequence.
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
        Return sb.ToString()
    End Function
End Class
