// Stand-in for Chilkat.Mime (the Chilkat library is not served here): one MIME entity parsed by MimeKit,
// with only the members 002 calls. Header fields are read by position, as Chilkat numbers them (from 0).
using System.IO;
using System.Linq;
using System.Text;
using MimeKit;

namespace Chilkat
{
    public class Mime
    {
        private MimeEntity entity;

        public Mime() { }
        private Mime(MimeEntity e) { entity = e; }

        public bool UnlockComponent(string code) => false;

        public bool LoadMime(string mimeText)
        {
            try
            {
                using (var s = new MemoryStream(Encoding.UTF8.GetBytes(mimeText ?? "")))
                    entity = MimeEntity.Load(s);
                return true;
            }
            catch (System.FormatException)
            {
                entity = null;
                return false;
            }
        }

        public bool IsMultipart => entity is Multipart;

        public string GetHeaderFieldValue(int index) =>
            entity != null && index >= 0 && index < entity.Headers.Count ? entity.Headers[index].Value.Trim() : "";

        public Mime GetPart(int index) =>
            entity is Multipart mp && index >= 0 && index < mp.Count ? new Mime(mp[index]) : null;

        public string Filename => (entity as MimePart)?.FileName ?? "";

        // The body as it stands in the message (still transfer-encoded), sub-parts included.
        public string GetEntireBody()
        {
            if (entity == null) return "";
            using (var s = new MemoryStream())
            {
                entity.WriteTo(FormatOptions.Default, s, true);
                return Encoding.UTF8.GetString(s.ToArray()).TrimStart('\r', '\n');
            }
        }

        public string GetBodyEncoded() => GetEntireBody();

        public byte[] GetBodyBinary()
        {
            if (!(entity is MimePart part) || part.Content == null) return new byte[0];
            using (var s = new MemoryStream())
            {
                part.Content.DecodeTo(s);
                return s.ToArray();
            }
        }
    }
}
