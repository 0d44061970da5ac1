using System;
using System.Linq;
using System.Net.Http;
using System.Xml.Linq;
using Xunit;
using static WebTests.Site;

namespace WebTests
{
    // The web service's methods (Email2DBws.asmx) through the HttpPost forms.
    public class WebServiceTests
    {
        public WebServiceTests() { Reset(); }

        [Fact]
        public void HealthTestRefusesWithoutTheLicenceHash()
        {
            Assert.Equal("Error:Access Denied", Call("Test", "Authentication", "not-the-serial"));
        }

        [Fact]
        public void EdgeIntakeAndLogRefuseWithoutTheLicenceHash()
        {
            Assert.Equal("Error:Access denied", Call("AddMessageFromEdge", "Authentication", "x", "MimeText", Mime("From edge")));
            Assert.Equal("Error:Access denied", Call("AddToLog", "Authentication", "x", "MessageText", "line", "MessageRecordNo", "1",
                "MessageUID", "u", "OrganizationID", Org, "AccountID", "A1", "TriggerID", "T1", "Source", "Mail", "NodeName", "n", "NodeType", "Edge"));
            Assert.Equal(0L, Scalar("EdgeQueue", "SELECT count(*) FROM EdgeQueue"));
            Assert.Equal(0L, Scalar("MessageStore", "SELECT count(*) FROM MessageLog"));
        }

        [Fact]
        public void AddMessageQueuesTheMessageForItsAccount()
        {
            Assert.Equal("OK", Call("AddMessage", "UserName", "alice", "Password", "secret", "AccountID", "A1", "TriggerID", "", "MimeText", Mime("Order 1")));
            Assert.Equal("A1|WebService|99", Scalar("EdgeQueue", "SELECT AccountID||'|'||Source||'|'||Processed FROM EdgeQueue"));
            var mime = (string)Scalar("EdgeQueue", "SELECT Mime FROM EdgeQueue");
            Assert.Contains("Subject: Order 1", mime);
            Assert.Contains("Email2DB-AccountID: A1", mime);
        }

        [Fact]
        public void AddMessageTakesPlainTextAsTheBodyWithTheAccountsDropBoxSubject()
        {
            Assert.Equal("OK", Call("AddMessage", "UserName", "alice", "Password", Hash("secret"), "AccountID", "A1", "TriggerID", "T1", "MimeText", "just text"));
            Assert.Equal(0L, Scalar("EdgeQueue", "SELECT Processed FROM EdgeQueue"));
            var mime = (string)Scalar("EdgeQueue", "SELECT Mime FROM EdgeQueue");
            Assert.Contains("Subject: Dropped in", mime);
            Assert.Contains("orders@acme.example", mime);
            Assert.Contains("Email2DB-TriggerID: T1", mime);
        }

        [Fact]
        public void AddMessageRefusesWrongInput()
        {
            string Add(string user, string pw, string account, string text) =>
                Call("AddMessage", "UserName", user, "Password", pw, "AccountID", account, "TriggerID", "", "MimeText", text);
            Assert.Equal("Error:Access Denied", Add("alice", "wrong", "A1", "x"));
            Assert.Equal("Error:Account does not exist", Add("alice", "secret", "ZZ", "x"));
            Assert.Equal("Error:Client not enabled for this Account", Add("alice", "secret", "A2", "x"));
            Assert.Equal("Error:Account not assigned to user", Add("admin", "admin", "A1", "x"));
            Assert.Equal("Error:No Message Text", Add("alice", "secret", "A1", ""));
            Assert.Equal(0L, Scalar("EdgeQueue", "SELECT count(*) FROM EdgeQueue"));
        }

        [Fact]
        public void AddMessageAndHeadersJoinsTheHeadersToTheText()
        {
            Assert.Equal("OK", Call("AddMessageAndHeaders", "UserName", "alice", "Password", "secret", "AccountID", "A1", "TriggerID", "",
                "MimeText", "Body text", "Headers", "Subject: With headers\r\nEmail2DB-TriggerID: T1"));
            Assert.Equal(0L, Scalar("EdgeQueue", "SELECT Processed FROM EdgeQueue"));
            var mime = (string)Scalar("EdgeQueue", "SELECT Mime FROM EdgeQueue");
            Assert.Contains("Subject: With headers", mime);
            Assert.Contains("Body text", mime);
            Assert.Equal("Error:Access Denied", Call("AddMessageAndHeaders", "UserName", "nobody", "Password", "x", "AccountID", "A1", "TriggerID", "",
                "MimeText", "Body", "Headers", ""));
        }

        [Fact]
        public void IsNewMessageGivesTheStoredRecordNumberOrZero()
        {
            long rec = AddStored("Stored", Mime("Stored"));
            var uid = (string)Scalar("MessageStore", "SELECT UID FROM MessageStore WHERE RecordNo=@p0", rec);
            Assert.Equal(rec.ToString(), Call("IsNewMessage", "AccountID", "A1", "UID", uid, "Source", "Mail"));
            Assert.Equal("0", Call("IsNewMessage", "AccountID", "A1", "UID", "<unknown@example.com>", "Source", "Mail"));
        }

        [Fact]
        public void AccountsXmlListsTheUsersOrganisationsAccounts()
        {
            var xml = Call("GetAccountsXML", "UserName", "alice", "Password", "secret");
            Assert.Contains("<AccountID>A1</AccountID>", xml);
            Assert.Contains("<AccountID>A2</AccountID>", xml);
            Assert.Contains("<TriggerID>T1</TriggerID>", xml);
            var plain = Call("GetAccountsXMLWithoutTriggers", "UserName", "alice", "Password", "secret");
            Assert.Contains("<AccountID>A1</AccountID>", plain);
            Assert.DoesNotContain("<TriggerID>", plain);
            Assert.DoesNotContain("<AccountID>", Call("GetAccountsXML", "UserName", "admin", "Password", "admin"));
            Assert.Equal("Error:Access Denied", Call("GetAccountsXML", "UserName", "alice", "Password", "wrong"));
        }

        [Fact]
        public void TriggersXmlOnlyForTheUsersOwnAccount()
        {
            var xml = Call("GetTriggersXML", "UserName", "alice", "Password", "secret", "AccountID", "A1");
            Assert.StartsWith("<Triggers>", xml.Trim());
            Assert.Contains("<TriggerName>New order</TriggerName>", xml);
            Assert.Equal("Error:Account not assigned to user", Call("GetTriggersXML", "UserName", "admin", "Password", "admin", "AccountID", "A1"));
            Assert.Equal("Error:Account does not exist", Call("GetTriggersXML", "UserName", "alice", "Password", "secret", "AccountID", "ZZ"));
        }

        [Fact]
        public void UsersXmlListsTheOrganisationsUsers()
        {
            var xml = Call("GetUsersXML", "UserName", "alice", "Password", "secret");
            Assert.Contains("<UserName>alice</UserName>", xml);
            Assert.DoesNotContain("<UserName>admin</UserName>", xml);
            Assert.Equal("Error:Access Denied", Call("GetUsersXML", "UserName", "carol", "Password", "secret"));
        }

        [Fact]
        public void FoldersXmlListsTheOrganisationsFolders()
        {
            var xml = Call("GetFoldersXML", "UserName", "alice", "Password", "secret");
            Assert.Contains("<ID>F1</ID>", xml);
            Assert.Contains("<Name>Archive</Name>", xml);
            Assert.Contains("<Parent>F1</Parent>", xml);
            Assert.Equal("Error:Access Denied", Call("GetFoldersXML", "UserName", "alice", "Password", ""));
        }

        [Fact]
        public void OrganizationXmlCountsForAnAdministrator()
        {
            AddStored("One", Mime("One"));
            var xml = Call("GetOrganizationXML", "UserName", "admin", "Password", "admin", "OrganizationName", "Acme");
            Assert.Contains("<ID>" + Org + "</ID>", xml);
            Assert.Contains("<TotalAccounts>2</TotalAccounts>", xml);
            Assert.Contains("<TotalUsers>1</TotalUsers>", xml);
            Assert.Contains("<TotalMessages>1</TotalMessages>", xml);
            Assert.Contains("<LastProcessedDate>2026-12-01", xml);
            Assert.Equal("Error:Access Denied", Call("GetOrganizationXML", "UserName", "alice", "Password", "secret", "OrganizationName", "Acme"));
            Assert.Equal("Error: Organization Does Not Exist", Call("GetOrganizationXML", "UserName", "admin", "Password", "admin", "OrganizationName", "Nope"));
        }
    
        [Fact]
        public void SoapCallAnswersAsTheLyncClientsProxyExpects()
        {
            const string ns = "http://www.mailstore-vendor.example/webservices";
            var envelope = "<?xml version=\"1.0\" encoding=\"utf-8\"?><soap:Envelope xmlns:soap=\"http://schemas.xmlsoap.org/soap/envelope/\"><soap:Body>" +
                $"<GetUsersXML xmlns=\"{ns}\"><UserName>alice</UserName><Password>secret</Password></GetUsersXML></soap:Body></soap:Envelope>";
            using (var c = Client())
            {
                var request = new HttpRequestMessage(HttpMethod.Post, "Email2DBws.asmx") { Content = new StringContent(envelope, System.Text.Encoding.UTF8, "text/xml") };
                request.Headers.Add("SOAPAction", "\"" + ns + "/GetUsersXML\"");
                var answer = XDocument.Parse(c.SendAsync(request).Result.Content.ReadAsStringAsync().Result);
                Assert.Contains("<UserName>alice</UserName>", answer.Descendants(XName.Get("GetUsersXMLResult", ns)).Single().Value);
            }
        }
    }
}
