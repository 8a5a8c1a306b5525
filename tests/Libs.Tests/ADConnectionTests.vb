' ADConnection.AD against slapd on 127.0.0.1:3891 with tests/ldap/accounts.ldif (scripts/test-libs.sh starts it).
Imports Xunit

Public Class ADConnectionTests
    ''' <summary>
    ''' Connection runs and Close follows before the instance is returned, so the tests read every
    ''' property after Close.
    ''' </summary>
    Private Function Connect(user As String, pwd As String) As ADConnection.AD
        Dim ad As New ADConnection.AD
        ad.IPAddressServer = "127.0.0.1"
        ad.Port = "3891"
        ad.Domain = "dc=example,dc=com"
        ad.UserName = user
        ad.Password = pwd
        ad.Connection()
        ad.Close()
        Return ad
    End Function

    <Fact>
    Public Sub Connection_RightPassword_ReadsTheAccount()
        Dim ad = Connect("bob", "bob-pw")
        Assert.True(ad.ValidUser)
        ' PersonID is expected to hold the same name as DisplayName.
        Assert.Equal({"Bob Jones", "Bob", "Jones", "Bob Jones", "Circulation", "Central Library", "bob@example.com", "Loan desk", "librarian"},
                     {ad.PersonID, ad.FirstName, ad.Lastname, ad.DisplayName, ad.SubDivision, ad.Division, ad.Email, ad.Description, ad.UserGroup})
    End Sub

    <Fact>
    Public Sub Connection_WrongPasswordOrNoMail_NotValid()
        Assert.False(Connect("bob", "wrong").ValidUser)
        ' Carol's entry is read, but without mail she is not valid.
        Dim carol = Connect("carol", "carol-pw")
        Assert.False(carol.ValidUser)
        Assert.Equal("Carol White", carol.PersonID)
        ' Carol, who has no mail, on an instance where bob signed in before
        Dim ad = Connect("bob", "bob-pw")
        ad.UserName = "carol"
        ad.Password = "carol-pw"
        ad.Connection()
        Assert.False(ad.ValidUser)
        Assert.Equal("", ad.Email)
    End Sub

    <Fact>
    Public Sub Connection_StarInUserName_ReadsOnlyThatAccount()
        ' The star is taken literally, so only the account named "bo*" is read.
        Assert.Equal("Bo Star", Connect("bo*", "bostar-pw").PersonID)
    End Sub
End Class
