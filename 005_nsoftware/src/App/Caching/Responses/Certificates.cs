/*
 * Wraps the framework's X509 certificate classes for the rest of the program. A store provider
 * first records a store type, store bytes and password in Open. Load then resolves one certificate
 * from a system store, a PFX or a certificate file and keeps it as the loaded certificate. The
 * chain, key usage, key algorithm and private key queries read that certificate until Close
 * forgets it. CertificateInfo exposes certificate fields as text, with empty defaults when no
 * certificate is held. A small DER reader and writer converts OIDs for the key usage, policy and
 * extended key usage values, and BlobWriter writes length-prefixed blobs.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Numerics;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;

namespace App.Caching.Responses
{
    /// <summary>
    /// Empty interfaces that serve only as types: GetPublicKey and OpenChannel return IPublicKey,
    /// and RsaKeyNumbers and DsaKeyNumbers become IPrivateKey through IRsaKey and IDsaKey.
    /// </summary>
    internal interface IPublicKey { }
    internal interface IPrivateKey { }
    internal interface IAsyncResult2 { }
    internal interface IRequestOptions { }
    internal interface IAuthInfo { }

    // Base of Certificate2, FirewallSettings and NameValuePair.
    internal class DescriptiveObjectBase : IDisposable, IDescriptiveObject
    {
        /// <summary>
        /// MemberwiseClone makes a shallow copy: fields are copied, and any objects they reference
        /// are shared with the original.
        /// </summary>
        public virtual object Clone() { return MemberwiseClone(); }
        public void Dispose() { }
        public string[] GetDescriptiveProps() { return new string[0]; }
        public bool GetShouldSerialize() { return false; }
    }

    // One certificate, held by the framework's X509Certificate2 (empty until loaded).
    internal class CertificateInfo
    {
        /// <summary>
        /// Null until a certificate is supplied; the getters below then return an empty string,
        /// zero, an empty list or IntPtr.Zero instead of throwing.
        /// </summary>
        internal X509Certificate2 cert;
        string issuer;

        public CertificateInfo() { }
        public CertificateInfo(X509Certificate2 cert) { this.cert = cert; }

        public IntPtr GetHandle() { return cert == null ? IntPtr.Zero : cert.Handle; }
        public byte[] GetRawData() { return cert == null ? Defaults.EmptyBytes : cert.RawData; }
        /// <summary>
        /// An issuer set through SetIssuer wins over the certificate's own, even an empty string,
        /// because ?? falls back only on null; SetIssuer(null) restores the certificate's issuer.
        /// </summary>
        public string GetIssuer() { return issuer ?? (cert == null ? "" : cert.Issuer); }
        public void SetIssuer(string value) { issuer = value; }
        public string GetIssuerText() { return GetIssuer(); }
        public string GetSubject() { return cert == null ? "" : cert.Subject; }
        /// <summary>
        /// The pattern gives a two-digit day, a three-letter month, a four-digit year and 24-hour
        /// time; the invariant culture keeps the month names the same whatever the thread's
        /// culture.
        /// </summary>
        public string GetNotBefore() { return cert == null ? "" : cert.NotBefore.ToString("dd-MMM-yyyy HH:mm:ss", CultureInfo.InvariantCulture); }
        public string GetNotAfter() { return cert == null ? "" : cert.NotAfter.ToString("dd-MMM-yyyy HH:mm:ss", CultureInfo.InvariantCulture); }
        public string GetSerialNumber() { return cert == null ? "" : cert.SerialNumber; }
        /// <summary>
        /// FriendlyName can be null for an OID the framework does not name, so the dotted OID value
        /// is returned instead.
        /// </summary>
        public string GetSignatureAlgorithm() { return cert == null ? "" : cert.SignatureAlgorithm.FriendlyName ?? cert.SignatureAlgorithm.Value; }
        public string GetOid() { return cert == null ? "" : cert.PublicKey.Oid.Value; }
        public string GetThumbprint() { return cert == null ? "" : cert.Thumbprint; }
        public int GetVersion() { return cert == null ? 0 : cert.Version; }
        /// <summary>
        /// The key bytes as uppercase hex with the dashes removed; for example, bytes 0x0A and 0xFF
        /// give "0AFF".
        /// </summary>
        public string GetPublicKeyText() { return cert == null ? "" : BitConverter.ToString(cert.GetPublicKey()).Replace("-", ""); }
        /// <summary>
        /// Returns the flags of the first key usage extension as uppercase hex of at least two
        /// digits. DigitalSignature (0x80) with KeyEncipherment (0x20) gives "A0", and DecipherOnly
        /// (0x8000) gives "8000". A certificate without the extension gives "".
        /// </summary>
        public string GetKeyUsageBitsText()
        {
            if (cert == null) return "";
            foreach (X509Extension extension in cert.Extensions) {
                X509KeyUsageExtension usage = extension as X509KeyUsageExtension;
                if (usage != null) return ((int)usage.KeyUsages).ToString("X2");
            }
            return "";
        }
        /// <summary>
        /// Builds one CertificateAttribute per extension, in the certificate's order, each holding
        /// the extension's OID, its raw DER value and its critical flag.
        /// </summary>
        public ItemList GetAttributes()
        {
            ItemList list = new ItemList();
            if (cert != null) {
                foreach (X509Extension extension in cert.Extensions) list.Add(new CertificateAttribute(extension.Oid.Value, extension.RawData, extension.Critical));
            }
            return list;
        }
    }

    /// <summary>
    /// The OID and critical flag are fixed at construction; only the value bytes can be replaced,
    /// through SetValue.
    /// </summary>
    internal class CertificateAttribute
    {
        readonly string oid;
        byte[] value;
        readonly bool critical;
        public CertificateAttribute(string oid, byte[] value, bool critical) { this.oid = oid; this.value = value; this.critical = critical; }
        public string GetOid() { return oid; }
        public byte[] GetValue() { return value; }
        public void SetValue(byte[] value) { this.value = value; }
    }

    /// <summary>
    /// Standard X.509 certificate extension identifiers for key usage, certificate policies and
    /// extended key usage.
    /// </summary>
    internal static class ExtensionOids
    {
        internal static readonly string KeyUsage = "2.5.29.15";
        internal static readonly string CertificatePolicies = "2.5.29.32";
        internal static readonly string ExtendedKeyUsage = "2.5.29.37";
    }

    internal static class DateHelper
    {
        /// <summary>
        /// Uses local time and the invariant culture, so the text does not change with the thread's
        /// culture.
        /// </summary>
        public static string FormatNow(string format) { return DateTime.Now.ToString(format, CultureInfo.InvariantCulture); }
        public static DateTime Parse(string value) { return DateTime.Parse(value, CultureInfo.InvariantCulture); }
    }

    // Key usage bits (first byte of the BIT STRING) through the framework's extension class.
    internal class KeyUsageExtension
    {
        /// <summary>
        /// Empty until Decode runs; after Decode it holds one byte.
        /// </summary>
        public byte[] Bits = new byte[0];
        public void Decode(byte[] value)
        {
            // value is the extension's DER value, a BIT STRING; the framework parses it and the
            // flags are read back as an int.
            int flags = (int)new X509KeyUsageExtension(new AsnEncodedData(value), false).KeyUsages;
            // Masking with 0xFF keeps only the low byte, so DecipherOnly (0x8000) is dropped, and
            // a width of one byte is requested.
            Bits = Base64Helper.FromInt(flags & 0xFF, 1);
        }
        /// <summary>
        /// Rebuilds the flags from Bits through Base64Helper.ToInt and returns the framework's DER
        /// encoding of a non-critical key usage extension.
        /// </summary>
        public byte[] Encode() { return new X509KeyUsageExtension((X509KeyUsageFlags)Base64Helper.ToInt(Bits, 0, Bits.Length), false).RawData; }
    }

    // Minimal DER for SEQUENCE OF OID (extended key usage) and SEQUENCE OF SEQUENCE { OID } (policies).
    internal static class Der
    {
        /// <summary>
        /// Expects the given tag at pos, then returns each element of the content as its own array,
        /// with its tag and length bytes kept, and leaves pos just past the sequence. For example,
        /// 30 06 06 01 2A 06 01 2B gives "06 01 2A" and "06 01 2B", and pos ends at 8.
        /// </summary>
        public static List<byte[]> ReadSequence(byte[] data, ref int pos, byte tag)
        {
            List<byte[]> items = new List<byte[]>();
            // Any other first byte means the data is not the expected structure, so it is rejected
            // with StorageException 601.
            if (data[pos++] != tag) throw new StorageException(601, "Bad encoding.");
            // end is an absolute position: the content length plus the position just after the
            // length bytes.
            int end = ReadLength(data, ref pos) + pos;
            while (pos < end) {
                // start keeps the element's tag position so that the returned slice includes its
                // header; pos++ then steps over the one-byte tag.
                int start = pos++;
                int length = ReadLength(data, ref pos);
                pos += length;
                items.Add(Base64Helper.SubArray(data, start, pos - start));
            }
            return items;
        }
        /// <summary>
        /// Reads a DER length. Below 0x80 the byte is the length itself; otherwise its low seven
        /// bits count the big-endian length bytes that follow, so 82 01 2C gives 300.
        /// </summary>
        static int ReadLength(byte[] data, ref int pos)
        {
            int first = data[pos++];
            if (first < 0x80) return first;
            int length = 0;
            for (int i = 0; i < (first & 0x7F); i++) length = (length << 8) | data[pos++];
            return length;
        }
        /// <summary>
        /// element is a complete OID with its header, so pos starts at 1 to skip the tag. The first
        /// content byte holds the first two arcs as 40*a+b, and each later arc is base-128, with
        /// the high bit set on every byte but the last. Example: 06 03 2A 86 48 gives 42, which is
        /// "1.2", then (6&lt;&lt;7)|0x48 = 840, so the result is "1.2.840".
        /// </summary>
        public static string Oid(byte[] element)
        {
            int pos = 1;
            int length = ReadLength(element, ref pos);
            StringBuilder text = new StringBuilder();
            text.Append(element[pos] / 40).Append('.').Append(element[pos] % 40);
            long value = 0;
            for (int i = pos + 1; i < pos + length; i++) {
                value = (value << 7) | (uint)(element[i] & 0x7F);
                // A byte with the high bit clear ends the arc, so value is appended and reset for
                // the next arc.
                if ((element[i] & 0x80) == 0) { text.Append('.').Append(value); value = 0; }
            }
            return text.ToString();
        }
        /// <summary>
        /// The reverse of Oid(byte[]). For "1.2.840", the first byte is 1*40+2 = 42; 840 splits
        /// into 0x48 (its low seven bits) and 6, written as 0x86 0x48; the result is 06 03 2A 86
        /// 48.
        /// </summary>
        public static byte[] Oid(string oid)
        {
            // A non-numeric arc makes the Parse calls throw FormatException, and a string with
            // fewer than two arcs throws IndexOutOfRangeException.
            string[] parts = oid.Split('.');
            MemoryStream body = new MemoryStream();
            body.WriteByte((byte)(int.Parse(parts[0]) * 40 + int.Parse(parts[1])));
            for (int i = 2; i < parts.Length; i++) {
                long value = long.Parse(parts[i]);
                // The low seven bits go last, with the high bit clear; each higher group is
                // inserted in front with 0x80 set.
                List<byte> bytes = new List<byte> { (byte)(value & 0x7F) };
                while ((value >>= 7) > 0) bytes.Insert(0, (byte)(0x80 | (value & 0x7F)));
                body.Write(bytes.ToArray(), 0, bytes.Count);
            }
            return Wrap(0x06, body.ToArray());
        }
        /// <summary>
        /// Prefixes content with the tag and a DER length. The length is one byte below 128;
        /// otherwise it is 0x82 plus two length bytes up to 65535, or 0x83 plus three length bytes
        /// beyond that. So 300 bytes of content get 0x82 and two length bytes.
        /// </summary>
        public static byte[] Wrap(byte tag, byte[] content)
        {
            MemoryStream result = new MemoryStream();
            result.WriteByte(tag);
            if (content.Length < 0x80) result.WriteByte((byte)content.Length);
            else {
                byte[] length = Base64Helper.FromInt(content.Length, content.Length > 0xFFFF ? 3 : 2);
                result.WriteByte((byte)(0x80 | length.Length));
                result.Write(length, 0, length.Length);
            }
            result.Write(content, 0, content.Length);
            return result.ToArray();
        }
    }

    internal class PolicyEntry { public string Name; }

    internal class PolicyList
    {
        readonly List<PolicyEntry> items = new List<PolicyEntry>();
        public void Add(PolicyEntry entry) { items.Add(entry); }
        public int Count() { return items.Count; }
        public object Get(int index) { return items[index]; }
        /// <summary>
        /// Each policy is a SEQUENCE whose first element is the policy OID; only that OID is kept.
        /// Entries are appended, so decoding twice doubles the list.
        /// </summary>
        public void Decode(byte[] value)
        {
            int pos = 0;
            foreach (byte[] policy in Der.ReadSequence(value, ref pos, 0x30)) {
                int inner = 0;
                items.Add(new PolicyEntry { Name = Der.Oid(Der.ReadSequence(policy, ref inner, 0x30)[0]) });
            }
        }
        /// <summary>
        /// Writes each entry as SEQUENCE { OID } inside an outer SEQUENCE, the shape Decode reads;
        /// an empty list gives 30 00.
        /// </summary>
        public byte[] Encode()
        {
            MemoryStream body = new MemoryStream();
            foreach (PolicyEntry entry in items) {
                byte[] policy = Der.Wrap(0x30, Der.Oid(entry.Name));
                body.Write(policy, 0, policy.Length);
            }
            return Der.Wrap(0x30, body.ToArray());
        }
    }

    internal class ExtendedKeyUsageEntry { public string Name; }

    internal class ExtendedKeyUsageList
    {
        readonly List<ExtendedKeyUsageEntry> items = new List<ExtendedKeyUsageEntry>();
        public int Count() { return items.Count; }
        public object Get(int index) { return items[index]; }
        /// <summary>
        /// The value is a SEQUENCE of bare OIDs, each turned into dotted text in order and appended
        /// to any entries already present.
        /// </summary>
        public void Decode(byte[] value)
        {
            int pos = 0;
            foreach (byte[] oid in Der.ReadSequence(value, ref pos, 0x30)) items.Add(new ExtendedKeyUsageEntry { Name = Der.Oid(oid) });
        }
    }

    // SSH wire format: each item as a 4-byte big-endian length and its bytes.
    internal class BlobWriter
    {
        readonly MemoryStream data = new MemoryStream();
        /// <summary>
        /// Writes a four-byte prefix holding value.Length before the bytes themselves; an empty
        /// array writes only the prefix.
        /// </summary>
        public void WriteBytes(byte[] value)
        {
            data.Write(Base64Helper.FromInt(value.Length, 4), 0, 4);
            data.Write(value, 0, value.Length);
        }
        /// <summary>
        /// Encoding.ASCII turns characters outside ASCII into '?', so such text does not survive.
        /// </summary>
        public void WriteString(string value) { WriteBytes(Encoding.ASCII.GetBytes(value)); }
        // An mpint: big-endian, where BigInteger.ToByteArray gives its two's complement bytes little-endian.
        public void WriteMpint(BigInteger value) { byte[] bytes = value.ToByteArray(); Array.Reverse(bytes); WriteBytes(bytes); }
        public int Length() { return (int)data.Length; }
        public byte[] ToArray() { return data.ToArray(); }
    }

    // RSA public key numbers (big-endian from the framework, BigInteger wants little-endian).
    internal class RsaKeyNumbers : IRsaKey
    {
        readonly RSAParameters parameters;
        public RsaKeyNumbers(RSAParameters parameters) { this.parameters = parameters; }
        /// <summary>
        /// RSAParameters holds big-endian unsigned bytes, while BigInteger reads little-endian
        /// two's complement. The bytes are reversed into an array one byte longer, whose last byte
        /// stays zero, so the value is never negative. For example, 0x80 becomes 80 00 and reads as
        /// 128 instead of -128.
        /// </summary>
        static BigInteger Number(byte[] bigEndian)
        {
            byte[] little = new byte[bigEndian.Length + 1];
            for (int i = 0; i < bigEndian.Length; i++) little[i] = bigEndian[bigEndian.Length - 1 - i];
            return new BigInteger(little);
        }
        public BigInteger GetExponent() { return Number(parameters.Exponent); }
        public BigInteger GetModulus() { return Number(parameters.Modulus); }
        /// <summary>
        /// The modulus bytes as exported, big-endian and unsigned, unlike the BigInteger from
        /// GetModulus.
        /// </summary>
        public byte[] GetBytes() { return parameters.Modulus; }
        /// <summary>
        /// Both async results are null here.
        /// </summary>
        public IAsyncResult2 GetQueryResult() { return null; }
        public IAsyncResult2 GetInfoResult() { return null; }
    }

    internal class DsaParameterSet
    {
        readonly DSAParameters parameters;
        public DsaParameterSet(DSAParameters parameters) { this.parameters = parameters; }
        /// <summary>
        /// The same conversion as in RsaKeyNumbers: reversed bytes plus a zero top byte keep each
        /// DSA number positive.
        /// </summary>
        static BigInteger Number(byte[] bigEndian)
        {
            byte[] little = new byte[bigEndian.Length + 1];
            for (int i = 0; i < bigEndian.Length; i++) little[i] = bigEndian[bigEndian.Length - 1 - i];
            return new BigInteger(little);
        }
        public BigInteger GetP() { return Number(parameters.P); }
        public BigInteger GetQ() { return Number(parameters.Q); }
        public BigInteger GetG() { return Number(parameters.G); }
        public BigInteger GetY() { return Number(parameters.Y); }
    }

    internal class DsaKeyNumbers : IDsaKey
    {
        readonly DsaParameterSet parameters;
        public DsaKeyNumbers(DSAParameters parameters) { this.parameters = new DsaParameterSet(parameters); }
        public DsaParameterSet GetParameters() { return parameters; }
        public BigInteger GetY() { return parameters.GetY(); }
        /// <summary>
        /// Always an empty array for DSA, whereas RsaKeyNumbers returns the modulus.
        /// </summary>
        public byte[] GetBytes() { return new byte[0]; }
        public IAsyncResult2 GetSourceResult() { return null; }
        public IStreamFactory GetFactory() { return null; }
    }

    // Certificate stores, by store type, over X509Store and X509Certificate2.
    internal abstract class CertificateStoreProvider : ICertificateStore
    {
        /// <summary>
        /// Open and Load set these four fields; each subclass's Find reads them, and the query
        /// methods below read loaded.
        /// </summary>
        protected int storeType;
        protected byte[] store = new byte[0];
        protected string password = "";
        protected X509Certificate2 loaded;
        /// <summary>
        /// Kept only through SetHandle and GetHandle, separate from the loaded certificate's own
        /// handle.
        /// </summary>
        IntPtr handle;

        /// <summary>
        /// Only records the settings; nothing is read or opened until Load. A null store becomes an
        /// empty array and a null password an empty string, so Find never sees null for either.
        /// </summary>
        public void Open(int storeType, byte[] store, string password)
        {
            this.storeType = storeType;
            this.store = store ?? new byte[0];
            this.password = password ?? "";
        }

        /// <summary>
        /// Find resolves the certificate for the store type, and that result becomes the one every
        /// later query reads. If Find throws, loaded keeps its previous value. If Find returns
        /// null, loaded is cleared and an error follows, unless subject is empty; then a
        /// CertificateInfo with no certificate is returned.
        /// </summary>
        public CertificateInfo Load(string subject, byte[] data)
        {
            try {
                loaded = Find(subject ?? "", data);
            }
            catch (CryptographicException e) {
                throw new StorageException(e, 270, "Cannot load certificate: " + e.Message);
            }
            if (loaded == null && !string.IsNullOrEmpty(subject)) throw new StorageException(270, "Certificate not found: " + subject);
            return new CertificateInfo(loaded);
        }

        protected abstract X509Certificate2 Find(string subject, byte[] data);

        /// <summary>
        /// An empty subject or "*" matches any certificate. Otherwise the subject must occur
        /// anywhere in the certificate's Subject or equal its thumbprint, both ignoring case; for
        /// example, "test" matches "CN=Test Server".
        /// </summary>
        protected static bool Matches(X509Certificate2 cert, string subject)
        {
            return subject.Length == 0 || subject == "*" || cert.Subject.IndexOf(subject, StringComparison.OrdinalIgnoreCase) >= 0
                || string.Equals(cert.Thumbprint, subject, StringComparison.OrdinalIgnoreCase);
        }

        protected X509Certificate2 FromCollection(X509Certificate2Collection certificates, string subject)
        {
            // Returns the first match in the collection's order, so with a broad subject the order
            // decides which certificate is used.
            foreach (X509Certificate2 cert in certificates) if (Matches(cert, subject)) return cert;
            return null;
        }

        /// <summary>
        /// Builds a chain from the loaded certificate without revocation checking and wraps each
        /// chain element in turn, starting from that certificate; with nothing loaded, the result
        /// is empty.
        /// </summary>
        public Certificate2[] GetChain(IntPtr certificate)
        {
            if (loaded == null) return new Certificate2[0];
            X509Chain chain = new X509Chain();
            chain.ChainPolicy.RevocationMode = X509RevocationMode.NoCheck;
            chain.Build(loaded);
            List<Certificate2> result = new List<Certificate2>();
            foreach (X509ChainElement element in chain.ChainElements) result.Add(new Certificate2(new CertificateInfo(element.Certificate)));
            return result.ToArray();
        }

        public string GetKeyUsageDescription(IntPtr certificate) { return loaded == null ? "" : new CertificateInfo(loaded).GetKeyUsageBitsText(); }
        public bool HasPrivateKey(IntPtr certificate) { return loaded != null && loaded.HasPrivateKey; }
        public string GetFriendlyName(IntPtr certificate, string password) { return loaded == null ? "" : loaded.FriendlyName; }
        public string GetStoreSecret(string subject, byte[] data) { return ""; }
        /// <summary>
        /// Returns 1 for the RSA public key algorithm OID, 2 for the DSA one, and -1 for any other
        /// key type or when nothing is loaded.
        /// </summary>
        public int GetKeyAlgorithmCode()
        {
            if (loaded == null) return -1;
            string oid = loaded.PublicKey.Oid.Value;
            return oid == "1.2.840.113549.1.1.1" ? 1 : oid == "1.2.840.10040.4.1" ? 2 : -1;
        }
        public IPublicKey GetPublicKey(IntPtr certificate, string password) { return null; }
        /// <summary>
        /// Returns null unless a loaded certificate holds a private key. ExportParameters(false)
        /// exports only public values, so the result carries the modulus and exponent, or P, Q, G
        /// and Y.
        /// </summary>
        public IPrivateKey GetPrivateKey(string subject, byte[] data)
        {
            if (loaded == null || !loaded.HasPrivateKey) return null;
            RSA rsa = loaded.PrivateKey as RSA;
            if (rsa != null) return new RsaKeyNumbers(rsa.ExportParameters(false));
            DSA dsa = loaded.PrivateKey as DSA;
            return dsa == null ? null : new DsaKeyNumbers(dsa.ExportParameters(false));
        }
        /// <summary>
        /// The loaded certificate's handle, not the value stored by SetHandle.
        /// </summary>
        public IntPtr GetHandlePointer() { return loaded == null ? IntPtr.Zero : loaded.Handle; }
        public IntPtr GetHandle() { return handle; }
        public void SetHandle(IntPtr value) { handle = value; }
        /// <summary>
        /// Forgets only the loaded certificate; the settings from Open stay, so Load can be called
        /// again.
        /// </summary>
        public void Close() { loaded = null; }

        // The members below are not used by this library.
        static Exception NotUsed() { return new StorageException(271, "Not supported by this certificate store."); }
        public void Open(string host, int port, int timeout, Certificate2 certificate, CertificateInfo entity, ItemList items, string user, int flags, string password) { throw NotUsed(); }
        public void Reopen(string host, int port, int timeout, Certificate2 certificate, CertificateInfo entity, ItemList items, string user, int flags, string password) { throw NotUsed(); }
        public void SetAuthInfo(IAuthInfo info) { throw NotUsed(); }
        public void SetAccount(string value) { throw NotUsed(); }
        public CertificateInfo CreateEntity(string name, byte[] data) { return Load(name, data); }
        /// <summary>
        /// Passes the string's UTF-8 bytes to Load; a null string becomes empty data, so Find falls
        /// back to the store.
        /// </summary>
        public CertificateInfo CreateEntity(string name, string data) { return Load(name, Encoding.UTF8.GetBytes(data ?? "")); }
        public void SetHeader(string name, string value) { throw NotUsed(); }
        public Certificate2[] GetCertificates(string store) { throw NotUsed(); }
        /// <summary>
        /// This member and HasValue return fixed defaults instead of throwing like their
        /// neighbours.
        /// </summary>
        public int GetTimeout() { return 0; }
        public string Lookup(string section, string name) { throw NotUsed(); }
        public bool HasValue(string name) { return false; }
        public string GetValue(string name) { throw NotUsed(); }
        public IPublicKey OpenChannel(string name, string value) { throw NotUsed(); }
        public string ComputeText(string name, byte[] data) { throw NotUsed(); }
        public IPrivateKey OpenStream(string name, byte[] data) { throw NotUsed(); }
        public void Report(string name, string value, string detail, int code) { throw NotUsed(); }
        public void Report(byte[] data, string value, string detail, int code) { throw NotUsed(); }
        public void Log(int level, byte[] data, string message) { throw NotUsed(); }
        /// <summary>
        /// offset is narrowed to int before the base64 conversion, which throws
        /// ArgumentOutOfRangeException when the range lies outside data.
        /// </summary>
        public string Encode(byte[] data, long offset, int length) { return Convert.ToBase64String(data, (int)offset, length); }
    }

    // Store types 0 and 1: the user's or machine's named system store.
    internal class SystemStoreProvider : CertificateStoreProvider
    {
        /// <summary>
        /// Bytes passed to Load take precedence and are parsed directly. Otherwise store holds the
        /// store name as UTF-8, with "MY" used when it is empty. Type 1 opens the machine location;
        /// every other type opens the current user's.
        /// </summary>
        protected override X509Certificate2 Find(string subject, byte[] data)
        {
            if (data != null && data.Length > 0) return new X509Certificate2(data);
            X509Store x509 = new X509Store(Encoding.UTF8.GetString(store).Length > 0 ? Encoding.UTF8.GetString(store) : "MY",
                storeType == 1 ? StoreLocation.LocalMachine : StoreLocation.CurrentUser);
            x509.Open(OpenFlags.ReadOnly);
            // The store is opened read-only and closed in finally, so it is closed even when
            // matching throws.
            try { return FromCollection(x509.Certificates, subject); } finally { x509.Close(); }
        }
    }

    // The alternate store: the user's store whatever the type.
    internal class AlternateStoreProvider : SystemStoreProvider { }

    // Store types 2 and 3: a PFX file (2) or PFX bytes (3).
    internal class PfxStoreProvider : CertificateStoreProvider
    {
        /// <summary>
        /// Bytes passed to Load are parsed with the password. Otherwise type 2 reads store as a
        /// UTF-8 file path, and any other type uses store as the PFX bytes. Keys are imported as
        /// exportable, and the first certificate matching the subject is returned.
        /// </summary>
        protected override X509Certificate2 Find(string subject, byte[] data)
        {
            if (data != null && data.Length > 0) return new X509Certificate2(data, password);
            byte[] pfx = storeType == 2 ? File.ReadAllBytes(Encoding.UTF8.GetString(store)) : store;
            X509Certificate2Collection certificates = new X509Certificate2Collection();
            certificates.Import(pfx, password, X509KeyStorageFlags.Exportable);
            return FromCollection(certificates, subject);
        }
    }

    // Store types 11 and 12: a bundle of certificates, as a file (11) or bytes (12).
    internal class BundleStoreProvider : PfxStoreProvider { }

    // Store types 6 and up: a certificate file (even types) or its bytes (odd types).
    internal class KeyFileStoreProvider : CertificateStoreProvider
    {
        /// <summary>
        /// Even store types read the file named by store, and odd types use store as the
        /// certificate bytes. The subject is not matched, so Load returns the file's certificate
        /// whatever subject was asked for.
        /// </summary>
        protected override X509Certificate2 Find(string subject, byte[] data)
        {
            if (data != null && data.Length > 0) return new X509Certificate2(data, password);
            byte[] bytes = storeType % 2 == 0 ? File.ReadAllBytes(Encoding.UTF8.GetString(store)) : store;
            return new X509Certificate2(bytes, password);
        }
    }
}
