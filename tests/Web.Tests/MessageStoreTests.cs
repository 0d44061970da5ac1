using System;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Text.RegularExpressions;
using Xunit;
using static WebTests.Site;

namespace WebTests
{
    // The web message store: login, then the message list with its folder tree, accounts panel, search and menu.
    // The list opens on the organisation's first sub-folder (F2, Archive).
    public class MessageStoreTests
    {
        public MessageStoreTests() { Reset(); }

        private static string Grid(string page) => Regex.Match(page, "<table id=\"MessageGrid\">.*?</table>", RegexOptions.Singleline).Value;

        [Fact]
        public void LoginShowsTheOpenFoldersMessagesUntilLogout()
        {
            AddStored("Order one", Mime("Order one"), folder: "F2");
            AddStored("Order two", Mime("Order two"), folder: "F1");
            var b = new Browser();
            Assert.Contains("Your username or password is incorrect.", b.Login("alice", "wrong"));
            b.Get("/messagestore.aspx");
            Assert.EndsWith("/messagestorelogin.aspx", b.Address);
            var grid = Grid(b.Login("alice", "secret"));
            Assert.EndsWith("/messagestore.aspx", b.Address);
            Assert.Contains("Order one", grid);
            Assert.DoesNotContain("Order two", grid);
            Assert.Contains(">Inbox</a>", b.Page);
            Assert.Contains(">New order</a>", b.Page);
            b.Click("Menu", "miLogout");
            Assert.EndsWith("/messagestorelogin.aspx", b.Address);
            b.Get("/messagestore.aspx");
            Assert.EndsWith("/messagestorelogin.aspx", b.Address);
        }

        [Fact]
        public void FolderAccountAndSearchChooseTheMessages()
        {
            AddStored("Order one", Mime("Order one"), folder: "F2");
            AddStored("Order two", Mime("Order two"), folder: "F1");
            var b = new Browser();
            b.Login("alice", "secret");
            var grid = Grid(b.Click("Tree", "F1"));
            Assert.Contains("Order two", grid);
            Assert.DoesNotContain("Order one", grid);
            grid = Grid(b.Click("PanelAccounts", "A1"));
            Assert.Contains("Order two", grid);
            Assert.Contains("Order one", grid);
            grid = Grid(b.Click("txtSearch", "", "txtSearch", "one"));
            Assert.Contains("Order one", grid);
            Assert.DoesNotContain("Order two", grid);
            Assert.DoesNotContain("Order", Grid(b.Click("PanelAccounts", "A2", "txtSearch", "")));
        }

        [Fact]
        public void MatchedAndFailedMenuItemsFilterTheList()
        {
            AddStored("Matched ok", Mime("Matched ok"), match: true, success: true, folder: "F2");
            AddStored("Not matched", Mime("Not matched"), match: false, success: true, folder: "F2");
            AddStored("Matched failed", Mime("Matched failed"), match: true, success: false, folder: "F2");
            var b = new Browser();
            b.Login("alice", "secret");
            var grid = Grid(b.Click("Menu", "miMatched"));
            Assert.Contains("Matched ok", grid);
            Assert.Contains("Matched failed", grid);
            Assert.DoesNotContain("Not matched", grid);
            grid = Grid(b.Click("Menu", "miFailed"));
            Assert.Contains("Matched failed", grid);
            Assert.DoesNotContain("Matched ok", grid);
            grid = Grid(b.Click("Menu", "miMatched"));
            Assert.DoesNotContain("Not matched", grid);
            Assert.Contains("Matched failed", grid);
            Assert.Contains("Not matched", Grid(b.Click("Menu", "miFailed")));
        }

        [Fact]
        public void MarkAsReadAndRemoveActOnTheSelection()
        {
            long one = AddStored("Order one", Mime("Order one"), folder: "F2");
            long two = AddStored("Order two", Mime("Order two"), folder: "F2");
            var b = new Browser();
            b.Login("alice", "secret");
            Assert.Contains("font-weight:bold", Grid(b.Page));
            Assert.DoesNotContain("font-weight:bold", Grid(b.Click("Menu", "miMarkAsRead", "MessageGrid$sel", "0")));
            Assert.Equal(2L, Scalar("MessageStore", "SELECT MessageFlags FROM MessageStore WHERE RecordNo=@p0", one));
            Assert.Equal(2L, Scalar("MessageStore", "SELECT MessageFlags FROM MessageStore WHERE RecordNo=@p0", two));
            var rows = Regex.Matches(Grid(b.Page), "value=\"(\\d+)\"[^>]*/></td><td>(\\d+)</td>").Cast<Match>().ToDictionary(m => long.Parse(m.Groups[2].Value), m => m.Groups[1].Value);
            var grid = Grid(b.Click("Menu", "miRemove", "MessageGrid$sel", rows[one]));
            Assert.DoesNotContain("Order one", grid);
            Assert.Contains("Order two", grid);
            Assert.Equal(1L, Scalar("MessageStore", "SELECT count(*) FROM MessageStore"));
        }

        [Fact]
        public void PreviewPaneShowsTheSelectedMessage()
        {
            long rec = AddStored("Order one", Mime("Order one"), folder: "F2");
            var b = new Browser();
            b.Login("alice", "secret");
            Assert.Contains("src=\"viewmessage.aspx?orgid=" + Org + "&amp;recordno=" + rec + "\"", b.Page);
            b.Click("Menu", "miPreview");
            Assert.Contains("<div id=\"PanePreview\" style=\"display:none;\"", b.Page);
            Assert.Contains(">Hide Reading Pane<", b.Click("Menu", "miPreview"));
        }

        [Fact]
        public void ReprocessAsksTheServerToProcessTheMessageAgain()
        {
            var pw = Hash("admin");
            var subject = "Again " + Guid.NewGuid().ToString("N");
            var server = new HttpClient(new HttpClientHandler { ServerCertificateCustomValidationCallback = (m, c, ch, e) => true }) { BaseAddress = new Uri("https://127.0.0.1:8005/") };
            var put = server.PutAsync($"runwith.xml?username=admin&password={pw}", new StringContent(
                "Email2DB-AccountID: A1\r\nEmail2DB-TriggerID: T1\r\nSubject: " + subject + "\r\nFrom: bob@example.com\r\n\r\nBody\r\n")).Result;
            Assert.True(put.IsSuccessStatusCode);
            string Listed() => server.GetStringAsync($"getmessages.xml?username=admin&password={pw}&accountid=A1").Result.Split('\n').First(l => l.Contains(subject));
            var before = Listed().Split('\t');
            Exec("MessageStore", "INSERT INTO MessageStore(RecordNo,OrganizationID,AccountID,FolderID,Subject,MessageDate,ProcessedDate,MessageFlags,TriggerMatch,TriggerSuccess)" +
                " VALUES (@p0,'1','A1','',@p1,'2026-12-01 10:00:00','2026-12-01 10:00:00',0,1,1)", long.Parse(before[0]), subject);
            System.Threading.Thread.Sleep(1100);
            var b = new Browser();
            b.Login("admin", pw);
            Assert.Contains(subject, Grid(b.Page));
            b.Click("Menu", "miReprocess", "MessageGrid$sel", "0");
            Assert.NotEqual(before[7], Listed().Split('\t')[7]);
        }
    }
}
