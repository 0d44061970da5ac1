// Stand-in for Chilkat.Email (the Chilkat library is not served here): an e-mail message held as a
// MimeKit MimeMessage, with only the members this project calls.
using System;
using System.Collections.Generic;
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

        // Puts bodies added as alternatives into the message.
        private void Flush()
        {
            if (plainBody != null || htmlBody != null)
            {
                var b = new BodyBuilder { TextBody = plainBody, HtmlBody = htmlBody };
                foreach (var a in msg.Attachments) b.Attachments.Add(a);
                msg.Body = b.ToMessageBody();
                plainBody = htmlBody = null;
            }
        }

        public string GetMime()
        {
            Flush();
            using (var s = new MemoryStream())
            {
                var crlf = FormatOptions.Default.Clone();
                crlf.NewLineFormat = NewLineFormat.Dos;
                msg.WriteTo(crlf, s);
                return Encoding.UTF8.GetString(s.ToArray());
            }
        }

        // Adds the header field, or replaces it when the message has one.
        public void AddHeaderField(string name, string value) => msg.Headers[name] = value ?? "";

        // Text that is not a parsable address is kept as given, here as in From.
        public void AddTo(string friendlyName, string emailAddress)
        {
            try { msg.To.Add(new MailboxAddress(friendlyName ?? "", emailAddress ?? "")); }
            catch (ParseException) { msg.Headers.Add(HeaderId.To, string.IsNullOrEmpty(friendlyName) ? emailAddress : friendlyName + " <" + emailAddress + ">"); }
        }

        public string From
        {
            get => msg.From.ToString();
            set { msg.From.Clear(); if (InternetAddress.TryParse(value ?? "", out var a)) msg.From.Add(a); else if (!string.IsNullOrEmpty(value)) msg.Headers[HeaderId.From] = value; }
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
    
        public string GetToName(int index) => msg.To.Mailboxes.ElementAtOrDefault(index)?.Name ?? "";
        public string GetCcName(int index) => msg.Cc.Mailboxes.ElementAtOrDefault(index)?.Name ?? "";
        public string GetBccName(int index) => msg.Bcc.Mailboxes.ElementAtOrDefault(index)?.Name ?? "";
        public string FromName => msg.From.Mailboxes.FirstOrDefault()?.Name ?? "";
        public string FromAddress => msg.From.Mailboxes.FirstOrDefault()?.Address ?? "";
        public DateTime LocalDate => msg.Headers.Contains(HeaderId.Date) ? msg.Date.LocalDateTime : DateTime.Now;

        // The message's top-level headers as they stand in its MIME (with the body's Content-Type and the like).
        private HeaderList TopHeaders()
        {
            Flush();
            using (var s = new MemoryStream()) { msg.WriteTo(s, true); s.Position = 0; return HeaderList.Load(s); }
        }
        public string GetHeaderField(string name) => TopHeaders()[name];
        public void RemoveHeaderField(string name) => msg.Headers.RemoveAll(name);
        public int NumHeaderFields => TopHeaders().Count;
        public string GetHeaderFieldName(int index) => TopHeaders()[index].Field;
        public string GetHeaderFieldValue(int index) => TopHeaders()[index].Value;

        // Setting the body makes it the message's one plain-text body.
        public string Body
        {
            get { Flush(); return msg.TextBody ?? msg.HtmlBody ?? ""; }
            set { plainBody = htmlBody = null; msg.Body = new TextPart("plain") { Text = value ?? "" }; }
        }
        public bool HasPlainTextBody { get { Flush(); return msg.TextBody != null; } }
        public bool HasHtmlBody { get { Flush(); return msg.HtmlBody != null; } }
        public string GetPlainTextBody() { Flush(); return msg.TextBody; }
        public string GetHtmlBody() { Flush(); return msg.HtmlBody; }

        // Attachments: the parts marked as attachments.
        private List<MimePart> Attachments() { Flush(); return msg.BodyParts.OfType<MimePart>().Where(p => p.IsAttachment).ToList(); }
        public int NumAttachments => Attachments().Count;
        public string GetAttachmentFilename(int index) => Attachments().ElementAtOrDefault(index)?.FileName;
        public byte[] GetAttachmentData(int index) => Data(Attachments().ElementAtOrDefault(index));
        public int GetAttachmentSize(int index) => GetAttachmentData(index)?.Length ?? 0;
        public string GetAttachmentContentType(int index) => Attachments().ElementAtOrDefault(index)?.ContentType.MimeType;
        public string GetAttachmentHeader(int index, string fieldName) => Attachments().ElementAtOrDefault(index)?.Headers[fieldName];
        public void DropAttachments() { Flush(); msg.Body = Prune(msg.Body, e => e is MimePart p && p.IsAttachment); }

        public bool AddDataAttachment2(string fileName, byte[] data, string contentType)
        {
            Flush();
            var part = new MimePart(string.IsNullOrEmpty(contentType) ? "application/octet-stream" : contentType)
            {
                Content = new MimeContent(new MemoryStream(data ?? new byte[0])),
                ContentDisposition = new ContentDisposition(ContentDisposition.Attachment),
                ContentTransferEncoding = ContentEncoding.Base64,
                FileName = fileName
            };
            if (msg.Body is Multipart m && m.ContentType.MediaSubtype.Equals("mixed", StringComparison.OrdinalIgnoreCase)) m.Add(part);
            else msg.Body = msg.Body == null ? (MimeEntity)part : new Multipart("mixed") { msg.Body, part };
            // Answers true in every case that returns, whereas Chilkat's bool methods answer false
            // when the add fails.
            return true;
        }

        // Related items: the parts of a multipart/related besides its root (inline images and the like).
        private List<MimePart> Related()
        {
            Flush();
            return Walk(msg.Body).OfType<MultipartRelated>().SelectMany(r => r.Where(e => e != r.Root)).OfType<MimePart>().ToList();
        }
        public int NumRelatedItems => Related().Count;
        public string GetRelatedContentID(int index) => Related().ElementAtOrDefault(index)?.ContentId;
        public string GetRelatedFilename(int index) => Related().ElementAtOrDefault(index)?.FileName;
        public byte[] GetRelatedData(int index) => Data(Related().ElementAtOrDefault(index));
        public string GetRelatedContentType(int index) => Related().ElementAtOrDefault(index)?.ContentType.MimeType;
        public void DropRelatedItems() { Flush(); msg.Body = Prune(msg.Body, e => false); }

        private static IEnumerable<MimeEntity> Walk(MimeEntity e) =>
            e == null ? Enumerable.Empty<MimeEntity>() : new[] { e }.Concat(e is Multipart m ? m.SelectMany(Walk) : Enumerable.Empty<MimeEntity>());

        private static byte[] Data(MimePart p)
        {
            if (p?.Content == null) return null;
            using (var s = new MemoryStream()) { p.Content.DecodeTo(s); return s.ToArray(); }
        }

        // Removes the parts that match drop, and turns each multipart/related into its root part.
        private static MimeEntity Prune(MimeEntity e, Func<MimeEntity, bool> drop)
        {
            if (e is MultipartRelated r) return Prune(r.Root, drop);
            if (e is Multipart m)
            {
                var keep = m.Where(c => !drop(c)).Select(c => Prune(c, drop)).Where(c => c != null).ToList();
                m.Clear();
                foreach (var c in keep) m.Add(c);
            }
            return e;
        }
    }
}
