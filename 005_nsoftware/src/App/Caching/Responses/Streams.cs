/*
 * Wraps streams and keeps bytes, paths and files for the code that moves data. StreamAdapter
 * passes every Stream member to an inner stream and adds full-read and skip helpers; each subclass
 * only chooses that inner stream: a read-only memory block, a file opened for reading, a file
 * written fresh or appended, or a CryptoStream that encrypts a source as it is read.
 * SymmetricCipher holds one AES setup whose transforms EncryptingStream and EncryptedWriter use,
 * and KeyDerivation fills key and IV buffers from a password. The small holders turn null input
 * into an empty array or string.
 */
using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace App.Caching.Responses
{
    // Stream base for upload sources and download targets.
    internal class StreamAdapter : Stream
    {
        protected Stream inner;

        /// <summary>
        /// This leaves inner null, so a subclass must set inner before any member that forwards to
        /// it is called.
        /// </summary>
        public StreamAdapter() { }
        public StreamAdapter(Stream inner) { this.inner = inner; }

        public int ReadFully(byte[] buffer)
        {
            int total = 0, read;
            while (total < buffer.Length && (read = Read(buffer, total, buffer.Length - total)) > 0) total += read;
            return total;
        }
        public void Skip(long count)
        {
            byte[] buffer = new byte[8192];
            while (count > 0) {
                // Reads in chunks of at most 8192 bytes: Skip(20000) reads 8192, 8192, then 3616.
                // A stream that ends early stops the loop without an error.
                int read = Read(buffer, 0, (int)Math.Min(buffer.Length, count));
                if (read <= 0) break;
                count -= read;
            }
        }
        public void FlushStream() { Flush(); }
        public void CloseStream() { Close(); }

        public override bool CanRead { get { return inner.CanRead; } }
        public override bool CanSeek { get { return inner.CanSeek; } }
        public override bool CanWrite { get { return inner.CanWrite; } }
        public override long Length { get { return inner.Length; } }
        public override long Position { get { return inner.Position; } set { inner.Position = value; } }
        public override void Flush() { inner.Flush(); }
        public override int Read(byte[] buffer, int offset, int count) { return inner.Read(buffer, offset, count); }
        public override long Seek(long offset, SeekOrigin origin) { return inner.Seek(offset, origin); }
        public override void SetLength(long value) { inner.SetLength(value); }
        public override void Write(byte[] buffer, int offset, int count) { inner.Write(buffer, offset, count); }
        protected override void Dispose(bool disposing)
        {
            // The adapter owns its inner stream, so disposing the adapter also disposes the stream
            // it wraps.
            if (disposing && inner != null) inner.Dispose();
            base.Dispose(disposing);
        }
    }

    internal class ByteStream : StreamAdapter
    {
        public ByteStream(byte[] data) : base(new MemoryStream(data ?? new byte[0], false)) { }
    }

    internal class FileInputStream : StreamAdapter
    {
        public FileInputStream(string path) : base(new FileStream(path, FileMode.Open, FileAccess.Read)) { }
    }

    internal class FileWriter : StreamAdapter
    {
        /// <summary>
        /// Create empties an existing file, while Append keeps its content and writes after it.
        /// </summary>
        public FileWriter(string path, bool append) : base(new FileStream(path, append ? FileMode.Append : FileMode.Create, FileAccess.Write)) { }
    }

    internal class MemoryWriter : StreamAdapter
    {
        public MemoryWriter() : base(new MemoryStream()) { }
        /// <summary>
        /// The cast holds because the constructor always makes inner a MemoryStream.
        /// </summary>
        public byte[] ToArray() { return ((MemoryStream)inner).ToArray(); }
    }

    // Reads its source encrypted.
    internal class EncryptingStream : StreamAdapter
    {
        public EncryptingStream(StreamAdapter source, SymmetricCipher cipher)
            : base(new CryptoStream(source, cipher.CreateEncryptor(), CryptoStreamMode.Read)) { }
    }

    // Decrypts what is written to it into the target; the last block is decrypted on Flush.
    internal class EncryptedWriter
    {
        readonly StreamAdapter target;
        readonly AesTransform cipher;
        readonly MemoryStream buffer = new MemoryStream();

        public EncryptedWriter(StreamAdapter target, AesTransform cipher)
        {
            this.target = target;
            this.cipher = cipher;
        }

        /// <summary>
        /// Nothing is decrypted here; all written bytes stay in memory until Flush.
        /// </summary>
        public void Write(byte[] data, int offset, int count) { buffer.Write(data, offset, count); }

        public void Flush()
        {
            using (ICryptoTransform decryptor = cipher.CreateDecryptor()) {
                // The whole buffer goes through one final-block call with a new decryptor, so each
                // Flush decrypts independently. When the data or padding is invalid this throws
                // before the buffer is cleared, and the bytes stay buffered.
                byte[] plain = decryptor.TransformFinalBlock(buffer.ToArray(), 0, (int)buffer.Length);
                target.Write(plain, 0, plain.Length);
            }
            buffer.SetLength(0);
        }
    }

    internal class SymmetricCipher
    {
        protected readonly Aes aes = Aes.Create();
        public SymmetricCipher(byte[] key, byte[] iv, CipherMode mode, PaddingMode padding)
        {
            // Aes rejects a key that is not 16, 24 or 32 bytes long and an IV that is not 16 bytes
            // long.
            aes.Key = key;
            aes.IV = iv;
            aes.Mode = mode;
            aes.Padding = padding;
        }
        public ICryptoTransform CreateEncryptor() { return aes.CreateEncryptor(); }
        public ICryptoTransform CreateDecryptor() { return aes.CreateDecryptor(); }
    }

    internal class AesTransform : SymmetricCipher
    {
        public AesTransform(byte[] key, byte[] iv, CipherMode mode, PaddingMode padding) : base(key, iv, mode, padding) { }
    }

    // Password to key and IV.
    internal class KeyDerivation
    {
        string password = "";
        public void SetPassword(string value) { password = value ?? ""; }
        public void DeriveKeyAndIV(int start, byte[] key, byte[] iv, bool unused)
        {
            using (PasswordDeriveBytes derive = new PasswordDeriveBytes(password, new byte[0])) {
                // Key and IV come from one byte sequence in this order: for a 32-byte key and a
                // 16-byte IV, bytes 0 to 31 fill the key and bytes 32 to 47 fill the IV.
                Array.Copy(derive.GetBytes(key.Length), key, key.Length);
                Array.Copy(derive.GetBytes(iv.Length), iv, iv.Length);
            }
        }
    }

    // The blob data held in memory.
    internal class DataBlock
    {
        byte[] data = new byte[0];
        public int Length() { return data.Length; }
        public byte[] GetData() { return data; }
        public int SetData(byte[] value) { data = value ?? new byte[0]; return 0; }
        public void Load(byte[] value) { data = value ?? new byte[0]; }
        public void SetText(string value) { data = Encoding.UTF8.GetBytes(value ?? ""); }
    }

    // Growable byte buffer.
    internal class ByteBuffer
    {
        readonly MemoryStream data = new MemoryStream();
        string charset = "";
        public int Length() { return (int)data.Length; }
        /// <summary>
        /// The seek keeps appends at the end whatever the position is.
        /// </summary>
        public void Append(byte[] buffer, int offset, int count) { data.Seek(0, SeekOrigin.End); data.Write(buffer, offset, count); }
        public void Append(byte value) { data.Seek(0, SeekOrigin.End); data.WriteByte(value); }
        public byte[] ToArray() { return data.ToArray(); }
        public byte[] GetRange(int offset, int count) { return Base64Helper.SubArray(data.ToArray(), offset, count); }
        public void RemoveRange(int offset, int count)
        {
            // Rebuilds the data without the range: with 10 bytes, RemoveRange(2, 3) writes bytes 0
            // and 1, then bytes 5 to 9, which leaves 7 bytes.
            byte[] all = data.ToArray();
            data.SetLength(0);
            data.Write(all, 0, offset);
            data.Write(all, offset + count, all.Length - offset - count);
        }
        public void SetCharset(string value) { charset = value; }
        public string GetString() { return TextCodec.Decode(ToArray(), charset); }
    }

    internal class LocalFileInfo
    {
        string path = "";
        public string GetPath() { return path; }
        public int PathLength() { return path.Length; }
        public void Clear() { path = ""; }
        public void SetPath(string value) { path = value ?? ""; }
    }

    internal class FileHandle
    {
        readonly string path;
        public FileHandle(string path) { this.path = path; }
        public bool Exists() { return File.Exists(path); }
        /// <summary>
        /// The handle is disposed at once, so no file stays open; an existing file is emptied.
        /// </summary>
        public void Create() { File.Create(path).Dispose(); }
    }
}
