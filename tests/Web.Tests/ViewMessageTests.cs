using System;
using System.Net.Http;
using Xunit;
using static WebTests.Site;

namespace WebTests
{
    // A stored message's view: header block and attachment links, its content frame, its attachment download.
    public class ViewMessageTests
    {
        private const string Guid1 = "6f1c2a7e-0000-4000-8000-000000000001";
        public ViewMessageTests() { Reset(); }

        private static long StoreWithAttachment() => AddStored("Order 9",
            "From: Bob Smith <bob@example.com>\r\nTo: Orders <orders@acme.example>\r\nCc: carol@example.com\r\nSubject: Order 9\r\n" +
            "Email2DB-AccountID: A1\r\nEmail2DB-TriggerID: T1\r\nEmail2DB-UID: 9@example.com\r\nX-Priority: 1\r\nMIME-Version: 1.0\r\nContent-Type: multipart/mixed; boundary=\"b1\"\r\n\r\n" +
            "--b1\r\nContent-Type: text/plain\r\n\r\nNine <pieces> please\r\n--b1\r\nContent-Type: text/csv; name=\"order.csv\"\r\n" +
            "Content-Disposition: attachment; filename=\"order.csv\"\r\nContent-Transfer-Encoding: base64\r\n\r\nYSxiLGMK\r\n--b1--\r\n", guid: Guid1);

        [Fact]
        public void ViewMessageShowsTheHeaderBlockAndAttachments()
        {
            StoreWithAttachment();
            var b = new Browser();
            var page = b.Get("/viewmessage.aspx?id=" + Org + Guid1);
            Assert.Contains("<span id=\"lblSubject\">Order 9</span>", page);
            Assert.Contains("Bob Smith &lt;bob@example.com&gt;", page);
            Assert.Contains(">Orders</a>", page);
            Assert.Contains(">carol@example.com</a>", page);
            Assert.Contains("Orders - New order (Matched) (Success)", page);
            Assert.Contains("viewmessageattachment.aspx?id=" + Org + Guid1 + "&amp;n=0", page);
            Assert.Contains("order.csv (", page);
            Assert.Contains("src=\"viewmessagecontent.aspx?&amp;id=" + Guid1 + "\"", page);
            var content = b.Get("/viewmessagecontent.aspx?&id=" + Guid1);
            Assert.Contains("Nine &lt;pieces&gt; please", content);
        }

        [Fact]
        public void ViewMessageAndAttachmentByRecordNumberAndWrongOrganisation()
        {
            long rec = StoreWithAttachment();
            Exec("MessageStore", "INSERT INTO MessageLog(RecordNoMessage,UIDMessage,OrganizationID,AccountID,TriggerID,Source,NodeType,NodeName,DateStamp,Error,Line)" +
                " VALUES (@p0,'',@p1,'A1','T1','Mail',0,'','2026-12-01 10:01:00',0,'Trigger matched')", rec, Org);
            var page = Get($"viewmessage.aspx?orgid={Org}&recordno={rec}");
            Assert.Contains("<td class=\"headervalue\">Trigger matched</td>", page);
            Assert.Contains("<span id=\"lblSubject\">Order 9</span>", page);
            Assert.Contains($"viewmessageattachment.aspx?id={Org}&amp;n=0&amp;recordno={rec}", page);
            Assert.Equal("a,b,c\n", Get($"viewmessageattachment.aspx?id={Org}&n=0&recordno={rec}"));
            var wrong = Get($"viewmessage.aspx?orgid=OTHERORG01&recordno={rec}");
            Assert.Contains("Invalid Organization", wrong);
            Assert.DoesNotContain("Order 9", wrong);
        }

        [Fact]
        public void ViewMessageContentShowsAnHtmlBodyWithItsStyle()
        {
            AddStored("Html", "From: bob@example.com\r\nSubject: Html\r\nMIME-Version: 1.0\r\nContent-Type: text/html\r\n\r\n" +
                "<html><head><title>t</title></head><body><b>Bold order</b></body></html>\r\n", guid: Guid1);
            var b = new Browser();
            b.Get("/viewmessage.aspx?id=" + Org + Guid1);
            var content = b.Get("/viewmessagecontent.aspx?&id=" + Guid1);
            Assert.Contains("<b>Bold order</b>", content);
            Assert.Contains("<style type='text/css'>", content);
            Assert.DoesNotContain("Bold order", new Browser().Get("/viewmessagecontent.aspx?&id=" + Guid1));
        }

        [Fact]
        public void AttachmentIsDownloaded()
        {
            StoreWithAttachment();
            using (var c = Client())
            {
                var r = c.GetAsync("viewmessageattachment.aspx?id=" + Org + Guid1 + "&n=0").Result;
                Assert.Equal("a,b,c\n", r.Content.ReadAsStringAsync().Result);
                Assert.Equal("attachment; filename=order.csv", r.Content.Headers.ContentDisposition.ToString());
            }
            Assert.Contains("No attachment in mime", Get("viewmessageattachment.aspx?id=" + Org + "00000000-0000-0000-0000-000000000000&n=0"));
        }
    }
}
