/*
 * Defines the exception types that carry a numeric storage error code, plus thin public wrappers
 * and read-only list views over internal storage entries and the event argument classes raised
 * during requests. Each wrapper keeps its inner entry by reference, and its getters read from that
 * entry on every call. The list views build a wrapper or read a name anew on each index access,
 * and they enumerate by index up to Count. The error code moves through serialization under the
 * key "Code", which the writer and the reader must both use.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing.Design;
using System.Runtime.Serialization;
using App.Caching.Responses;

namespace nsoftware.InAzure
{
    [Serializable]
    public class InAzureException : Exception
    {
        /// <summary>
        /// Stays zero for the public constructors, and is set only by the storage-exception
        /// constructor or by deserialization.
        /// </summary>
        int code;

        public InAzureException() { }
        public InAzureException(string msg) : base(msg) { }
        public InAzureException(string msg, Exception e) : base(msg, e) { }
        protected InAzureException(SerializationInfo info, StreamingContext context) : base(info, context)
        {
            // This key must match the one written in GetObjectData. A stream without it makes
            // GetInt32 throw SerializationException.
            code = info.GetInt32("Code");
        }
        /// <summary>
        /// The storage exception becomes InnerException, and its message and code are copied, so
        /// Code stays readable without unwrapping.
        /// </summary>
        internal InAzureException(StorageException e) : base(e.GetMessage(), e) { code = e.GetCode(); }

        // The error code of the failed operation.
        public int Code { get { return code; } }

        [System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityAction.Demand, SerializationFormatter = true)]
        public override void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            // The base call must come first so the standard exception fields are stored before the
            // extra code value.
            base.GetObjectData(info, context);
            info.AddValue("Code", code);
        }
    }

    [Serializable]
    public class InAzureQueueException : InAzureException
    {
        public InAzureQueueException() { }
        public InAzureQueueException(string msg) : base(msg) { }
        public InAzureQueueException(string msg, Exception e) : base(msg, e) { }
        protected InAzureQueueException(SerializationInfo info, StreamingContext context) : base(info, context) { }
        /// <summary>
        /// The code is copied by the base constructor, so this subtype reports the same Code as the
        /// storage error.
        /// </summary>
        internal InAzureQueueException(StorageException e) : base(e) { }
    }

    [Serializable]
    public class InAzureTableException : InAzureException
    {
        public InAzureTableException() { }
        public InAzureTableException(string msg) : base(msg) { }
        public InAzureTableException(string msg, Exception e) : base(msg, e) { }
        protected InAzureTableException(SerializationInfo info, StreamingContext context) : base(info, context) { }
        /// <summary>
        /// As with the queue exception, the code travels through the base constructor and nothing
        /// is added here.
        /// </summary>
        internal InAzureTableException(StorageException e) : base(e) { }
    }

    // One blob of a listing.
    [TypeConverter(typeof(ExpandableObjectConverter))]
    public class AzureBlob : ICloneable
    {
        /// <summary>
        /// The reference is fixed after construction, and no property has a setter, so a blob can
        /// only be read through this wrapper.
        /// </summary>
        readonly StorageObjectInfo obj;
        public AzureBlob() { obj = new StorageObjectInfo(); }
        internal AzureBlob(StorageObjectInfo obj) { this.obj = obj; }
        internal StorageObjectInfo Unwrap() { return obj; }
        /// <summary>
        /// Wraps a duplicate of the entry rather than the entry itself, so the clone does not share
        /// the original's entry.
        /// </summary>
        public object Clone() { return new AzureBlob((StorageObjectInfo)obj.Duplicate()); }

        public string Name { get { return obj.GetName(); } }
        public string BlobType { get { return obj.GetBlobType(); } }
        public string ETag { get { return obj.GetBlobEtag(); } }
        public string URL { get { return obj.GetUrl(); } }
        public string LeaseStatus { get { return obj.GetLeaseStatus(); } }
        public string Snapshot { get { return obj.GetSnapshot(); } }
        public long Size { get { return obj.GetSize(); } }
        public string ContentType { get { return obj.GetBlobContentType(); } }
        public string ContentEncoding { get { return obj.GetContentEncoding(); } }
        public string ContentLanguage { get { return obj.GetContentLanguage(); } }
        public string CacheControl { get { return obj.GetCacheControl(); } }
        public string LastModified { get { return obj.GetLastModified(); } }
    }

    [TypeConverter(typeof(ExpandableObjectConverter))]
    public class Certificate
    {
        readonly Certificate2 obj;
        public Certificate() { obj = new Certificate2(); }
        internal Certificate(Certificate2 obj) { this.obj = obj; }
        internal Certificate2 Unwrap() { return obj; }
    }

    [TypeConverter(typeof(ExpandableObjectConverter))]
    public class Proxy
    {
        readonly ProxySettings obj;
        public Proxy() { obj = new ProxySettings(); }
        internal Proxy(ProxySettings obj) { this.obj = obj; }
        internal ProxySettings Unwrap() { return obj; }
    }

    // Read-only views over the internal lists.
    public sealed class HeaderList : IEnumerable<Header>
    {
        readonly ItemList list;
        /// <summary>
        /// The list is kept by reference, so Count and the items follow any later change made to it
        /// internally.
        /// </summary>
        internal HeaderList(ItemList list, bool readOnly) { this.list = list; }
        public int Count { get { return list.Size(); } }
        /// <summary>
        /// Each access builds a new Header over the stored pair, and an item of any other type
        /// makes the cast throw.
        /// </summary>
        public Header this[int index] { get { return new Header((NameValuePair)list.ItemAt(index)); } }
        /// <summary>
        /// Count is re-read on each step, so items added or removed during enumeration are seen and
        /// no error is raised.
        /// </summary>
        public IEnumerator<Header> GetEnumerator() { for (int i = 0; i < Count; i++) yield return this[i]; }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
    }

    // Attribute names of the current XPath node; the value of one is Azurerequest.Attr(name).
    public sealed class XMLAttributeList : IEnumerable<string>
    {
        readonly ItemList list;
        internal XMLAttributeList(ItemList list, bool readOnly) { this.list = list; }
        public int Count { get { return list.Size(); } }
        /// <summary>
        /// Items must be XmlAttribute nodes. Only the name is returned, and the value has to be
        /// fetched separately.
        /// </summary>
        public string this[int index] { get { return ((System.Xml.XmlAttribute)list.ItemAt(index)).Name; } }
        public IEnumerator<string> GetEnumerator() { for (int i = 0; i < Count; i++) yield return this[i]; }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
    }

    // Element names of the children of the current XPath node.
    public sealed class XMLElementList : IEnumerable<string>
    {
        readonly ItemList list;
        internal XMLElementList(ItemList list, bool readOnly) { this.list = list; }
        public int Count { get { return list.Size(); } }
        /// <summary>
        /// Items must be element entries, and the cast throws for any other type.
        /// </summary>
        public string this[int index] { get { return ((XmlElementEntry)list.ItemAt(index)).GetName(); } }
        public IEnumerator<string> GetEnumerator() { for (int i = 0; i < Count; i++) yield return this[i]; }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
    }

    public class AzurerequestSSLStatusEventArgs : EventArgs
    {
        internal string Charset = null;
        internal string _Message = null;
        public string Message { get { return _Message; } }
    }

    public class AzurerequestStartElementEventArgs : EventArgs
    {
        internal string Charset = null;
        internal string _Namespace = null;
        internal string _Element = null;
        internal string _QName = null;
        /// <summary>
        /// False until the raising code sets it, so an event built without values reports a
        /// non-empty element.
        /// </summary>
        internal bool _IsEmpty = false;
        public string Namespace { get { return _Namespace; } }
        public string Element { get { return _Element; } }
        public string QName { get { return _QName; } }
        public bool IsEmpty { get { return _IsEmpty; } }
    }

    public class AzurerequestStartPrefixMappingEventArgs : EventArgs
    {
        internal string Charset = null;
        internal string _Prefix = null;
        internal string _URI = null;
        public string Prefix { get { return _Prefix; } }
        public string URI { get { return _URI; } }
    }

    public class AzurerequestStatusEventArgs : EventArgs
    {
        internal string Charset = null;
        internal string _HTTPVersion = null;
        /// <summary>
        /// Zero until the raising code fills it in, and this class does no check on the range.
        /// </summary>
        internal int _StatusCode = 0;
        internal string _Description = null;
        public string HTTPVersion { get { return _HTTPVersion; } }
        public int StatusCode { get { return _StatusCode; } }
        public string Description { get { return _Description; } }
    }

    /// <summary>
    /// Overrides nothing, so every editor member keeps the UITypeEditor base behavior.
    /// </summary>
    public class CertificateUITypeEditor : UITypeEditor { }
}
