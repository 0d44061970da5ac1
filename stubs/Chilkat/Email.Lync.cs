// Stand-in for Chilkat.Email (not served here), the member 002's presence reports add: a file attachment
// held in the MimeKit message of Email.cs.
using System.IO;
using MimeKit;

namespace Chilkat
{
    public partial class Email
    {
        /// <summary>Attaches the file (base64) and answers its content type, or null when it cannot be read.</summary>
        public string AddFileAttachment(string path)
        {
            if (!File.Exists(path)) return null;
            var part = new MimePart(MimeTypes.GetMimeType(path))
            {
                Content = new MimeContent(new MemoryStream(File.ReadAllBytes(path))),
                ContentDisposition = new ContentDisposition(ContentDisposition.Attachment),
                ContentTransferEncoding = ContentEncoding.Base64,
                FileName = Path.GetFileName(path)
            };
            if (msg.Body is Multipart mixed && mixed.ContentType.IsMimeType("multipart", "mixed")) mixed.Add(part);
            else
            {
                var mp = new Multipart("mixed");
                if (msg.Body != null) mp.Add(msg.Body);
                mp.Add(part);
                msg.Body = mp;
            }
            return part.ContentType.MimeType;
        }
    }
}
