using System;
using System.IO;
using System.Net.Http;
using Xunit;
using static WebTests.Site;

namespace WebTests
{
    // The pages a client program reads (text or XML answers) and the upload and callback pages.
    public class PageTests
    {
        public PageTests() { Reset(); }

        [Fact]
        public void GetAccountsXmlPage()
        {
            var xml = Get("getaccountsxml.aspx?username=alice&password=secret");
            Assert.Contains("<AccountID>A1</AccountID>", xml);
            Assert.Contains("<TriggerID>T1</TriggerID>", xml);
            Assert.Equal("Error:Access Denied", Get("getaccountsxml.aspx?username=alice&password=wrong"));
        }

        [Fact]
        public void GetFoldersPage()
        {
            var xml = Get("getfolders.aspx?username=alice&password=secret");
            Assert.Contains("<Name>Inbox</Name>", xml);
            Assert.Contains("<Parent>F1</Parent>", xml);
            Assert.Equal("Error:Access Denied", Get("getfolders.aspx?username=mallory&password=secret"));
        }

        [Fact]
        public void DropBoxLoginGivesLicenceAndAccounts()
        {
            var xml = Get("dropboxlogin.aspx?username=alice&password=secret");
            Assert.Contains("<Licence>", xml);
            Assert.Contains("<OrganizationID>" + Org + "</OrganizationID>", xml);
            Assert.Contains("<OrganizationName>Acme</OrganizationName>", xml);
            Assert.Contains("<AccountID>A1</AccountID>", xml);
            Assert.Equal("Error:Access Denied", Get("dropboxlogin.aspx?username=alice&password="));
        }

        [Fact]
        public void PendingClientUpdateIsHandedOutOnce()
        {
            Exec("MessageStore", "INSERT INTO PendingClientUpdates(OrganizationID,Status,ForComputerName,XML) VALUES (@p0,0,'PC1','<Update>1</Update>')", Org);
            Assert.Equal("No Records", Get("getpendingclientupdate.aspx?username=alice&password=secret&nodename=PC2"));
            Assert.Equal("<Update>1</Update>", Get("getpendingclientupdate.aspx?username=alice&password=secret&nodename=PC1"));
            Assert.Equal(1L, Scalar("MessageStore", "SELECT Status FROM PendingClientUpdates"));
            Assert.NotNull(Scalar("MessageStore", "SELECT DateClientRequested FROM PendingClientUpdates"));
            Assert.Equal("No Records", Get("getpendingclientupdate.aspx?username=alice&password=secret&nodename=PC1"));
            Assert.Equal("Error:You must specify your username", Get("getpendingclientupdate.aspx?nodename=PC1"));
        }

        [Fact]
        public void GetMessageGivesTheMimeWithProcessingHeadersAndLog()
        {
            long rec = AddStored("Order 7", Mime("Order 7", "Seven pieces"), success: false);
            Exec("MessageStore", "INSERT INTO MessageLog(RecordNoMessage,UIDMessage,OrganizationID,AccountID,TriggerID,Source,NodeType,NodeName,DateStamp,Error,Line)" +
                " VALUES (@p0,'',@p1,'A1','T1','Mail',0,'','2026-12-01 10:01:00',0,'Trigger matched')", rec, Org);
            var mime = Get("getmessage.aspx?username=alice&password=secret&recordno=" + rec);
            Assert.Contains("Subject: Order 7", mime);
            Assert.Contains("Email2DB-ProcessedDate: 2026-12-01 10:01:00", mime);
            Assert.Contains("Email2DB-TriggerMatch: Y", mime);
            Assert.Contains("Email2DB-TriggerSuccess: N", mime);
            Assert.Contains("Email2DB-ViewID: " + Org, mime);
            Assert.Contains("Email2DBProcessLog.log", mime);
            Assert.Equal("Error:Message does not exist", Get("getmessage.aspx?username=alice&password=secret&recordno=" + (rec + 1)));
            Assert.Equal("Error:Access Denied", Get("getmessage.aspx?username=alice&password=wrong&recordno=" + rec));
            Assert.Equal("Error:No record number", Get("getmessage.aspx?username=alice&password=secret"));
        }

        [Fact]
        public void GetMessagePreviewListsAndDropsAttachments()
        {
            var mime = "From: bob@example.com\r\nTo: orders@acme.example\r\nSubject: With file\r\nMIME-Version: 1.0\r\n" +
                "Content-Type: multipart/mixed; boundary=\"b1\"\r\n\r\n--b1\r\nContent-Type: text/plain\r\n\r\nSee file\r\n--b1\r\n" +
                "Content-Type: text/plain; name=\"order.txt\"\r\nContent-Disposition: attachment; filename=\"order.txt\"\r\n\r\nline one\r\n--b1--\r\n";
            long rec = AddStored("With file", mime);
            var preview = Get("getmessage.aspx?username=alice&password=secret&preview=y&recordno=" + rec);
            Assert.Contains("Email2DB-Attachments: order.txt (", preview);
            Assert.DoesNotContain("line one", preview);
            Assert.Contains("See file", preview);
        }

        [Fact]
        public void GetMessageWithItsBodyInAzureNeedsTheAzureLicence()
        {
            long rec = AddStored("In blob", "Subject: In blob\r\nEmail2DBBlobName: m1.eml\r\nEmail2DBBlobURL: http://127.0.0.1:10000/devstoreaccount1/messages/m1.eml\r\n\r\nx\r\n");
            var answer = Get("getmessage.aspx?username=alice&password=secret&recordno=" + rec);
            Assert.Equal("Error:No licence key is installed for Blob. GetMessageBlob", answer);
        }

        [Fact]
        public void GetLogsByDayAndAfterARecord()
        {
            Exec("MessageStore", "INSERT INTO MessageLog(RecordNoMessage,UIDMessage,OrganizationID,AccountID,TriggerID,Source,NodeType,NodeName,DateStamp,Error,Line)" +
                " VALUES (5,'',@p0,'A1','T1','Mail',0,'','2026-12-01 10:01:00',0,'main line')", Org);
            Exec("MessageStore", "INSERT INTO MessageLog(RecordNoMessage,UIDMessage,OrganizationID,AccountID,TriggerID,Source,NodeType,NodeName,DateStamp,Error,Line)" +
                " VALUES (5,'',@p0,'A1','T1','Mail',1,'EDGE1','2026-12-01 10:02:00',1,'edge line')", Org);
            Exec("MessageStore", "INSERT INTO MessageLog(RecordNoMessage,UIDMessage,OrganizationID,AccountID,TriggerID,Source,NodeType,NodeName,DateStamp,Error,Line)" +
                " VALUES (6,'','1','A9','','Mail',0,'','2026-12-01 10:03:00',0,'other org')");
            long first = (long)Scalar("MessageStore", "SELECT min(RecordNo) FROM MessageLog");
            var day = Get("getlogs.aspx?username=alice&password=secret&fordate=2026-12-01");
            Assert.Equal(first + ",5,A1,T1,Mail,0,,2026-12-01 10:01:00,False,main line\n" + (first + 1) + ",5,A1,T1,Mail,1,EDGE1,2026-12-01 10:02:00,True,edge line\n", day);
            Assert.Equal("", Get("getlogs.aspx?username=alice&password=secret&fordate=2026-12-02"));
            Assert.StartsWith((first + 1) + ",5,", Get("getlogs.aspx?username=alice&password=secret&recordno=" + first));
            Assert.Equal("Error:Invalid date", Get("getlogs.aspx?username=alice&password=secret&fordate=notadate"));
            Assert.Equal("Error:Access Denied", Get("getlogs.aspx?username=alice&password=x"));
        }

        [Fact]
        public void LyncMessageIsTakenFromTheOutBoxOnce()
        {
            Exec("MessageStore", "INSERT INTO OutBox(AccountID,Status,ScheduledDate,Mime) VALUES (@p0,250,'2026-01-01 00:00:00','Subject: To Lync')", Org);
            Exec("MessageStore", "INSERT INTO OutBox(AccountID,Status,ScheduledDate,Mime) VALUES (@p0,250,'2999-01-01 00:00:00','Subject: Later')", Org);
            Assert.Equal("Subject: To Lync", Get("getlyncmessage.aspx?username=alice&password=secret"));
            Assert.Equal("No Messages", Get("getlyncmessage.aspx?username=alice&password=secret"));
            Assert.Equal(1L, Scalar("MessageStore", "SELECT count(*) FROM OutBox"));
            Assert.Equal("Error:Access Denied", Get("getlyncmessage.aspx?username=alice&password=wrong"));
        }

        [Fact]
        public void UploadSavesUnderTheOrganisationsFolder()
        {
            Directory.CreateDirectory(Path.Combine(Data, "Acme", "in"));
            string Upload(string query, string fileName)
            {
                using (var c = Client())
                {
                    var form = new MultipartFormDataContent();
                    form.Add(new ByteArrayContent(new byte[] { 65, 66, 67 }), "file", fileName);
                    return c.PostAsync("upload.aspx?" + query, form).Result.Content.ReadAsStringAsync().Result;
                }
            }
            Assert.Contains("<li>inorder.csv: 3 bytes</li>", Upload("username=alice&password=secret&folder=in", "order.csv"));
            Assert.Equal("ABC", File.ReadAllText(Path.Combine(Data, "Acme", "in", "order.csv")));
            Assert.Contains("Error: Access Denied", Upload("username=alice&password=wrong&folder=in", "x.csv"));
            Assert.Contains("Error: Invalid file path", Upload("username=alice&password=secret", "../../escape.csv"));
            Assert.False(File.Exists(Path.Combine(Data, "..", "escape.csv")));
        }

        [Fact]
        public void CallbackEchoesTheRequest()
        {
            using (var c = Client())
            {
                c.DefaultRequestHeaders.Add("Accept-Language", "de-DE");
                var page = c.PostAsync("callback.aspx?x=1", new FormUrlEncodedContent(new[] { new System.Collections.Generic.KeyValuePair<string, string>("answer", "42") }))
                    .Result.Content.ReadAsStringAsync().Result;
                Assert.Contains("Form: answer", page);
                Assert.Contains("/callback.aspx?x=1", page);
                Assert.Contains("User Language 0: de-DE", page);
                Assert.Contains("POST", page);
            }
            var plain = Get("callback.aspx");
            Assert.Contains("The request is less than 1KB", plain);
            Assert.DoesNotContain("User Language", plain);
        }
    }
}
