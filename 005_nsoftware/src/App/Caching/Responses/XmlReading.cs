/*
 * Loads an XML string into a System.Xml document, optionally replays it as events to the owning
 * request, and then lets callers move one selection around it by path. Parse clears all state,
 * loads the text and selects the root element. SelectPath moves the selection, and Select rebuilds
 * the cached child and attribute lists that the index-based getters read. Every getter works on
 * the current selection, so it must follow a successful Parse. XmlValueReader bundles the
 * existence check, selection and text read into one call, and leaves the reader pointed at the
 * path it read.
 */
using System;
using System.Collections;
using System.IO;
using System.Text;
using System.Xml;

namespace App.Caching.Responses
{
    // XML reader over System.Xml: parse a response, select a node by path, read its children, text and attributes.
    // Paths are "/A/B", "/A/B[2]" (1-based among same-named siblings) and "/A/[3]" (3rd child element).
    internal class XmlDocumentReader
    {
        /// <summary>
        /// Parse uses the owner only when it is a StorageRequestBase. Any other owner gets no
        /// events.
        /// </summary>
        readonly object owner;
        XmlDocument document;
        XmlNode current;
        /// <summary>
        /// Select rebuilds this list each time. It holds only element children, so text, comments
        /// and whitespace between them are skipped.
        /// </summary>
        ItemList children = new ItemList();
        internal ItemList attributes = new ItemList();

        public XmlDocumentReader(object owner, object context)
        {
            this.owner = owner;
        }

        public void eK(bool option) { }

        public void Clear()
        {
            document = null;
            current = null;
            children.Clear();
            attributes.Clear();
        }

        public void Parse(string text)
        {
            // Clearing first means a failed load leaves no selection or lists from the previous
            // document behind.
            Clear();
            document = new XmlDocument();
            try {
                // Null becomes an empty string, which LoadXml rejects. Null or empty input
                // therefore ends in StorageException 101, with document set back to null so that
                // HasPath returns false afterwards.
                document.LoadXml(text ?? "");
            }
            catch (XmlException e) {
                document = null;
                throw new StorageException(e, 101, "Invalid XML: " + e.Message);
            }
            StorageRequestBase sink = owner as StorageRequestBase;
            // The whole document is replayed once, before the root is selected. This includes
            // comments and processing instructions outside the root, but no attributes.
            if (sink != null) Replay(document, sink);
            Select(document.DocumentElement);
        }

        // Reports the parsed document as start/end element, text, comment and processing-instruction events.
        static void Replay(XmlNode node, StorageRequestBase sink)
        {
            foreach (XmlNode child in node.ChildNodes) {
                switch (child.NodeType) {
                    case XmlNodeType.Element:
                        // The last argument is true when the element has no child nodes, as for
                        // <a/> or <a></a>. The end event gets the same value.
                        sink.RaiseStartElement(child.NamespaceURI, child.LocalName, child.Name, !child.HasChildNodes);
                        Replay(child, sink);
                        sink.RaiseEndElement(child.NamespaceURI, child.LocalName, child.Name, !child.HasChildNodes);
                        break;
                    case XmlNodeType.Text:
                    case XmlNodeType.CDATA:
                        // Text and CDATA are handed over as UTF-8 bytes, while whitespace and
                        // comments go as strings.
                        sink.RaiseCharacters(Encoding.UTF8.GetBytes(child.Value));
                        break;
                    case XmlNodeType.Whitespace:
                    case XmlNodeType.SignificantWhitespace:
                        sink.RaiseIgnorableWhitespace(child.Value);
                        break;
                    case XmlNodeType.Comment:
                        sink.RaiseComment(child.Value);
                        break;
                    case XmlNodeType.ProcessingInstruction:
                        sink.RaisePI(child.Name + " " + child.Value);
                        break;
                }
            }
        }

        void Select(XmlNode node)
        {
            current = node;
            children.Clear();
            attributes.Clear();
            if (node == null) return;
            foreach (XmlNode child in node.ChildNodes) {
                if (child.NodeType == XmlNodeType.Element) children.Add(new XmlElementEntry((XmlElement)child));
            }
            if (node.Attributes != null) {
                foreach (XmlAttribute attribute in node.Attributes) attributes.Add(attribute);
            }
        }

        /// <summary>
        /// The walk starts at the document node, so the first segment must match the root element.
        /// For "/Root/Item[2]", the first step finds Root and the second finds Root's second Item
        /// child. A segment matches an element by either its qualified or its local name. An index
        /// of zero, a negative index or one past the match count returns null, and so does
        /// non-numeric bracket text such as "[x]".
        /// </summary>
        XmlNode Find(string path)
        {
            if (document == null || document.DocumentElement == null) return null;
            XmlNode node = document;
            foreach (string part in (path ?? "").Split('/')) {
                if (part.Length == 0) continue;
                string name = part;
                int index = 1;
                bool any = false;
                int open = part.IndexOf('[');
                // A segment whose "[" is not closed by a trailing "]" is matched as a literal name
                // with index 1.
                if (open >= 0 && part.EndsWith("]")) {
                    if (!int.TryParse(part.Substring(open + 1, part.Length - open - 2), out index)) return null;
                    name = part.Substring(0, open);
                    any = name.Length == 0;
                }
                XmlNode found = null;
                int seen = 0;
                foreach (XmlNode child in node.ChildNodes) {
                    if (child.NodeType != XmlNodeType.Element) continue;
                    if (!any && child.Name != name && child.LocalName != name) continue;
                    if (++seen == index) { found = child; break; }
                }
                if (found == null) return null;
                node = found;
            }
            // A path with no segments, such as "" or "/", resolves to the root element rather than
            // the document node.
            return node == document ? document.DocumentElement : node;
        }

        public void SelectPath(string path)
        {
            XmlNode node = Find(path);
            // A missing path throws code 102 instead of returning null. Callers that need a soft
            // check call HasPath first, as ReadText does.
            if (node == null) throw new StorageException(102, "XPath not found: " + path);
            Select(node);
        }

        public bool HasPath(string path) { return Find(path) != null; }
        public int GetChildCount() { return children.Size(); }
        public ItemList GetChildren() { return children; }
        // Child element at index of the selected node; an empty entry when it has no such child.
        public XmlElementEntry GetChild(int index) { return index >= 0 && index < children.Size() ? (XmlElementEntry)children.ItemAt(index) : new XmlElementEntry(null); }
        /// <summary>
        /// InnerText joins the text of all descendants, so for
        /// &lt;a&gt;x&lt;b&gt;y&lt;/b&gt;&lt;/a&gt; the result is "xy".
        /// </summary>
        public string GetText() { return current == null ? "" : current.InnerText; }
        public string GetAttributeName(int index) { return ((XmlAttribute)attributes.ItemAt(index)).LocalName; }
        public string GetAttributeValue(int index) { return ((XmlAttribute)attributes.ItemAt(index)).Value; }

        internal string Name() { return current == null ? "" : current.LocalName; }
        internal string NamespaceUri() { return current == null ? "" : current.NamespaceURI; }
        internal string Prefix() { return current == null ? "" : current.Prefix; }
        /// <summary>
        /// The root element gives "" because its parent is the document node. This returns the
        /// qualified name, while Name returns the local one.
        /// </summary>
        internal string ParentName() { return current == null || current.ParentNode == null || current.ParentNode == document ? "" : current.ParentNode.Name; }
        internal string OuterXml() { return current == null ? "" : current.OuterXml; }

        internal IList Namespaces()
        {
            ItemList list = new ItemList();
            if (current == null) return list;
            XmlNamespaceManager manager = new XmlNamespaceManager(document.NameTable);
            // The walk goes outward from the selection, so nearer declarations come first. A
            // prefix declared again on an ancestor appears once for each level that declares it.
            for (XmlNode node = current; node != null && node != document; node = node.ParentNode) {
                foreach (XmlAttribute attribute in node.Attributes) {
                    if (attribute.Prefix == "xmlns") list.Add(new XmlNamespaceCore(attribute.LocalName, attribute.Value));
                    else if (attribute.Name == "xmlns") list.Add(new XmlNamespaceCore("", attribute.Value));
                }
            }
            return list;
        }
    }

    // One XML element: its qualified name and text.
    internal class XmlElementEntry
    {
        readonly XmlElement element;
        public XmlElementEntry(XmlElement element) { this.element = element; }
        public string GetName() { return element == null ? "" : element.Name; }
        public string GetText() { return element == null ? "" : element.InnerText; }
        public override string ToString() { return GetName(); }
    }

    // Reads the text at a path; in B the "%i" of the path is the 0-based index, given to the path 1-based.
    internal class XmlValueReader
    {
        public string ReadText(XmlDocumentReader reader, string path)
        {
            // The check comes first so that a missing path yields "" and not an exception. When
            // the path exists, the reader's selection stays moved to it.
            if (!reader.HasPath(path)) return "";
            reader.SelectPath(path);
            return reader.GetText();
        }

        public string ReadIndexedText(XmlDocumentReader reader, string path, int index)
        {
            // Every "%i" is replaced. For example, "/A/B[%i]" with index 0 becomes "/A/B[1]", the
            // first B under A.
            return ReadText(reader, path.Replace("%i", (index + 1).ToString()));
        }
    }

    internal class XmlNamespaceCore : ICloneable
    {
        string prefix = "";
        string uri = "";
        public XmlNamespaceCore() { }
        /// <summary>
        /// Null arguments are stored as "". Clone is a shallow copy, and because both fields are
        /// immutable strings the clone is fully independent.
        /// </summary>
        public XmlNamespaceCore(string prefix, string uri) { this.prefix = prefix ?? ""; this.uri = uri ?? ""; }
        public string GetPrefix() { return prefix; }
        public void SetPrefix(string value) { prefix = value ?? ""; }
        public string GetUri() { return uri; }
        public void SetUri(string value) { uri = value ?? ""; }
        public object Clone() { return MemberwiseClone(); }
    }
}
