using System;
using System.Collections;
using System.Globalization;
using System.Security.Cryptography;
using System.Text;
using System.Threading;

namespace App.Caching.Responses
{
    // Mutable string used throughout the clients and the signer.
    internal class TextBuilder
    {
        StringBuilder text = new StringBuilder();

        public int eX(string value) { text.Clear(); text.Append(value); return 0; }
        public string LT() { return text.ToString(); }
        public int Lc() { return text.Length; }
        public void LI() { text.Clear(); }
        public int eR(string value) { text.Append(value); return 0; }
        public void eR() { eX(LT().ToLowerInvariant()); }
        public void eD(char value) { text.Append(value); }
        public void ee(int value) { text.Append(value.ToString(CultureInfo.InvariantCulture)); }
        public void ee() { eX(Uri.UnescapeDataString(LT().Replace('+', ' '))); }
        public int ey() { return int.Parse(LT().Trim(), CultureInfo.InvariantCulture); }
        public char eq(int index) { return index >= 0 && index < text.Length ? text[index] : '\0'; }
        public bool ew(string value) { return string.Equals(LT(), value ?? "", StringComparison.OrdinalIgnoreCase); }
        public bool ej(string value) { return ew(value); }
        public bool eN(string value) { return LT().StartsWith(value ?? "", StringComparison.OrdinalIgnoreCase); }
        public bool eG(string value) { return LT().EndsWith(value ?? "", StringComparison.OrdinalIgnoreCase); }
        public int eU(string value) { return LT().IndexOf(value ?? "", StringComparison.Ordinal); }
        public int eB(char value) { return LT().IndexOf(value); }
        public int K(string value, int start)
        {
            if (start < 0) start = 0;
            return start > text.Length ? -1 : LT().IndexOf(value, start, StringComparison.Ordinal);
        }
        // Keeps [start, end).
        public void B(int start, int end)
        {
            string value = LT();
            start = Math.Max(0, Math.Min(start, value.Length));
            end = Math.Max(start, Math.Min(end, value.Length));
            eX(value.Substring(start, end - start));
        }
        // Drops everything before index.
        public void eH(int index) { string value = LT(); eX(index >= value.Length ? "" : value.Substring(Math.Max(0, index))); }
        public void ev(int index) { eH(index); }
        // Cuts at index.
        public void eP(int index) { if (index >= 0 && index < text.Length) text.Length = index; }
        public void LA() { eX(LT().Trim()); }
        public void Lz() { eX(LT().Trim()); }
        public byte[] Lf() { return Encoding.UTF8.GetBytes(LT()); }
        public void es(byte[] value) { eX(value == null ? "" : Encoding.UTF8.GetString(value)); }
        public void eO(byte[] value) { es(value); }
        public void ey(byte[] value) { if (value != null) text.Append(Encoding.UTF8.GetString(value)); }
        public void eL(byte[] value) { es(value); }
        // Base64: eL() decodes the text, M/q encode into it.
        public void eL() { eX(Encoding.UTF8.GetString(Convert.FromBase64String(LT()))); }
        public void M(string value, int length) { text.Append(Convert.ToBase64String(Encoding.UTF8.GetBytes(value.Substring(0, Math.Min(length, value.Length))))); }
        public void q(byte[] value, int length) { eX(Convert.ToBase64String(value, 0, length)); }
        public void U(string value, int length) { text.Append(value.Substring(0, Math.Min(length, value.Length))); }
        public void eT(string value) { text.Append(Uri.EscapeDataString(value ?? "")); }

        // Percent-encodes every character whose entry in keep (indexed from ' ') is false.
        public void P(string value, bool[] keep)
        {
            foreach (byte b in Encoding.UTF8.GetBytes(value ?? "")) {
                int i = b - 32;
                if (i >= 0 && i < keep.Length && keep[i]) text.Append((char)b);
                else text.Append('%').Append(b.ToString("X2"));
            }
        }

        public override string ToString() { return LT(); }
    }

    // Ordered list of strings.
    internal class NameTable
    {
        readonly System.Collections.Generic.List<string> items = new System.Collections.Generic.List<string>();
        public void ey(string value) { items.Add(value); }
        public string eR(int index) { return index >= 0 && index < items.Count ? items[index] : ""; }
        public int LT() { return items.Count; }
        public void Lf() { items.Clear(); }
        public int ee(string value) { return items.IndexOf(value); }
        public void B(int index, string value) { if (index == items.Count) items.Add(value); else items[index] = value; }
        // Appends to the last entry.
        public void eL(string value) { if (items.Count > 0) items[items.Count - 1] += value; }
        public void U(string value, int length) { items.Add(value.Substring(0, Math.Min(length, value.Length))); }
    }

    internal class ItemList : IList
    {
        readonly ArrayList items = new ArrayList();
        public int Add(object value) { return items.Add(value); }
        public void Clear() { items.Clear(); }
        public int Count() { return items.Count; }
        public int N() { return items.Count; }
        public object Get(int index) { return items[index]; }
        public object H(int index) { return items[index]; }
        public object P(int index) { return items[index]; }
        public void f(int index) { items.RemoveAt(index); }
        public void M(HeaderParameter value) { items.Add(value); }
        public void RemoveAt(int index) { items.RemoveAt(index); }
        public object this[int index] { get { return items[index]; } set { items[index] = value; } }
        public bool Contains(object value) { return items.Contains(value); }
        public int IndexOf(object value) { return items.IndexOf(value); }
        public void Insert(int index, object value) { items.Insert(index, value); }
        public void Remove(object value) { items.Remove(value); }
        public bool IsReadOnly { get { return false; } }
        public bool IsFixedSize { get { return false; } }
        int ICollection.Count { get { return items.Count; } }
        public object SyncRoot { get { return items.SyncRoot; } }
        public bool IsSynchronized { get { return false; } }
        public void CopyTo(Array array, int index) { items.CopyTo(array, index); }
        public IEnumerator GetEnumerator() { return items.GetEnumerator(); }
    }

    // Splits a string at a separator; LA/Lf return the next token, Lc tells whether one is left.
    internal class StringSplitter
    {
        string[] tokens = new string[0];
        int position;
        bool skipEmpty;

        public StringSplitter() { }
        public StringSplitter(string text, string separator) { U(text, separator); }
        public void U(string text, string separator)
        {
            tokens = (text ?? "").Split(new[] { separator }, StringSplitOptions.None);
            if (text == null || text.Length == 0) tokens = new string[0];
            position = 0;
        }
        public void eR(bool value) { skipEmpty = value; }
        public bool Lc()
        {
            while (skipEmpty && position < tokens.Length && tokens[position].Length == 0) position++;
            return position < tokens.Length;
        }
        public string Lf() { return Lc() ? tokens[position++] : ""; }
        public string LA() { return Lf(); }
    }

    // Byte and string helpers.
    internal static class Base64Helper
    {
        public static byte[] Copy(byte[] value) { return value == null ? null : (byte[])value.Clone(); }
        public static byte[] CopyRange(byte[] value, int offset, int length) { return y(value, offset, length); }
        public static byte[] MarshalByteArray(byte[] value, int offset, int length) { return y(value, offset, length); }
        public static byte[] Slice(byte[] value, int offset, int length) { return y(value, offset, length); }
        public static byte[] y(byte[] value, int offset, int length)
        {
            if (value == null) return null;
            byte[] result = new byte[length];
            Array.Copy(value, offset, result, 0, length);
            return result;
        }
        // PEM or Base64 text to bytes.
        public static byte[] Decode(string value)
        {
            StringBuilder body = new StringBuilder();
            foreach (string line in (value ?? "").Split('\n')) {
                if (!line.StartsWith("-----")) body.Append(line.Trim());
            }
            return Convert.FromBase64String(body.ToString());
        }
        public static byte[] ToPem(byte[] data, string label)
        {
            return Encoding.ASCII.GetBytes("-----BEGIN " + label + "-----\r\n" + Convert.ToBase64String(data, Base64FormattingOptions.InsertLineBreaks) + "\r\n-----END " + label + "-----\r\n");
        }
        public static bool EqualsIgnoreCase(string a, string b) { return string.Equals(a, b, StringComparison.OrdinalIgnoreCase); }
        public static bool f(string a, string b) { return EqualsIgnoreCase(a, b); }
        public static byte[] FromInt(int value, int size)
        {
            byte[] result = new byte[size];
            for (int i = size - 1; i >= 0; i--) { result[i] = (byte)value; value >>= 8; }
            return result;
        }
        public static int ToInt(byte[] value, int offset, int length)
        {
            int result = 0;
            for (int i = offset; i < offset + length; i++) result = (result << 8) | value[i];
            return result;
        }
        public static string ToHex(long value, int width) { return value.ToString("X" + width); }
        public static string G(string value, int start, int end) { return value.Substring(start, end - start); }
        public static string T(string value, int start) { return value.Substring(start); }
        public static byte[] GetBytes(string value) { return Encoding.UTF8.GetBytes(value ?? ""); }
        public static byte[] yD(string value) { return Encoding.UTF8.GetBytes(value ?? ""); }
        // One byte per character (for percent-decoding).
        public static byte[] yv(string value) { return Encoding.GetEncoding(28591).GetBytes(value ?? ""); }
        // Base64 text to bytes, skipping characters outside the Base64 alphabet.
        public static byte[] H(string value)
        {
            StringBuilder clean = new StringBuilder();
            foreach (char c in value ?? "") if (char.IsLetterOrDigit(c) && c < 128 || c == '+' || c == '/') clean.Append(c);
            if (clean.Length % 4 == 1) clean.Length--;
            while (clean.Length % 4 != 0) clean.Append('=');
            return Convert.FromBase64String(clean.ToString());
        }
        public static byte[] T(byte[] value) { return Encoding.ASCII.GetBytes(Convert.ToBase64String(value)); }
        public static long yL(string value)
        {
            long result;
            return long.TryParse((value ?? "").Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, out result) ? result : 0;
        }
        public static string ys(byte[] value) { return value == null ? "" : Encoding.UTF8.GetString(value); }
        public static string yX(byte[] value) { return ys(value); }
        public static string[] Split(string value, string separator) { return (value ?? "").Split(new[] { separator }, StringSplitOptions.RemoveEmptyEntries); }
        // 6: MD5 digest; 8: lower-case hex text.
        public static byte[] Transform(int kind, byte[] value)
        {
            if (kind == 6) using (MD5 md5 = MD5.Create()) return md5.ComputeHash(value);
            if (kind == 8) {
                StringBuilder hex = new StringBuilder();
                foreach (byte b in value) hex.Append(b.ToString("x2"));
                return Encoding.ASCII.GetBytes(hex.ToString());
            }
            return value;
        }
    }

    // Text to bytes and back in a named charset (UTF-8 when none is given).
    internal static class TextCodec
    {
        static Encoding Get(string charset)
        {
            if (string.IsNullOrEmpty(charset)) return Encoding.UTF8;
            try { return Encoding.GetEncoding(charset); } catch (ArgumentException) { return Encoding.UTF8; }
        }
        public static string Decode(byte[] data, string charset) { return data == null ? "" : Get(charset).GetString(data); }
        public static byte[] Encode(string text, string charset) { return Get(charset).GetBytes(text ?? ""); }
        public static string Bytes2String(byte[] data, string charset) { return Decode(data, charset); }
        public static string BytesToString(byte[] data, string charset) { return Decode(data, charset); }
        public static string s(byte[] data, string charset) { return Decode(data, charset); }
        public static byte[] String2Bytes(string text, string charset) { return Encode(text, charset); }
    }

    // Base64 coder: sa/LM pick the direction (1 or true encodes), Lq/LP take the input, eL/Lq run it, LT/LH give the output.
    internal class ByteStreamProcessor
    {
        internal int sa;
        byte[] input = new byte[0];
        byte[] output = new byte[0];
        public ByteStreamProcessor(object owner, object context) { }
        public void LM(bool encode) { sa = encode ? 1 : 0; }
        public void LP(byte[] value) { input = value ?? new byte[0]; }
        public void Lq(byte[] value) { input = value ?? new byte[0]; }
        public void LH(int lineLength) { }
        public void eL(int mode) { Lq(); }
        public void Lq()
        {
            try {
                output = sa == 1 ? Encoding.ASCII.GetBytes(Convert.ToBase64String(input)) : Convert.FromBase64String(Encoding.ASCII.GetString(input));
            }
            catch (FormatException e) {
                throw new StorageException(e, 601, "Invalid Base64 data.");
            }
        }
        public byte[] LH() { return output; }
        public byte[] LT() { return output; }
        // Two hex digits at offset as one byte.
        public static byte K(byte[] data, int offset)
        {
            return byte.Parse(Encoding.ASCII.GetString(data, offset, 2), NumberStyles.HexNumber);
        }
    }

    internal static class CryptoFactory
    {
        public static KeyedHashAlgorithm j(string name)
        {
            switch (name.ToLowerInvariant()) {
                case "hmacsha256": return new HMACSHA256();
                case "hmacsha1": return new HMACSHA1();
                case "hmacmd5": return new HMACMD5();
            }
            throw new StorageException(2801, "Unsupported algorithm: " + name);
        }
        public static HashAlgorithm v(string name)
        {
            switch (name.ToLowerInvariant()) {
                case "md5": return MD5.Create();
                case "sha1": return SHA1.Create();
                case "sha256": return SHA256.Create();
            }
            throw new StorageException(2801, "Unsupported algorithm: " + name);
        }
        public static byte[] j(string name, byte[] data)
        {
            using (HashAlgorithm hash = v(name)) return hash.ComputeHash(data);
        }
    }

    internal static class ThreadPacer
    {
        public static void Wait(object syncObject, int milliseconds)
        {
            Monitor.Wait(syncObject, milliseconds);
        }
    }

    internal class WrappingEnumerator : IEnumerator
    {
        readonly IEnumerator inner;
        readonly WrapFunc wrap;
        public WrappingEnumerator(IEnumerator inner, WrapFunc wrap) { this.inner = inner; this.wrap = wrap; }
        public object Current { get { return wrap(inner.Current); } }
        public bool MoveNext() { return inner.MoveNext(); }
        public void Reset() { inner.Reset(); }
    }

    internal static class Defaults
    {
        internal static readonly byte[] EmptyBytes = new byte[0];
        internal static readonly string EmptyString = "";
        internal static readonly string jo = "";
    }
}
