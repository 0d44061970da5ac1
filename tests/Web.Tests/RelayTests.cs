using System;
using Xunit;
using static WebTests.Site;

namespace WebTests
{
    // Organisation and user administration, relayed to the Email2DB server stand-in (.ci/services/server.sh,
    // https://127.0.0.1:8005, user admin / password admin sent as its base64 MD5 hash).
    public class RelayTests
    {
        private static readonly string Pw = Hash("admin");
        public RelayTests() { Reset(); }

        [Fact]
        public void GetFromServerAndPostToServerPassThrough()
        {
            Assert.Contains("<Licence>", Call("GetFromServer", "PageName", "getlicence.xml", "UserName", "admin", "Password", Pw, "QueryString", "nodename=web"));
            Assert.Equal("OK", Call("PostToServer", "PageName", "postuser.xml", "UserName", "admin", "Password", Pw, "QueryString", "userid=U7",
                "XML", UserXml("U7", "dave", "pw", "1", false)));
            Assert.Contains("<UserName>dave</UserName>", Call("GetFromServer", "PageName", "getuser.xml", "UserName", "admin", "Password", Pw, "QueryString", "userid=U7"));
            Assert.StartsWith("Error:", Call("GetFromServer", "PageName", "getlicence.xml", "UserName", "admin", "Password", "wrong", "QueryString", ""));
        }

        [Fact]
        public void OrganisationIsCreatedUpdatedAndDeletedOnTheServer()
        {
            Assert.Equal("OK", Call("UpdateOrganization", "MyUserName", "admin", "MyPassword", Pw, "OrganizationName", "Acme", "EmailAddress", "info@acme.example",
                "MaxUsers", "5", "MaxMessagesPerMonth", "100", "TrialAccount", "n", "DefaultUserName", "alice", "DefaultUserPassword", "",
                "DefaultUserFullName", "Alice", "UTCOffsetMins", "60"));
            var org = Call("GetFromServer", "PageName", "getorganizations.xml", "UserName", "admin", "Password", Pw, "QueryString", "");
            Assert.Contains("<ID>" + Org + "</ID>", org);
            Assert.Contains("<MaxClients>5</MaxClients>", org);
            Assert.Contains("<Password>" + Hash("secret") + "</Password>",
                Call("GetFromServer", "PageName", "getuser.xml", "UserName", "admin", "Password", Pw, "QueryString", "userid=U1"));
            Assert.Equal("OK", Call("UpdateOrganizationTrialAccount", "MyUserName", "admin", "MyPassword", Pw, "OrganizationName", "Acme",
                "TrialAccount", "yes", "TrialExpires", "2027-01-31", "MaxUsers", "", "MaxMessagesPerMonth", ""));
            Assert.Contains("<EvaluationExpires>2027-01-31", Call("GetFromServer", "PageName", "getorganizations.xml", "UserName", "admin", "Password", Pw, "QueryString", ""));
            Assert.Equal("OK", Call("DeleteOrganization", "MyUserName", "admin", "MyPassword", Pw, "OrganizationName", "Acme"));
            Assert.DoesNotContain("<ID>" + Org + "</ID>", Call("GetFromServer", "PageName", "getorganizations.xml", "UserName", "admin", "Password", Pw, "QueryString", ""));
        }

        [Fact]
        public void OrganisationAdministrationRefusesWrongInput()
        {
            string Update(string user, string pw, string org, string email, string defaultUser) =>
                Call("UpdateOrganization", "MyUserName", user, "MyPassword", pw, "OrganizationName", org, "EmailAddress", email, "MaxUsers", "",
                    "MaxMessagesPerMonth", "", "TrialAccount", "", "DefaultUserName", defaultUser, "DefaultUserPassword", "x", "DefaultUserFullName", "", "UTCOffsetMins", "");
            Assert.Equal("Error:Access Denied", Update("alice", "secret", "Acme", "a@b.c", "alice"));
            Assert.Equal("Error:You must specify the organization email address", Update("admin", Pw, "Acme", "", "alice"));
            Assert.Equal("Error: Username must be unique", Update("admin", Pw, "NewOrg", "a@b.c", "alice"));
            Assert.Equal("Error: Existing user with the same name exists in a different Organization", Update("admin", Pw, "Default", "a@b.c", "alice"));
            Assert.Equal("Error: Organization Acme2 does not exist", Call("DeleteOrganization", "MyUserName", "admin", "MyPassword", Pw, "OrganizationName", "Acme2"));
            Assert.Equal("Error:Must be Admin user to delete", Call("DeleteOrganization", "MyUserName", "alice", "MyPassword", "secret", "OrganizationName", "Acme"));
        }

        [Fact]
        public void UserIsAddedAndDeletedOnTheServer()
        {
            Assert.Equal("OK", Call("UpdateUser", "MyUserName", "admin", "MyPassword", Pw, "UserName", "carol", "FullName", "Carol", "Password", "pw",
                "Administrator", "no", "EmailAddresses", "carol@example.com"));
            var users = Call("GetFromServer", "PageName", "getusers.xml", "UserName", "admin", "Password", Pw, "QueryString", "");
            Assert.Contains("<UserName>carol</UserName>", users);
            Assert.Contains("<Password>" + Hash("pw") + "</Password>", users);
            Exec("MetaData", "INSERT INTO Users(UserID,UserName,OrganizationID,XML) VALUES ('U9','erin','1',@p0)", UserXml("U9", "erin", "pw", "1", false));
            Assert.Equal("OK", Call("UpdateUser", "MyUserName", "admin", "MyPassword", Pw, "UserName", "erin", "FullName", "Erin", "Password", "",
                "Administrator", "no", "EmailAddresses", ""));
            Assert.Contains("<Password>" + Hash("pw") + "</Password>",
                Call("GetFromServer", "PageName", "getuser.xml", "UserName", "admin", "Password", Pw, "QueryString", "userid=U9"));
            Assert.Equal("Error:Specified username does not exist", Call("DeleteUser", "MyUserName", "admin", "MyPassword", Pw, "UserName", "carol"));
            Assert.Equal("Error:Must be an Admin user to delete", Call("DeleteUser", "MyUserName", "alice", "MyPassword", "secret", "UserName", "alice"));
            Assert.Equal("OK", Call("DeleteUser", "MyUserName", "admin", "MyPassword", Pw, "UserName", "erin"));
            Assert.DoesNotContain("<UserName>erin</UserName>", Call("GetFromServer", "PageName", "getusers.xml", "UserName", "admin", "Password", Pw, "QueryString", ""));
            Assert.Equal("Error:No username", Call("UpdateUser", "MyUserName", "admin", "MyPassword", Pw, "UserName", "", "FullName", "", "Password", "",
                "Administrator", "", "EmailAddresses", ""));
        }

        [Fact]
        public void UsageForMonthComesFromTheServer()
        {
            var usage = Call("GetOrganizationUsageForMonth", "UserName", "admin", "Password", Pw, "OrganizationName", "Default", "DateInMonth", "2026-12-15");
            Assert.Matches("^In:\\d+\r?\nOut:\\d+\r?\nBytes:\\d+\r?\n$", usage);
            Assert.Equal("Error:Access Denied", Call("GetOrganizationUsageForMonth", "UserName", "alice", "Password", "secret", "OrganizationName", "Acme", "DateInMonth", ""));
        }
    }
}
