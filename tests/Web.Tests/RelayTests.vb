''' <summary>
''' Organisation and user administration, relayed to the Email2DB server stand-in (.ci/services/server.sh,
''' https://127.0.0.1:8005, user admin / password admin sent as its base64 MD5 hash).
''' </summary>
Public Class RelayTests
    ''' <summary>
    ''' Hashed once for the class. Admin calls that should succeed send this value rather than the
    ''' plain password.
    ''' </summary>
    Private Shared ReadOnly Pw As String = Hash("admin")

    ''' <summary>
    ''' Runs before each fact, since xUnit makes a new instance per test.
    ''' </summary>
    Public Sub New()
        Reset()
    End Sub

    ''' <summary>
    ''' Relays the page name and query through GetFromServer with the admin user and hashed
    ''' password. CallMethod's arguments alternate between name and value.
    ''' </summary>
    Private Shared Function FromServer(ByVal PageName As String, ByVal Query As String) As String
        Return CallMethod("GetFromServer", "PageName", PageName, "UserName", "admin", "Password", Pw, "QueryString", Query)
    End Function

    ''' <summary>
    ''' A user posted through PostToServer can be read back through GetFromServer. Admin sends its
    ''' hash while dave sends his plain password holding &amp;, + and &lt;, and both calls succeed.
    ''' A wrong admin password gives an answer starting with Error:.
    ''' </summary>
    <Fact>
    Public Sub GetFromServerAndPostToServerPassThrough()
        Assert.Contains("<Licence>", FromServer("getlicence.xml", "nodename=web"))
        Assert.Equal("OK", CallMethod("PostToServer", "PageName", "postuser.xml", "UserName", "admin", "Password", Pw, "QueryString", "userid=U7",
            "XML", UserXml("U7", "dave", "R&D+<1>", "1", False)))
        Assert.Contains("<UserName>dave</UserName>", FromServer("getuser.xml", "userid=U7"))
        ' A user whose password holds URL characters.
        Assert.Equal("OK", CallMethod("PostToServer", "PageName", "postuser.xml", "UserName", "dave", "Password", "R&D+<1>", "QueryString", "userid=U8",
            "XML", UserXml("U8", "frank", "pw", "1", False)))
        Assert.Contains("<UserName>frank</UserName>", CallMethod("GetFromServer", "PageName", "getuser.xml", "UserName", "dave", "Password", "R&D+<1>", "QueryString", "userid=U8"))
        Assert.StartsWith("Error:", CallMethod("GetFromServer", "PageName", "getlicence.xml", "UserName", "admin", "Password", "wrong", "QueryString", ""))
    End Sub

    <Fact>
    Public Sub OrganisationIsCreatedUpdatedAndDeletedOnTheServer()
        ' MaxUsers 5 appears as MaxClients 5 in the organisation list. The empty
        ' DefaultUserPassword leaves user U1's stored password at the hash of its earlier one.
        Assert.Equal("OK", CallMethod("UpdateOrganization", "MyUserName", "admin", "MyPassword", Pw, "OrganizationName", "Acme", "EmailAddress", "info@acme.example",
            "MaxUsers", "5", "MaxMessagesPerMonth", "100", "TrialAccount", "n", "DefaultUserName", "alice", "DefaultUserPassword", "",
            "DefaultUserFullName", "Alice", "UTCOffsetMins", "60"))
        Dim Orgs As String = FromServer("getorganizations.xml", "")
        Assert.Contains("<ID>" & Org & "</ID>", Orgs)
        Assert.Contains("<MaxClients>5</MaxClients>", Orgs)
        Assert.Contains("<Password>" & Hash("secret") & "</Password>", FromServer("getuser.xml", "userid=U1"))
        ' Empty MaxUsers and MaxMessagesPerMonth are accepted, and the trial expiry comes back as
        ' EvaluationExpires.
        Assert.Equal("OK", CallMethod("UpdateOrganizationTrialAccount", "MyUserName", "admin", "MyPassword", Pw, "OrganizationName", "Acme",
            "TrialAccount", "yes", "TrialExpires", "2027-01-31", "MaxUsers", "", "MaxMessagesPerMonth", ""))
        Assert.Contains("<EvaluationExpires>2027-01-31", FromServer("getorganizations.xml", ""))
        Assert.Equal("OK", CallMethod("DeleteOrganization", "MyUserName", "admin", "MyPassword", Pw, "OrganizationName", "Acme"))
        Assert.DoesNotContain("<ID>" & Org & "</ID>", FromServer("getorganizations.xml", ""))
    End Sub

    <Fact>
    Public Sub OrganisationAdministrationRefusesWrongInput()
        ' Update varies only the caller, organisation, email address and default user, and each
        ' case below trips a different check. The expected texts are exact: some have a space
        ' after Error: and some do not.
        Dim Update = Function(User As String, UserPw As String, OrgName As String, Email As String, DefaultUser As String) CallMethod("UpdateOrganization",
            "MyUserName", User, "MyPassword", UserPw, "OrganizationName", OrgName, "EmailAddress", Email, "MaxUsers", "", "MaxMessagesPerMonth", "",
            "TrialAccount", "", "DefaultUserName", DefaultUser, "DefaultUserPassword", "x", "DefaultUserFullName", "", "UTCOffsetMins", "")
        Assert.Equal("Error:Access Denied", Update("alice", "secret", "Acme", "a@b.c", "alice"))
        Assert.Equal("Error:You must specify the organization email address", Update("admin", Pw, "Acme", "", "alice"))
        ' A new organisation whose default user name is already taken is refused. For the Default
        ' organisation, the same name is reported as belonging to another organisation.
        Assert.Equal("Error: Username must be unique", Update("admin", Pw, "NewOrg", "a@b.c", "alice"))
        Assert.Equal("Error: Existing user with the same name exists in a different Organization", Update("admin", Pw, "Default", "a@b.c", "alice"))
        Assert.Equal("Error: Organization Acme2 does not exist", CallMethod("DeleteOrganization", "MyUserName", "admin", "MyPassword", Pw, "OrganizationName", "Acme2"))
        Assert.Equal("Error:Must be Admin user to delete", CallMethod("DeleteOrganization", "MyUserName", "alice", "MyPassword", "secret", "OrganizationName", "Acme"))
    End Sub

    <Fact>
    Public Sub UserIsAddedAndDeletedOnTheServer()
        Assert.Equal("OK", CallMethod("UpdateUser", "MyUserName", "admin", "MyPassword", Pw, "UserName", "carol", "FullName", "Carol", "Password", "pw",
            "Administrator", "no", "EmailAddresses", "carol@example.com"))
        Dim Users As String = FromServer("getusers.xml", "")
        Assert.Contains("<UserName>carol</UserName>", Users)
        ' carol's password is stored as its hash.
        Assert.Contains("<Password>" & Hash("pw") & "</Password>", Users)
        Exec("MetaData", "INSERT INTO Users(UserID,UserName,OrganizationID,XML) VALUES ('U9','erin','1',@p0)", UserXml("U9", "erin", "pw", "1", False))
        ' erin is inserted into MetaData Users directly, and updating with an empty Password keeps
        ' the hash of the earlier one.
        Assert.Equal("OK", CallMethod("UpdateUser", "MyUserName", "admin", "MyPassword", Pw, "UserName", "erin", "FullName", "Erin", "Password", "",
            "Administrator", "no", "EmailAddresses", ""))
        Assert.Contains("<Password>" & Hash("pw") & "</Password>", FromServer("getuser.xml", "userid=U9"))
        ' carol, added through UpdateUser above, is reported as not existing, while erin, who has
        ' a MetaData row, is deleted. A non-admin caller is refused.
        Assert.Equal("Error:Specified username does not exist", CallMethod("DeleteUser", "MyUserName", "admin", "MyPassword", Pw, "UserName", "carol"))
        Assert.Equal("Error:Must be an Admin user to delete", CallMethod("DeleteUser", "MyUserName", "alice", "MyPassword", "secret", "UserName", "alice"))
        Assert.Equal("OK", CallMethod("DeleteUser", "MyUserName", "admin", "MyPassword", Pw, "UserName", "erin"))
        Assert.DoesNotContain("<UserName>erin</UserName>", FromServer("getusers.xml", ""))
        Assert.Equal("Error:No username", CallMethod("UpdateUser", "MyUserName", "admin", "MyPassword", Pw, "UserName", "", "FullName", "", "Password", "",
            "Administrator", "", "EmailAddresses", ""))
    End Sub

    <Fact>
    Public Sub UsageForMonthComesFromTheServer()
        ' Usage comes back as three lines, In, Out and Bytes, each a whole number, with CR
        ' optional before each LF. A non-admin caller is refused even with an empty DateInMonth.
        Dim Usage As String = CallMethod("GetOrganizationUsageForMonth", "UserName", "admin", "Password", Pw, "OrganizationName", "Default", "DateInMonth", "2026-12-15")
        Assert.Matches("^In:\d+\r?\nOut:\d+\r?\nBytes:\d+\r?\n$", Usage)
        Assert.Equal("Error:Access Denied", CallMethod("GetOrganizationUsageForMonth", "UserName", "alice", "Password", "secret", "OrganizationName", "Acme", "DateInMonth", ""))
    End Sub
End Class
