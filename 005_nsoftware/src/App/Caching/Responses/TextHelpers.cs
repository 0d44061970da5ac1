/*
 * Provides the string, byte, encoding and hashing helpers that the transport classes build on.
 * TextBuilder wraps one StringBuilder. Its comparisons are ordinal, its number formatting uses the
 * invariant culture, and several of its index-taking methods clamp bad indexes or return a neutral
 * value instead of throwing. NameTable, ItemList and StringSplitter hold per-instance lists or
 * tokens and share no state. The static helpers convert between text, Base64, PEM, hex and
 * integers and name hash algorithms. Base64Coder is stateful and needs its calls in order:
 * SetEncode, then SetInput or LoadInput, then Process, then GetOutput or GetResult.
 */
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
        /// <summary>
        /// This builder is the only state; every method reads or rewrites it, and Set replaces the
        /// whole content rather than adding to it.
        /// </summary>
        StringBuilder text = new StringBuilder();

        /// <summary>
        /// Clears before appending, so passing null leaves the builder empty; the return value is
        /// always 0.
        /// </summary>
        public int Set(string value) { text.Clear(); text.Append(value); return 0; }
        public string Text() { return text.ToString(); }
        public int Length() { return text.Length; }
        public void Clear() { text.Clear(); }
        public int Append(string value) { text.Append(value); return 0; }
        /// <summary>
        /// Lower-cases with the invariant culture, so "TITLE" becomes "title" whatever the thread
        /// culture is.
        /// </summary>
        public void ToLower() { Set(Text().ToLowerInvariant()); }
        public void Append(char value) { text.Append(value); }
        public void Append(int value) { text.Append(value.ToString(CultureInfo.InvariantCulture)); }
        /// <summary>
        /// '+' is turned into a space before percent-unescaping, so "a+b%2B" becomes "a b+"; doing
        /// it after would also turn the decoded '+' into a space.
        /// </summary>
        public void UrlDecode() { Set(Uri.UnescapeDataString(Text().Replace('+', ' '))); }
        /// <summary>
        /// Trims surrounding whitespace and then parses with the invariant culture; non-numeric or
        /// out-of-range text throws rather than returning a default.
        /// </summary>
        public int ToInt() { return int.Parse(Text().Trim(), CultureInfo.InvariantCulture); }
        /// <summary>
        /// An index outside the text returns '\0' instead of throwing.
        /// </summary>
        public char CharAt(int index) { return index >= 0 && index < text.Length ? text[index] : '\0'; }
        /// <summary>
        /// A null argument is compared as "", so an empty builder equals null.
        /// </summary>
        public bool EqualsIgnoreCase(string value) { return string.Equals(Text(), value ?? "", StringComparison.OrdinalIgnoreCase); }
        public bool Matches(string value) { return EqualsIgnoreCase(value); }
        /// <summary>
        /// Both prefix and suffix tests ignore case, and a null or empty argument always matches.
        /// </summary>
        public bool StartsWith(string value) { return Text().StartsWith(value ?? "", StringComparison.OrdinalIgnoreCase); }
        public bool EndsWith(string value) { return Text().EndsWith(value ?? "", StringComparison.OrdinalIgnoreCase); }
        /// <summary>
        /// Unlike StartsWith and EndsWith, this search is case-sensitive.
        /// </summary>
        public int IndexOf(string value) { return Text().IndexOf(value ?? "", StringComparison.Ordinal); }
        public int IndexOf(char value) { return Text().IndexOf(value); }
        public int IndexOf(string value, int start)
        {
            // A negative start is moved to 0, and a start past the end returns -1 instead of
            // throwing; a start equal to the length is still searched.
            if (start < 0) start = 0;
            return start > text.Length ? -1 : Text().IndexOf(value, start, StringComparison.Ordinal);
        }
        // Keeps [start, end).
        public void KeepRange(int start, int end)
        {
            string value = Text();
            // Both bounds are clamped into the text and end is never below start: for "abcdef",
            // KeepRange(2, 10) keeps "cdef" and KeepRange(4, 2) keeps "".
            start = Math.Max(0, Math.Min(start, value.Length));
            end = Math.Max(start, Math.Min(end, value.Length));
            Set(value.Substring(start, end - start));
        }
        // Drops everything before index.
        public void KeepFrom(int index) { string value = Text(); Set(index >= value.Length ? "" : value.Substring(Math.Max(0, index))); }
        /// <summary>
        /// Drops the first index characters, so "abcdef" with 2 keeps "cdef"; an index at or past
        /// the end empties the builder.
        /// </summary>
        public void RemoveFirst(int index) { KeepFrom(index); }
        // Cuts at index.
        public void Truncate(int index) { if (index >= 0 && index < text.Length) text.Length = index; }
        /// <summary>
        /// Trim and TrimSpaces behave the same and remove all leading and trailing whitespace, not
        /// only spaces.
        /// </summary>
        public void Trim() { Set(Text().Trim()); }
        public void TrimSpaces() { Set(Text().Trim()); }
        public byte[] ToBytes() { return Encoding.UTF8.GetBytes(Text()); }
        /// <summary>
        /// Null input gives an empty builder; invalid UTF-8 sequences decode to the replacement
        /// character rather than failing.
        /// </summary>
        public void SetBytes(byte[] value) { Set(value == null ? "" : Encoding.UTF8.GetString(value)); }
        public void SetUtf8(byte[] value) { SetBytes(value); }
        public void AppendBytes(byte[] value) { if (value != null) text.Append(Encoding.UTF8.GetString(value)); }
        public void SetFromUtf8(byte[] value) { SetBytes(value); }
        /// <summary>
        /// The content must be valid Base64 or a FormatException is thrown; the decoded bytes are
        /// read back as UTF-8.
        /// </summary>
        public void DecodeBase64() { Set(Encoding.UTF8.GetString(Convert.FromBase64String(Text()))); }
        /// <summary>
        /// Cuts to length characters before UTF-8 encoding, so ("héllo", 2) encodes "hé" as three
        /// bytes and appends "aMOp".
        /// </summary>
        public void AppendBase64(string value, int length) { text.Append(Convert.ToBase64String(Encoding.UTF8.GetBytes(value.Substring(0, Math.Min(length, value.Length))))); }
        /// <summary>
        /// Encodes only the first length bytes of value.
        /// </summary>
        public void SetBase64(byte[] value, int length) { Set(Convert.ToBase64String(value, 0, length)); }
        public void AppendTruncated(string value, int length) { text.Append(value.Substring(0, Math.Min(length, value.Length))); }
        /// <summary>
        /// Null is treated as empty; only the characters that Uri.EscapeDataString leaves alone
        /// stay unescaped.
        /// </summary>
        public void AppendUriEscaped(string value) { text.Append(Uri.EscapeDataString(value ?? "")); }

        // Percent-encodes every character whose entry in keep (indexed from ' ') is false.
        public void AppendPercentEncoded(string value, bool[] keep)
        {
            // Works on UTF-8 bytes, so 'é' becomes "%C3%A9". Index 0 of keep is the space and
            // index 1 is '!'. Control bytes, and bytes past the end of keep, are always encoded,
            // as upper-case hex.
            foreach (byte b in Encoding.UTF8.GetBytes(value ?? "")) {
                int i = b - 32;
                if (i >= 0 && i < keep.Length && keep[i]) text.Append((char)b);
                else text.Append('%').Append(b.ToString("X2"));
            }
        }

        /// <summary>
        /// Returns the content, so a builder can be used directly in string concatenation.
        /// </summary>
        public override string ToString() { return Text(); }
    }

    // Ordered list of strings.
    internal class NameTable
    {
        /// <summary>
        /// Entries keep the order they were added in, and duplicates are allowed.
        /// </summary>
        readonly System.Collections.Generic.List<string> items = new System.Collections.Generic.List<string>();
        public void Add(string value) { items.Add(value); }
        /// <summary>
        /// An index outside the list yields "" instead of throwing.
        /// </summary>
        public string Get(int index) { return index >= 0 && index < items.Count ? items[index] : ""; }
        public int Count() { return items.Count; }
        public void Clear() { items.Clear(); }
        /// <summary>
        /// Uses default string equality, which is case-sensitive.
        /// </summary>
        public int IndexOf(string value) { return items.IndexOf(value); }
        /// <summary>
        /// An index equal to Count appends; any other index must already exist or the list indexer
        /// throws.
        /// </summary>
        public void Set(int index, string value) { if (index == items.Count) items.Add(value); else items[index] = value; }
        // Appends to the last entry.
        public void AppendToLast(string value) { if (items.Count > 0) items[items.Count - 1] += value; }
        /// <summary>
        /// Stores only the first length characters of value.
        /// </summary>
        public void AddTruncated(string value, int length) { items.Add(value.Substring(0, Math.Min(length, value.Length))); }
    }

    /// <summary>
    /// Untyped list over an ArrayList, exposed as IList so it can be indexed and enumerated. Get,
    /// ItemAt, GetItem and the indexer all behave the same and throw on a bad index, unlike
    /// NameTable.Get.
    /// </summary>
    internal class ItemList : IList
    {
        readonly ArrayList items = new ArrayList();
        public int Add(object value) { return items.Add(value); }
        public void Clear() { items.Clear(); }
        public int Count() { return items.Count; }
        public int Size() { return items.Count; }
        public object Get(int index) { return items[index]; }
        public object ItemAt(int index) { return items[index]; }
        public object GetItem(int index) { return items[index]; }
        public void DeleteAt(int index) { items.RemoveAt(index); }
        /// <summary>
        /// The parameter is stored as a plain object, so readers must cast it back.
        /// </summary>
        public void AddParameter(HeaderParameter value) { items.Add(value); }
        public void RemoveAt(int index) { items.RemoveAt(index); }
        public object this[int index] { get { return items[index]; } set { items[index] = value; } }
        public bool Contains(object value) { return items.Contains(value); }
        public int IndexOf(object value) { return items.IndexOf(value); }
        public void Insert(int index, object value) { items.Insert(index, value); }
        public void Remove(object value) { items.Remove(value); }
        public bool IsReadOnly { get { return false; } }
        public bool IsFixedSize { get { return false; } }
        /// <summary>
        /// Implemented explicitly because the public Count is a method, not a property.
        /// </summary>
        int ICollection.Count { get { return items.Count; } }
        public object SyncRoot { get { return items.SyncRoot; } }
        /// <summary>
        /// Never reports itself as synchronized, so callers that share a list must lock SyncRoot
        /// themselves.
        /// </summary>
        public bool IsSynchronized { get { return false; } }
        public void CopyTo(Array array, int index) { items.CopyTo(array, index); }
        public IEnumerator GetEnumerator() { return items.GetEnumerator(); }
    }

    // Splits a string at a separator; Next/NextToken return the next token, HasNext tells whether one is left.
    internal class StringSplitter
    {
        /// <summary>
        /// Starts empty, so HasNext is false until Split has been called.
        /// </summary>
        string[] tokens = new string[0];
        int position;
        bool skipEmpty;

        public StringSplitter() { }
        public StringSplitter(string text, string separator) { Split(text, separator); }
        public void Split(string text, string separator)
        {
            // Empty tokens are kept, so "a,,b" split at "," gives "a", "", "b".
            tokens = (text ?? "").Split(new[] { separator }, StringSplitOptions.None);
            // Null or empty text yields no tokens at all, instead of the single empty token that
            // String.Split would return.
            if (text == null || text.Length == 0) tokens = new string[0];
            position = 0;
        }
        /// <summary>
        /// Takes effect at the next HasNext or Next call, so it can be switched in the middle of
        /// iterating.
        /// </summary>
        public void SetSkipEmpty(bool value) { skipEmpty = value; }
        /// <summary>
        /// When empty tokens are skipped, this call moves the position past them.
        /// </summary>
        public bool HasNext()
        {
            while (skipEmpty && position < tokens.Length && tokens[position].Length == 0) position++;
            return position < tokens.Length;
        }
        /// <summary>
        /// Returns "" once the tokens run out, which looks the same as an empty token unless
        /// HasNext is checked first.
        /// </summary>
        public string Next() { return HasNext() ? tokens[position++] : ""; }
        public string NextToken() { return Next(); }
    }

    // Byte and string helpers.
    internal static class Base64Helper
    {
        /// <summary>
        /// Returns a new array with the same bytes; null stays null.
        /// </summary>
        public static byte[] Copy(byte[] value) { return value == null ? null : (byte[])value.Clone(); }
        public static byte[] CopyRange(byte[] value, int offset, int length) { return SubArray(value, offset, length); }
        public static byte[] MarshalByteArray(byte[] value, int offset, int length) { return SubArray(value, offset, length); }
        public static byte[] Slice(byte[] value, int offset, int length) { return SubArray(value, offset, length); }
        /// <summary>
        /// Null gives null; otherwise the result is exactly length bytes, and Array.Copy throws if
        /// offset plus length runs past the source.
        /// </summary>
        public static byte[] SubArray(byte[] value, int offset, int length)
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
            // Wraps the Base64 body at 76 characters with CRLF line breaks and returns the whole
            // block as ASCII bytes.
            return Encoding.ASCII.GetBytes("-----BEGIN " + label + "-----\r\n" + Convert.ToBase64String(data, Base64FormattingOptions.InsertLineBreaks) + "\r\n-----END " + label + "-----\r\n");
        }
        /// <summary>
        /// Ordinal and case-insensitive; two nulls compare equal.
        /// </summary>
        public static bool EqualsIgnoreCase(string a, string b) { return string.Equals(a, b, StringComparison.OrdinalIgnoreCase); }
        public static bool SameIgnoreCase(string a, string b) { return EqualsIgnoreCase(a, b); }
        /// <summary>
        /// Big-endian and keeps the low bytes: FromInt(258, 4) gives 00 00 01 02. The shift is
        /// arithmetic, so FromInt(-1, 6) gives six FF bytes.
        /// </summary>
        public static byte[] FromInt(int value, int size)
        {
            byte[] result = new byte[size];
            for (int i = size - 1; i >= 0; i--) { result[i] = (byte)value; value >>= 8; }
            return result;
        }
        /// <summary>
        /// Reads bytes big-endian, the inverse of FromInt: {01, 02} gives 258. With more than four
        /// bytes, the earlier ones are shifted out.
        /// </summary>
        public static int ToInt(byte[] value, int offset, int length)
        {
            int result = 0;
            for (int i = offset; i < offset + length; i++) result = (result << 8) | value[i];
            return result;
        }
        /// <summary>
        /// Upper-case hex padded to width digits: ToHex(255, 4) gives "00FF".
        /// </summary>
        public static string ToHex(long value, int width) { return value.ToString("X" + width); }
        /// <summary>
        /// The end index is exclusive, and bad indexes throw, unlike TextBuilder.KeepRange.
        /// </summary>
        public static string SubstringRange(string value, int start, int end) { return value.Substring(start, end - start); }
        public static string SubstringFrom(string value, int start) { return value.Substring(start); }
        public static byte[] GetBytes(string value) { return Encoding.UTF8.GetBytes(value ?? ""); }
        public static byte[] ToUtf8(string value) { return Encoding.UTF8.GetBytes(value ?? ""); }
        // One byte per character (for percent-decoding).
        public static byte[] Latin1Bytes(string value) { return Encoding.GetEncoding(28591).GetBytes(value ?? ""); }
        // Base64 text to bytes, skipping characters outside the Base64 alphabet.
        public static byte[] DecodeBase64(string value)
        {
            StringBuilder clean = new StringBuilder();
            // Keeps ASCII letters and digits plus '+' and '/', dropping whitespace, '=' padding
            // and any other character.
            foreach (char c in value ?? "") if (char.IsLetterOrDigit(c) && c < 128 || c == '+' || c == '/') clean.Append(c);
            // A length of 4n+1 cannot be valid Base64, so its last character is dropped before
            // padding: "QUI" is padded to "QUI=" and gives "AB", while "QUJDR" loses the R and
            // gives "ABC".
            if (clean.Length % 4 == 1) clean.Length--;
            while (clean.Length % 4 != 0) clean.Append('=');
            return Convert.FromBase64String(clean.ToString());
        }
        public static byte[] ToBase64Bytes(byte[] value) { return Encoding.ASCII.GetBytes(Convert.ToBase64String(value)); }
        public static long ParseLong(string value)
        {
            long result;
            // Null, blank, non-numeric or overflowing text gives 0; a leading sign is accepted.
            return long.TryParse((value ?? "").Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, out result) ? result : 0;
        }
        public static string GetString(byte[] value) { return value == null ? "" : Encoding.UTF8.GetString(value); }
        public static string BytesToString(byte[] value) { return GetString(value); }
        /// <summary>
        /// Empty pieces are removed, unlike StringSplitter, so "a,,b" gives two entries.
        /// </summary>
        public static string[] Split(string value, string separator) { return (value ?? "").Split(new[] { separator }, StringSplitOptions.RemoveEmptyEntries); }
        // 6: MD5 digest; 8: lower-case hex text.
        public static byte[] Transform(int kind, byte[] value)
        {
            // Kind 6 returns the 16-byte MD5 digest. Kind 8 turns {0xAB, 0x01} into the ASCII
            // bytes of "ab01". Any other kind returns the input array itself.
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
        /// <summary>
        /// An empty name, or one that Encoding.GetEncoding rejects with ArgumentException, falls
        /// back to UTF-8 without reporting it.
        /// </summary>
        static Encoding Get(string charset)
        {
            if (string.IsNullOrEmpty(charset)) return Encoding.UTF8;
            try { return Encoding.GetEncoding(charset); } catch (ArgumentException) { return Encoding.UTF8; }
        }
        /// <summary>
        /// Null data decodes to "", and null text encodes to an empty array.
        /// </summary>
        public static string Decode(byte[] data, string charset) { return data == null ? "" : Get(charset).GetString(data); }
        public static byte[] Encode(string text, string charset) { return Get(charset).GetBytes(text ?? ""); }
        public static string Bytes2String(byte[] data, string charset) { return Decode(data, charset); }
        public static string BytesToString(byte[] data, string charset) { return Decode(data, charset); }
        public static string GetString(byte[] data, string charset) { return Decode(data, charset); }
        public static byte[] String2Bytes(string text, string charset) { return Encode(text, charset); }
    }

    // Base64 coder: SetEncode picks the direction (true encodes), SetInput/LoadInput take the input, Process runs it, GetOutput/GetResult give the output.
    internal class Base64Coder
    {
        /// <summary>
        /// 1 means encode and 0 means decode; a new coder decodes until SetEncode(true) is called.
        /// </summary>
        internal int direction;
        byte[] input = new byte[0];
        byte[] output = new byte[0];
        /// <summary>
        /// The owner and context arguments are not kept.
        /// </summary>
        public Base64Coder(object owner, object context) { }
        public void SetEncode(bool encode) { direction = encode ? 1 : 0; }
        public void SetInput(byte[] value) { input = value ?? new byte[0]; }
        public void LoadInput(byte[] value) { input = value ?? new byte[0]; }
        /// <summary>
        /// Has no effect: encoded output is never wrapped into lines.
        /// </summary>
        public void SetLineLength(int lineLength) { }
        /// <summary>
        /// The mode argument is ignored.
        /// </summary>
        public void Process(int mode) { Process(); }
        public void Process()
        {
            try {
                // Encoding yields the ASCII bytes of the Base64 text; decoding reads the input as
                // ASCII Base64. Output is replaced only when the conversion succeeds.
                output = direction == 1 ? Encoding.ASCII.GetBytes(Convert.ToBase64String(input)) : Convert.FromBase64String(Encoding.ASCII.GetString(input));
            }
            catch (FormatException e) {
                // Malformed Base64 is reported as StorageException code 601, with the
                // FormatException as the inner exception.
                throw new StorageException(e, 601, "Invalid Base64 data.");
            }
        }
        public byte[] GetOutput() { return output; }
        public byte[] GetResult() { return output; }
        // Two hex digits at offset as one byte.
        public static byte ParseHexByte(byte[] data, int offset)
        {
            // Reads two ASCII hex digits in either case, so "4f" gives 0x4F; non-hex characters
            // throw.
            return byte.Parse(Encoding.ASCII.GetString(data, offset, 2), NumberStyles.HexNumber);
        }
    }

    /// <summary>
    /// Maps algorithm names, matched without regard to case, to .NET instances; any other name
    /// throws StorageException 2801. The caller owns and must dispose what CreateHmac and
    /// CreateHash return, while ComputeHash disposes its own instance.
    /// </summary>
    internal static class CryptoFactory
    {
        public static KeyedHashAlgorithm CreateHmac(string name)
        {
            switch (name.ToLowerInvariant()) {
                // The parameterless HMAC constructors generate a random key, so callers must set
                // Key before hashing.
                case "hmacsha256": return new HMACSHA256();
                case "hmacsha1": return new HMACSHA1();
                case "hmacmd5": return new HMACMD5();
            }
            throw new StorageException(2801, "Unsupported algorithm: " + name);
        }
        public static HashAlgorithm CreateHash(string name)
        {
            switch (name.ToLowerInvariant()) {
                case "md5": return MD5.Create();
                case "sha1": return SHA1.Create();
                case "sha256": return SHA256.Create();
            }
            throw new StorageException(2801, "Unsupported algorithm: " + name);
        }
        public static byte[] ComputeHash(string name, byte[] data)
        {
            using (HashAlgorithm hash = CreateHash(name)) return hash.ComputeHash(data);
        }
    }

    internal static class ThreadPacer
    {
        /// <summary>
        /// The caller must already hold the lock on syncObject or Monitor.Wait throws; the lock is
        /// released while waiting and taken back after a pulse or once the timeout passes.
        /// </summary>
        public static void Wait(object syncObject, int milliseconds)
        {
            Monitor.Wait(syncObject, milliseconds);
        }
    }

    /// <summary>
    /// Applies wrap each time Current is read, so reading Current twice calls wrap twice; moving
    /// and resetting are passed to the inner enumerator.
    /// </summary>
    internal class WrappingEnumerator : IEnumerator
    {
        readonly IEnumerator inner;
        readonly WrapFunc wrap;
        public WrappingEnumerator(IEnumerator inner, WrapFunc wrap) { this.inner = inner; this.wrap = wrap; }
        public object Current { get { return wrap(inner.Current); } }
        public bool MoveNext() { return inner.MoveNext(); }
        public void Reset() { inner.Reset(); }
    }

    /// <summary>
    /// Shared empty values; the byte array has zero length, so no caller can change its contents.
    /// </summary>
    internal static class Defaults
    {
        internal static readonly byte[] EmptyBytes = new byte[0];
        internal static readonly string EmptyString = "";
        internal static readonly string EmptyText = "";
    }
}
