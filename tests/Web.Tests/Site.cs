using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Security.Cryptography;
using System.Text;
using System.Xml.Linq;
using Mono.Data.Sqlite;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace WebTests
{
    // The running site (web/start.sh), its data folder, and the data each test starts from.
    public static class Site
    {
        public const string Url = "http://127.0.0.1:8090/";
        public const string Org = "ACME000001";
        public static readonly string Data = FindData();

        private static string FindData()
        {
            var run = Environment.GetEnvironmentVariable("WEB_RUN");
            if (!string.IsNullOrEmpty(run)) return Path.Combine(run, "data");
            var d = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory);
            while (d != null && !File.Exists(Path.Combine(d.FullName, "Email2DB.slnx"))) d = d.Parent;
            return Path.Combine(d.FullName, "web", "run", "data");
        }

        public static string Hash(string s) => Convert.ToBase64String(MD5.Create().ComputeHash(Encoding.UTF8.GetBytes(s)));

        private static SqliteCommand Command(SqliteConnection c, string sql, object[] args)
        {
            var cmd = new SqliteCommand(sql, c);
            for (int i = 0; i < args.Length; i++) cmd.Parameters.AddWithValue("@p" + i, args[i]);
            return cmd;
        }

        public static void Exec(string db, string sql, params object[] args)
        {
            using (var c = new SqliteConnection("Data Source=" + Path.Combine(Data, db + ".db3")))
            {
                c.Open();
                Command(c, sql, args).ExecuteNonQuery();
            }
        }

        public static object Scalar(string db, string sql, params object[] args)
        {
            using (var c = new SqliteConnection("Data Source=" + Path.Combine(Data, db + ".db3")))
            {
                c.Open();
                return Command(c, sql, args).ExecuteScalar();
            }
        }

        public static string OrgXml(string id, string name) =>
            $"<Organization><ID>{id}</ID><Name>{name}</Name><EmailAddress>info@{name.ToLower()}.example</EmailAddress>" +
            "<CreatedOn>2026-01-01 00:00:00</CreatedOn><MaxClients>10</MaxClients><Enabled>-1</Enabled></Organization>";

        public static string UserXml(string id, string name, string password, string org, bool admin) =>
            $"<User><ID>{id}</ID><UserName>{name}</UserName><Password>{Hash(password)}</Password><Fullname>{name}</Fullname>" +
            $"<Email>{name}@example.com</Email><OrganizationID>{org}</OrganizationID><OrganizationAdmin>-1</OrganizationAdmin>" +
            (admin ? "<Admin>-1</Admin>" : "") + "</User>";

        // Two organisations: "Default" with the administrator the server stand-in knows (admin/admin), and
        // "Acme" with user alice/secret, two accounts (A1 takes client messages, with trigger T1 and its
        // validation V1 asking yes/no with one hidden survey field), two folders.
        public static void Reset()
        {
            foreach (var t in new[] { "Organizations", "Users", "Accounts", "Triggers", "Folders" }) Exec("MetaData", "DELETE FROM " + t);
            foreach (var t in new[] { "Organizations", "MessageStore", "SentItems", "MessageLog", "Folders", "PendingClientUpdates", "OutBox" })
                Exec("MessageStore", "DELETE FROM " + t);
            Exec("EdgeQueue", "DELETE FROM EdgeQueue");
            foreach (var db in new[] { "MetaData", "MessageStore" })
            {
                Exec(db, "INSERT INTO Organizations(ID,Name,XML) VALUES ('1','Default',@p0)", OrgXml("1", "Default"));
                Exec(db, "INSERT INTO Organizations(ID,Name,XML) VALUES (@p0,'Acme',@p1)", Org, OrgXml(Org, "Acme"));
            }
            Exec("MetaData", "INSERT INTO Users(UserID,UserName,OrganizationID,XML) VALUES ('1','admin','1',@p0)", UserXml("1", "admin", "admin", "1", true));
            Exec("MetaData", "INSERT INTO Users(UserID,UserName,OrganizationID,XML) VALUES ('U1','alice',@p0,@p1)", Org, UserXml("U1", "alice", "secret", Org, false));
            Exec("MetaData", "INSERT INTO Accounts(AccountID,OrganizationID,OrderBy,XML) VALUES ('A1',@p0,1,@p1)", Org,
                $"<Account><AccountID>A1</AccountID><OrganizationID>{Org}</OrganizationID><Enabled>-1</Enabled><Name>Orders</Name>" +
                "<DropBox>-1</DropBox><DropBoxToAddress>orders@acme.example</DropBoxToAddress><DropBoxSubject>Dropped in</DropBoxSubject></Account>");
            Exec("MetaData", "INSERT INTO Accounts(AccountID,OrganizationID,OrderBy,XML) VALUES ('A2',@p0,2,@p1)", Org,
                $"<Account><AccountID>A2</AccountID><OrganizationID>{Org}</OrganizationID><Enabled>-1</Enabled><Name>Support</Name></Account>");
            Exec("MetaData", "INSERT INTO Triggers(AccountID,OrderBy,XML) VALUES ('A1',1,@p0)",
                "<Trigger><TriggerID>T1</TriggerID><TriggerEnabled>-1</TriggerEnabled><TriggerName>New order</TriggerName><Trigger.Actions>" +
                "<Trigger.Action><Class>Validation</Class><ID>V1</ID><ShowYesNoButtons>-1</ShowYesNoButtons><SurveyFieldsXML><Field><Name>Qty</Name>" +
                "<Enabled>Y</Enabled><Prompt>hidden</Prompt><Type>Text</Type><Default>1</Default><AssignTo>Quantity</AssignTo></Field></SurveyFieldsXML>" +
                "</Trigger.Action></Trigger.Actions></Trigger>");
            Exec("MessageStore", "INSERT INTO Folders(FolderID,FolderName,Parent,AccountID,UserID,Email,OrganizationID,OrderBy) VALUES ('F1','Inbox','','A1','','in@acme.example',@p0,1)", Org);
            Exec("MessageStore", "INSERT INTO Folders(FolderID,FolderName,Parent,AccountID,UserID,Email,OrganizationID,OrderBy) VALUES ('F2','Archive','F1','','','',@p0,2)", Org);
        }

        // A message in the message store; returns its RecordNo.
        public static long AddStored(string subject, string mime, bool match = true, bool success = true, int flags = 0, string folder = "F1", string guid = null)
        {
            int split = mime.IndexOf("\r\n\r\n");
            Exec("MessageStore", "INSERT INTO MessageStore(Guid,UID,Source,OrganizationID,AccountID,FolderID,TriggerID,Subject,FromAddress,ToAddress," +
                "Importance,Sensitivity,MessageDate,ProcessedDate,MessageFlags,MessageSize,TriggerMatch,TriggerSuccess,TriggerError,Attachments," +
                "Keywords,MessageDigest,HasFullBody,Headers,Body) VALUES (@p0,@p1,'Mail',@p2,'A1',@p3,'T1',@p4,'bob@example.com','orders@acme.example'," +
                "1,0,'2026-12-01 10:00:00','2026-12-01 10:01:00',@p5,@p6,@p7,@p8,'',0,'','',1,@p9,@p10)",
                guid ?? Guid.NewGuid().ToString(), "<" + Guid.NewGuid() + "@example.com>", Org, folder, subject, flags, mime.Length,
                match, success, mime.Substring(0, split + 2), mime.Substring(split + 4));
            return (long)Scalar("MessageStore", "SELECT max(RecordNo) FROM MessageStore");
        }

        public static string Mime(string subject, string body = "Hello") =>
            "From: Bob <bob@example.com>\r\nTo: orders@acme.example\r\nSubject: " + subject + "\r\nMessage-ID: <" + Guid.NewGuid() +
            "@example.com>\r\nDate: Tue, 01 Dec 2026 10:00:00 +0000\r\nContent-Type: text/plain\r\n\r\n" + body + "\r\n";

        public static HttpClient Client() => new HttpClient(new HttpClientHandler { CookieContainer = new CookieContainer(), AllowAutoRedirect = true }) { BaseAddress = new Uri(Url), Timeout = TimeSpan.FromSeconds(100) };

        // A web method through the service's HttpPost form; the answer's text.
        public static string Call(string method, params string[] nameValues)
        {
            var form = new List<KeyValuePair<string, string>>();
            for (int i = 0; i < nameValues.Length; i += 2) form.Add(new KeyValuePair<string, string>(nameValues[i], nameValues[i + 1]));
            using (var c = Client())
            {
                var r = c.PostAsync("Email2DBws.asmx/" + method, new FormUrlEncodedContent(form)).Result;
                var text = r.Content.ReadAsStringAsync().Result;
                Assert.True(r.IsSuccessStatusCode, text);
                var x = XDocument.Parse(text).Root;
                return x.Attribute(XName.Get("nil", "http://www.w3.org/2001/XMLSchema-instance")) != null ? null : x.Value;
            }
        }

        public static string Get(string pathAndQuery)
        {
            using (var c = Client()) return c.GetStringAsync(pathAndQuery).Result;
        }
    }
}
