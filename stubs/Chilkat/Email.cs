// Stand-in for Chilkat.Email (the Chilkat library is not served here): an e-mail message held as a
// MimeKit MimeMessage, with only the members this project calls.
using System.IO;
using System.Linq;
using System.Text;
using MimeKit;

namespace Chilkat
{
    public partial class Email
    {
        private MimeMessage msg = new MimeMessage();
        private string plainBody, htmlBody;

        public bool SetFromMimeText(string mimeText)
        {
            try
            {
                using (var s = new MemoryStream(Encoding.UTF8.GetBytes(mimeText ?? "")))
                    msg = MimeMessage.Load(s);
                plainBody = htmlBody = null;
                return true;
            }
            catch (System.FormatException)
            {
                return false;
            }
        }

        public string GetMime()
        {
            if (plainBody != null || htmlBody != null)
            {
                var b = new BodyBuilder { TextBody = plainBody, HtmlBody = htmlBody };
                foreach (var a in msg.Attachments) b.Attachments.Add(a);
                msg.Body = b.ToMessageBody();
                plainBody = htmlBody = null;
            }
            using (var s = new MemoryStream())
            {
                msg.WriteTo(s);
                return Encoding.UTF8.GetString(s.ToArray());
            }
        }

        public void AddHeaderField(string name, string value) => msg.Headers.Add(name, value ?? "");

        public void AddTo(string friendlyName, string emailAddress) => msg.To.Add(new MailboxAddress(friendlyName ?? "", emailAddress ?? ""));

        public string From
        {
            get => msg.From.ToString();
            set { msg.From.Clear(); if (!string.IsNullOrEmpty(value)) msg.From.Add(InternetAddress.Parse(value)); }
        }

        public string Subject
        {
            get => msg.Subject ?? "";
            set => msg.Subject = value;
        }

        public void AddPlainTextAlternativeBody(string body) { Current(); plainBody = body; }

        public void AddHtmlAlternativeBody(string body) { Current(); htmlBody = body; }

        // Keeps a body already in the message when only the other alternative is added.
        private void Current()
        {
            if (plainBody == null && htmlBody == null && msg.Body != null)
            {
                plainBody = msg.TextBody;
                htmlBody = msg.HtmlBody;
            }
        }

        public int NumTo => msg.To.Mailboxes.Count();
        public int NumCC => msg.Cc.Mailboxes.Count();
        public int NumBcc => msg.Bcc.Mailboxes.Count();
        public string GetToAddr(int index) => msg.To.Mailboxes.ElementAtOrDefault(index)?.Address;
        public string GetCcAddr(int index) => msg.Cc.Mailboxes.ElementAtOrDefault(index)?.Address;
        public string GetBccAddr(int index) => msg.Bcc.Mailboxes.ElementAtOrDefault(index)?.Address;
    }
}
