/*
 * Layers an HTTP client over HttpWebRequest. ClientBase keeps the timeout, and
 * ConfigurationProvider turns Config strings into ParameterArgs, which pass through a virtual
 * GetProperty chain where each override handles the names it knows and hands the rest to its base.
 * BaseTransport holds the request settings, the received response and empty event hooks for
 * subclasses. StorageRequestBase runs the exchange: callers set the URL, verb and body, then Get,
 * PerformAction or a Send method calls SendRequest. SendRequest asks WriteHeaders for raw header
 * lines, applies them, writes the body, and stores the status, headers and body or streams them to
 * a sink, throwing StorageException on failure or on status 400 and above. PerformAction(4) or
 * Reset should precede each new operation.
 */
using System;
using System.Collections;
using System.IO;
using System.Net;
using System.Text;
using System.Xml;

namespace App.Caching.Responses
{
    // Root of the transport chain: timeout and message pumping shared by every client.
    internal class ClientBase
    {
        protected internal static int R;
        protected internal static int y;
        protected internal static int L;
        /// <summary>
        /// The timeout is in seconds; SendRequest turns 60 into 60000 ms, and a value of 0 or less
        /// into no timeout.
        /// </summary>
        int timeout = 60;

        public int GetTimeout() { return timeout; }
        public void SetTimeout(int value) { timeout = value; }

        /// <summary>
        /// Pumps Windows Forms messages only when a message loop is running on the calling thread;
        /// otherwise it does nothing.
        /// </summary>
        public void DoEvents()
        {
            if (System.Windows.Forms.Application.MessageLoop) System.Windows.Forms.Application.DoEvents();
        }
    }

    // The Config("name[=value]") entry point and the process-wide licence flags.
    internal class ConfigurationProvider : ClientBase
    {
        /// <summary>
        /// Returned by GetProperty overrides after they apply a setting.
        /// </summary>
        internal static string EmptyResult = "";
        internal static byte[] EmptyBytes = new byte[0];
        internal static bool UseAlternateStore;

        // Process-wide licence state comes from the licence store alone.
        public static bool HasRuntimeKey() { return LicenseStore.IsProcessLicensed(); }
        /// <summary>
        /// All three licence queries return the same LicenseStore answer.
        /// </summary>
        public static bool IsLicenseCheckDisabled() { return LicenseStore.IsProcessLicensed(); }
        public static bool IsLicensed() { return LicenseStore.IsProcessLicensed(); }

        /// <summary>
        /// A bare name is a query and "Name=value" is a set: "Charset" returns the current charset,
        /// and "Charset=latin1" stores it and returns "". Names that no override claims end at the
        /// base GetProperty and yield "".
        /// </summary>
        public string Config(string setting)
        {
            return GetProperty(new ParameterArgs(setting));
        }

        /// <summary>
        /// Answers "" for every setting; overrides test IsNamed, handle their own names and call
        /// the base last.
        /// </summary>
        protected internal virtual string GetProperty(ParameterArgs args)
        {
            return "";
        }

        /// <summary>
        /// Null counts as length 0.
        /// </summary>
        public int LengthOf(string value)
        {
            return value == null ? 0 : value.Length;
        }
    }

    internal interface ILocalFileSettings
    {
        string GetLocalFile();
        void SetLocalFile(string value);
    }

    internal class OwnerContext { }
    internal class ProxySettings { }

    // Collects the raw header text that WriteHeaders emits.
    internal class HeaderWriter
    {
        /// <summary>
        /// SendRequest expects "Name: value" lines separated by CRLF in this text.
        /// </summary>
        readonly StringBuilder text = new StringBuilder();
        public void Append(string value) { text.Append(value); }
        public override string ToString() { return text.ToString(); }
    }

    // One Config call: "Name", "Name=value" or "Name[i]=value".
    internal class ParameterArgs
    {
        readonly string name;
        readonly string value;
        readonly int index = -1;

        /// <summary>
        /// "Timeout[2]=30" gives name "Timeout", index 2 and value "30"; "Charset" has a null value
        /// and so is a query. Only the first '=' splits, so the value may itself contain '='. The
        /// name is trimmed but the value is not.
        /// </summary>
        public ParameterArgs(string setting)
        {
            setting = setting ?? "";
            int eq = setting.IndexOf('=');
            name = (eq < 0 ? setting : setting.Substring(0, eq)).Trim();
            value = eq < 0 ? null : setting.Substring(eq + 1);
            int open = name.IndexOf('[');
            // A bracket at position 0 does not count as an index. Non-numeric bracket text leaves
            // index 0 rather than -1, because TryParse writes 0 on failure.
            if (open > 0 && name.EndsWith("]")) {
                int.TryParse(name.Substring(open + 1, name.Length - open - 2), out index);
                name = name.Substring(0, open);
            }
        }

        /// <summary>
        /// Setting names match without regard to case.
        /// </summary>
        public bool IsNamed(string settingName) { return string.Equals(name, settingName, StringComparison.OrdinalIgnoreCase); }
        public bool IsQuery() { return value == null; }
        /// <summary>
        /// A query has no value, so every getter sees "".
        /// </summary>
        public string GetValue() { return value ?? ""; }
        public string GetStringValue() { return value ?? ""; }
        public int GetIndex() { return index; }
        /// <summary>
        /// Trims the value and parses it with the current culture; bad text throws.
        /// </summary>
        public int GetIntValue() { return int.Parse(GetValue().Trim()); }
        public long GetLongValue() { return long.Parse(GetValue().Trim()); }

        public bool GetBoolValue()
        {
            // Only "true", "on", "1" and "yes", in any case, are true; anything else, including an
            // empty value, is false.
            string v = GetValue().Trim().ToLowerInvariant();
            return v == "true" || v == "on" || v == "1" || v == "yes";
        }
    }

    /// <summary>
    /// Code holds either an internal code (151, 301, 601 or 2801 in the shown code) or, for failed
    /// responses, the HTTP status.
    /// </summary>
    internal class StorageException : Exception
    {
        public int Code;
        readonly string description;

        public StorageException(int code, string message) : base(message)
        {
            Code = code;
            description = message;
        }

        public StorageException(Exception inner, int code, string message) : base(message, inner)
        {
            Code = code;
            description = message;
        }

        public int GetCode() { return Code; }
        public string GetMessage() { return Message; }
        public string GetDescription() { return description; }
        /// <summary>
        /// Null-safe: a null exception gives "".
        /// </summary>
        public static string GetMessage(Exception e) { return e == null ? "" : e.Message; }
    }

    // Transport state: request settings, the response as received, and the event hooks.
    internal class BaseTransport : ConfigurationProvider, IDisposable, ILocalFileSettings
    {
        protected internal object owner;
        protected internal object context;
        protected internal string method = "";
        protected internal string url = "";
        /// <summary>
        /// Never null, because every setter replaces null with an empty array.
        /// </summary>
        protected internal byte[] postData = new byte[0];
        protected internal string statusLine = "";
        /// <summary>
        /// Raw "Key: value\r\n" lines rebuilt by ReadResponse from the response header collection.
        /// </summary>
        protected internal string responseHeaders = "";
        /// <summary>
        /// Holds one NameValuePair for each response header key, in the order the response lists
        /// them.
        /// </summary>
        protected internal ItemList parsedHeaders = new ItemList();
        protected internal byte[] responseBody = new byte[0];
        protected internal string responseContentType = "";
        protected internal string contentType = "";
        protected internal string localFile = "";
        /// <summary>
        /// Any nonzero value lets HttpWebRequest follow redirects automatically.
        /// </summary>
        protected internal int followRedirects;
        /// <summary>
        /// False only while Send is running; it is set back in a finally block.
        /// </summary>
        protected internal bool idle = true;
        protected internal ProxySettings proxy = new ProxySettings();
        protected internal byte[] transferredData = new byte[0];
        /// <summary>
        /// Cap on the bytes copied into transferredData; 65536 by default, and 0 or less means no
        /// cap.
        /// </summary>
        protected internal long transferredDataLimit = 65536;
        protected internal object kv;

        public BaseTransport(object owner, object context)
        {
            this.owner = owner;
            this.context = context;
        }

        /// <summary>
        /// Forwards to the virtual Dispose(bool), which does nothing at this level.
        /// </summary>
        public void Dispose() { Dispose(true); }
        public virtual void Dispose(bool disposing) { }

        public byte[] GetRequestBody() { return postData; }
        public byte[] GetPostData() { return postData; }
        public string GetContentType() { return contentType; }
        public void SetContentType(string value) { contentType = value ?? ""; }
        public int GetFollowRedirects() { return followRedirects; }
        public void SetFollowRedirects(int value) { followRedirects = value; }
        public string GetHttpMethod() { return method; }
        public void SetHttpMethod(string value) { method = value ?? ""; }
        public bool GetIdle() { return idle; }
        public bool IsIdle() { return idle; }
        public ItemList GetParsedHeaders() { return parsedHeaders; }
        public ProxySettings GetProxy() { return proxy; }
        public void SetProxy(ProxySettings value) { proxy = value; }
        public string GetStatusLine() { return statusLine; }
        public byte[] GetTransferredData() { return transferredData; }
        public long GetTransferredDataLimit() { return transferredDataLimit; }
        public void SetTransferredDataLimit(long value) { transferredDataLimit = value; }
        public string GetTransferredHeaders() { return responseHeaders; }
        public string GetLocalFile() { return localFile; }
        public void SetLocalFile(string value) { localFile = value ?? ""; }
        /// <summary>
        /// Clears only the header fields; the status line and body are kept.
        /// </summary>
        public void ResetHeaders() { parsedHeaders.Clear(); responseHeaders = ""; }
        public string GetResponseHeaders() { return responseHeaders; }
        public byte[] GetResponseBody() { return responseBody; }
        public string GetRequestMethod() { return method; }
        public void SetRequestMethod(string value) { method = value ?? ""; }

        /// <summary>
        /// Each On hook has a matching Raise hook, and StorageRequestBase calls the pair back to
        /// back; all of them do nothing here, so subclasses override the ones they need.
        /// </summary>
        public virtual void OnConnected(int code, string description) { }
        public virtual void OnDisconnected(int code, string description) { }
        public virtual void OnEndTransfer(int direction) { }
        public virtual void OnError(int code, string description) { }
        public virtual void OnHeader(string field, string value) { }
        public virtual void OnStartTransfer(int direction) { }
        public virtual void OnTransfer(int direction, long bytesTransferred, int percentDone, byte[] text) { }
        public virtual void OnStatus(string httpVersion, int statusCode, string description) { }
        public virtual void OnSslStatus(string message) { }
        public virtual void OnSslServerAuthentication(byte[] certEncoded, string certSubject, string certIssuer, string status, bool[] accept) { }

        public virtual void RaiseConnected(int code, string description) { }
        public virtual void RaiseConnectionStatus(string type, int code, string description, string extra) { }
        public virtual void RaiseRedirect(string location, bool[] accept) { }
        public virtual void RaiseDisconnected(int code, string description) { }
        public virtual void RaiseHeader(string field, string value) { }
        public virtual void ForwardRecord(string a, string b, string c, string d, string e, bool f) { }
        public virtual void RaiseError(int code, string description) { }
        public virtual void RaiseStatus(string version, int code, string description) { }
    }

    // Holds the body last sent, for the FullRequest setting.
    internal class SentBody
    {
        /// <summary>
        /// Holds the body only when TransferredRequest is on; otherwise it is an empty array.
        /// </summary>
        byte[] data = new byte[0];
        public void Set(byte[] value) { data = value ?? new byte[0]; }
        public byte[] Get() { return data; }
    }

    // The HTTP engine: builds the request from WriteHeaders, sends it with HttpWebRequest and keeps the response.
    internal class StorageRequestBase : BaseTransport
    {
        protected internal bool abs;
        protected internal bool pf;
        protected internal bool oc;
        /// <summary>
        /// Created in the constructor with this request as both arguments; the X-prefixed getters
        /// and SetXPath all read through it.
        /// </summary>
        protected internal XmlDocumentReader xmlReader;
        protected internal StreamAdapter downloadStream;
        protected internal byte[] sentHeaders = new byte[0];
        protected internal SentBody sentBody = new SentBody();
        /// <summary>
        /// At most one of the sink and the encrypted sink is set, because each SetResponseStream
        /// overload clears the other.
        /// </summary>
        StreamAdapter sink;
        EncryptedWriter encryptedSink;
        StorageException lastError;
        /// <summary>
        /// Stored and returned through Config("Charset").
        /// </summary>
        string charset = "utf-8";
        bool connected;
        bool buildDom = true;
        bool validate = true;
        bool transferredRequest;
        string localHost = "";
        string xErrorPath = "";
        string xPath = "";
        /// <summary>
        /// Size of each read from the response stream; SetBufferSize turns 0 or a negative size
        /// back into 65536.
        /// </summary>
        int bufferSize = 65536;
        long startOffset;
        object syncRoot = new object();
        FirewallSettings firewall = new FirewallSettings();
        Certificate2 sslAcceptServerCert = new Certificate2();
        Certificate2 sslCert = new Certificate2();
        Certificate2 sslServerCert = new Certificate2();
        /// <summary>
        /// Volatile because Cancel may run on another thread while ReadResponse is looping.
        /// </summary>
        volatile bool interrupted;

        public StorageRequestBase(object owner, object context) : base(owner, context)
        {
            xmlReader = new XmlDocumentReader(this, this);
        }

        public string GetCharset() { return charset; }
        public bool GetBuildDom() { return buildDom; }
        public void SetBuildDom(bool value) { buildDom = value; }
        public bool GetConnected() { return connected; }
        /// <summary>
        /// Can only clear the flag; only SendRequest sets it to true.
        /// </summary>
        public void SetConnected(bool value) { if (!value) connected = false; }
        public FirewallSettings GetFirewall() { return firewall; }
        public void SetFirewall(FirewallSettings value) { firewall = value; }
        public string GetLocalHost() { return localHost; }
        public void SetLocalHost(string value) { localHost = value ?? ""; }
        public IList GetNamespaces() { return xmlReader.Namespaces(); }
        public Certificate2 GetSSLAcceptServerCert() { return sslAcceptServerCert; }
        public void SetSSLAcceptServerCert(Certificate2 value) { sslAcceptServerCert = value; }
        public Certificate2 GetSSLCert() { return sslCert; }
        public void SetSSLCert(Certificate2 value) { sslCert = value; }
        public Certificate2 GetSSLServerCert() { return sslServerCert; }
        public object GetSyncRoot() { return syncRoot; }
        public void SetSyncRoot(object value) { syncRoot = value; }
        public bool GetValidate() { return validate; }
        public void SetValidate(bool value) { validate = value; }
        public void SetPostData(byte[] value) { postData = value ?? new byte[0]; }
        public void SetDownloadStream(StreamAdapter value) { downloadStream = value; }
        public string GetXErrorPath() { return xErrorPath; }
        public void SetXErrorPath(string value) { xErrorPath = value ?? ""; }
        public string GetXPath() { return xPath; }
        public void SetXPath(string value)
        {
            xPath = value ?? "";
            // An empty path is stored without moving the reader.
            if (xPath.Length > 0) xmlReader.SelectPath(xPath);
        }
        public ItemList GetXAttributes() { return xmlReader.attributes; }
        public ItemList GetXChildren() { return xmlReader.GetChildren(); }
        public string GetXElement() { return xmlReader.Name(); }
        public string GetXNamespace() { return xmlReader.NamespaceUri(); }
        public string GetXPrefix() { return xmlReader.Prefix(); }
        public string GetXParent() { return xmlReader.ParentName(); }
        public string GetXSubTree() { return xmlReader.OuterXml(); }
        public string GetXText() { return xmlReader.GetText(); }
        /// <summary>
        /// Scans the current element's attributes for an exact, case-sensitive name, returning ""
        /// when there is none, so a missing attribute looks the same as an empty one.
        /// </summary>
        public string GetAttribute(string name)
        {
            ItemList attributes = xmlReader.attributes;
            for (int i = 0; i < attributes.Size(); i++) {
                if (xmlReader.GetAttributeName(i) == name) return xmlReader.GetAttributeValue(i);
            }
            return "";
        }

        /// <summary>
        /// These three setters only store the error; none of them raises an event.
        /// </summary>
        public void SetLastError(StorageException error) { lastError = error; }
        public void FireError(StorageException error) { lastError = error; }
        public void ReportError(StorageException error) { lastError = error; }

        /// <summary>
        /// Clears the request, the response and both sinks but keeps settings such as the timeout,
        /// charset, firewall, TransferredRequest and the interrupted flag.
        /// </summary>
        public virtual void Reset()
        {
            method = "";
            url = "";
            postData = new byte[0];
            sink = null;
            encryptedSink = null;
            downloadStream = null;
            ClearResponse();
        }

        /// <summary>
        /// Only sets a flag, which ReadResponse checks after each chunk. It stays set until
        /// PerformAction(4) clears it.
        /// </summary>
        public virtual void Cancel() { interrupted = true; }

        /// <summary>
        /// PerformAction(1) sends a GET unless a verb has already been set.
        /// </summary>
        public virtual void Get(string value)
        {
            SetUrl(value);
            PerformAction(1);
        }

        // The TransferredRequest setting: keep the bytes sent for SentHeaders/FullRequest.
        protected internal override string GetProperty(ParameterArgs args)
        {
            // "TransferredRequest" as a query returns "True" or "False"; as a set, it takes
            // GetBoolValue's reading of the value.
            if (args.IsNamed("TransferredRequest")) {
                if (args.IsQuery()) return transferredRequest ? "True" : "False";
                transferredRequest = args.GetBoolValue();
                return EmptyResult;
            }
            if (args.IsNamed("Charset")) {
                if (args.IsQuery()) return charset;
                charset = args.GetValue();
                return EmptyResult;
            }
            return base.GetProperty(args);
        }

        public bool IsTransferredRequest() { return transferredRequest; }
        public string GetResponseStatusLine() { return statusLine; }
        public string GetResponseContentType() { return responseContentType; }
        public void SetUrl(string value) { url = value ?? ""; }
        public void SetVerb(string verb) { method = verb ?? ""; }
        public void SetRequestBody(byte[] body) { postData = body ?? new byte[0]; }
        public ItemList GetResponseHeaderList() { return parsedHeaders; }
        public void SetStartOffset(long offset) { startOffset = offset; }
        public void SetBufferSize(int size) { bufferSize = size > 0 ? size : 65536; }
        public void SetResponseStream(StreamAdapter target) { sink = target; encryptedSink = null; }
        public void SetResponseStream(EncryptedWriter target) { encryptedSink = target; sink = null; }
        public new int LengthOf(string value) { return base.LengthOf(value); }
        /// <summary>
        /// The verb given here applies only when method is empty, and Send leaves it in method. So
        /// after SendGet, a later SendPut still sends GET unless Reset or SetVerb changes method
        /// first.
        /// </summary>
        public void SendPut(string target) { SetUrl(target); Send("PUT"); }
        public void SendDelete(string target) { SetUrl(target); Send("DELETE"); }
        public void SendPost(string target) { SetUrl(target); Send("POST"); }
        public void SendGet(string target) { SetUrl(target); Send("GET"); }

        // Case-insensitive ordinal compare: 0 when equal.
        public int CompareIgnoreCase(string a, string b) { return string.Compare(a ?? "", b ?? "", StringComparison.OrdinalIgnoreCase); }
        public int CompareNoCase(string a, string b) { return CompareIgnoreCase(a, b); }

        // Debug trace line, reported through the status hooks.
        public void LogTrace(string text, int code, string description)
        {
            // The text argument is ignored; only the code and description reach the error hooks.
            OnError(code, description);
            RaiseError(code, description);
        }

        // 4 starts an operation (clears the last response); 1 sends as GET, 2 sends as POST unless a verb is set.
        public void PerformAction(int action)
        {
            // Starts a fresh operation by clearing the body, the sinks, the interrupted flag and
            // the last response, while leaving the URL and verb set.
            if (action == 4) {
                postData = new byte[0];
                sink = null;
                encryptedSink = null;
                interrupted = false;
                ClearResponse();
                return;
            }
            // Any action other than 2 or 4 falls back to GET.
            Send(action == 2 ? "POST" : "GET");
        }

        void ClearResponse()
        {
            // Leaves transferredData, sentHeaders and sentBody from the previous send untouched.
            statusLine = "";
            responseHeaders = "";
            parsedHeaders.Clear();
            responseBody = new byte[0];
            responseContentType = "";
        }

        public virtual void RaiseCharacters(byte[] data) { }
        public virtual void RaiseComment(string text) { }
        public virtual void RaiseEndElement(string namespaceUri, string element, string qualifiedName, bool isEmpty) { }
        public virtual void RaiseEndElement(string element) { }
        public virtual void RaiseEndPrefixMapping(string prefix) { }
        public virtual void RaiseEvalEntity(string entity, string[] value) { }
        public virtual void RaiseIgnorableWhitespace(string text) { }
        public virtual void RaiseMeta(string text) { }
        public virtual void RaisePI(string text) { }
        public virtual void RaiseSpecialSection(string sectionId, string text) { }
        public virtual void RaiseStartElement(string namespaceUri, string element, string qualifiedName, bool isEmpty) { }
        public virtual void RaiseStartElement(string element) { }
        public virtual void RaiseStartPrefixMapping(string prefix, string uri) { }
        public virtual void RaiseSslServerAuthentication(byte[] certEncoded, string certSubject, string certIssuer, string status, bool[] accept) { }
        public virtual void RaiseSslStatus(string message) { }

        /// <summary>
        /// Overrides append "Name: value\r\n" lines; this base writes none, so a plain request
        /// carries no custom headers.
        /// </summary>
        protected internal virtual void WriteHeaders(HeaderWriter writer) { }

        void Send(string defaultVerb)
        {
            // Keeps a verb that is already set; the chosen verb stays in method after the send.
            if (method.Length == 0) method = defaultVerb;
            ClearResponse();
            // Runs in a try/finally so that idle and connected are reset even when the send
            // throws.
            idle = false;
            try {
                SendRequest();
            }
            finally {
                idle = true;
                connected = false;
            }
        }

        void SendRequest()
        {
            HttpWebRequest request;
            try {
                // A malformed URL, or a scheme that does not yield an HttpWebRequest, fails the
                // cast or the create call and is reported as code 151.
                request = (HttpWebRequest)WebRequest.Create(url);
            }
            catch (Exception e) {
                throw new StorageException(e, 151, "Invalid URL: " + url);
            }
            request.Method = method;
            // Turns off the system default proxy, so the firewall setting below is the only proxy
            // ever used.
            request.Proxy = null;
            // A tunnel firewall (type 1) is an HTTP proxy.
            if (firewall != null && firewall.GetFirewallType() == 1 && firewall.GetHost().Length > 0) {
                // A port of 0 or less means port 80.
                WebProxy webProxy = new WebProxy(firewall.GetHost(), firewall.GetPort() > 0 ? firewall.GetPort() : 80);
                if (firewall.GetUser().Length > 0) webProxy.Credentials = new NetworkCredential(firewall.GetUser(), firewall.GetPassword());
                request.Proxy = webProxy;
            }
            // Each request opens its own connection.
            request.KeepAlive = false;
            request.AllowAutoRedirect = followRedirects != 0;
            // Seconds become milliseconds (60 gives 60000), and the same limit applies to stream
            // reads and writes.
            request.Timeout = GetTimeout() > 0 ? GetTimeout() * 1000 : System.Threading.Timeout.Infinite;
            request.ReadWriteTimeout = request.Timeout;

            HeaderWriter writer = new HeaderWriter();
            // Called once per send, after the URL and verb are final, so overrides see the exact
            // request they are building headers for.
            WriteHeaders(writer);
            string headerText = writer.ToString();
            // GET and HEAD never carry a body, even when postData is set.
            byte[] body = method == "GET" || method == "HEAD" ? new byte[0] : postData;
            sentHeaders = transferredRequest ? Encoding.UTF8.GetBytes(method + " " + url + " HTTP/1.1\r\n" + headerText) : new byte[0];
            sentBody.Set(transferredRequest ? body : null);

            long contentLength = -1;
            // Blank lines are dropped, and lines with no colon or a leading colon are skipped.
            // Content-Length is only noted, since HttpWebRequest sets that header through
            // ContentLength. A non-numeric value is read as 0.
            foreach (string line in headerText.Split(new[] { "\r\n" }, StringSplitOptions.RemoveEmptyEntries)) {
                int colon = line.IndexOf(':');
                if (colon <= 0) continue;
                string name = line.Substring(0, colon).Trim();
                string value = line.Substring(colon + 1).Trim();
                if (string.Equals(name, "Content-Length", StringComparison.OrdinalIgnoreCase)) long.TryParse(value, out contentLength);
                else ApplyHeader(request, name, value);
            }
            // True whenever a Content-Length line was present, even one whose value read as 0.
            bool explicitLength = contentLength >= 0;

            // Raised before any network call; the connection itself opens in GetRequestStream or
            // GetResponse.
            OnConnected(0, "OK");
            RaiseConnected(0, "OK");
            connected = true;
            HttpWebResponse response = null;
            try {
                // The Content-Length the request was signed with is the one sent.
                if (explicitLength || body.Length > 0 || method == "PUT" || method == "POST" || method == "MERGE") {
                    // The length sent is always the real body length, so a PUT with an empty body
                    // goes out with "Content-Length: 0".
                    request.ContentLength = body.Length;
                    if (body.Length > 0) {
                        // Upload events use direction 0; the body goes out in a single write, so
                        // OnTransfer fires once at 100 percent.
                        OnStartTransfer(0);
                        using (Stream output = request.GetRequestStream()) output.Write(body, 0, body.Length);
                        OnTransfer(0, body.Length, 100, new byte[0]);
                        OnEndTransfer(0);
                    }
                }
                try {
                    // A WebException that carries a response, such as a 404, is read like any
                    // other response so its status, headers and body are kept; one without a
                    // response, such as a name-resolution failure or a timeout, becomes code 151.
                    response = (HttpWebResponse)request.GetResponse();
                }
                catch (WebException e) {
                    response = e.Response as HttpWebResponse;
                    if (response == null) throw new StorageException(e, 151, e.Message);
                }
                ReadResponse(response);
            }
            catch (StorageException) {
                // Lets StorageException through unchanged, so codes like 301 from ReadResponse are
                // not replaced by 151.
                throw;
            }
            catch (Exception e) {
                throw new StorageException(e, 151, e.Message);
            }
            finally {
                // Closes the response and raises the disconnect hooks whether or not reading
                // succeeded.
                if (response != null) response.Close();
                OnDisconnected(0, "OK");
                RaiseDisconnected(0, "OK");
            }
            // Checked only after the disconnect hooks have run. For a status of 400 or more, only
            // OnError fires, not RaiseError. The description drops the first 9 characters:
            // "HTTP/1.1 404 Not Found" gives "Not Found".
            int status = StatusCode();
            if (status >= 400) {
                string description = statusLine.Length > 9 ? statusLine.Substring(9) : statusLine;
                OnError(status, description);
                throw new StorageException(status, description);
            }
        }

        int StatusCode()
        {
            // Takes the second space-separated field, so "HTTP/1.1 503 Service Unavailable" gives
            // 503, and an empty status line gives 0.
            string[] parts = statusLine.Split(' ');
            int code;
            return parts.Length > 1 && int.TryParse(parts[1], out code) ? code : 0;
        }

        static void ApplyHeader(HttpWebRequest request, string name, string value)
        {
            // Restricted headers must be set through request properties, because Headers.Add
            // rejects them; Connection is dropped, since KeepAlive already governs it.
            switch (name.ToLowerInvariant()) {
                case "content-type": request.ContentType = value; break;
                case "host": request.Host = value; break;
                case "accept": request.Accept = value; break;
                case "user-agent": request.UserAgent = value; break;
                case "referer": request.Referer = value; break;
                case "expect": request.Expect = value; break;
                case "connection": break;
                case "date": request.Date = DateTime.Parse(value, System.Globalization.CultureInfo.InvariantCulture); break;
                case "if-modified-since": request.IfModifiedSince = DateTime.Parse(value, System.Globalization.CultureInfo.InvariantCulture); break;
                case "range":
                    // "bytes=100-199" becomes AddRange(100, 199), and "bytes=100-" becomes the
                    // open-ended AddRange(100).
                    string[] range = value.Replace("bytes=", "").Split('-');
                    if (range.Length == 2 && range[1].Length > 0) request.AddRange(long.Parse(range[0]), long.Parse(range[1]));
                    else request.AddRange(long.Parse(range[0]));
                    break;
                default: request.Headers.Add(name, value); break;
            }
        }

        void ReadResponse(HttpWebResponse response)
        {
            int status = (int)response.StatusCode;
            // ToString(2) gives "1.1", so the status line reads like "HTTP/1.1 200 OK".
            string version = "HTTP/" + response.ProtocolVersion.ToString(2);
            statusLine = version + " " + status + " " + response.StatusDescription;
            OnStatus(version, status, response.StatusDescription);
            RaiseStatus(version, status, response.StatusDescription);
            StringBuilder raw = new StringBuilder();
            // The header collection returns repeated headers as one comma-joined value for each
            // key.
            foreach (string key in response.Headers.AllKeys) {
                string value = response.Headers[key];
                raw.Append(key).Append(": ").Append(value).Append("\r\n");
                parsedHeaders.Add(new NameValuePair(key, value));
                OnHeader(key, value);
                RaiseHeader(key, value);
            }
            responseHeaders = raw.ToString();
            responseContentType = response.ContentType ?? "";
            // Only responses below 300 go to a sink; error and redirect bodies always go to
            // memory, so responseBody holds them for the caller to parse.
            bool toSink = status < 300 && (sink != null || encryptedSink != null);
            MemoryStream memory = new MemoryStream();
            long total = 0;
            long length = response.ContentLength;
            OnStartTransfer(1);
            using (Stream input = response.GetResponseStream()) {
                byte[] buffer = new byte[bufferSize];
                int read;
                while ((read = input.Read(buffer, 0, buffer.Length)) > 0) {
                    // Checked after each read; anything already written to a sink stays there, and
                    // the exception passes out through SendRequest unchanged.
                    if (interrupted) throw new StorageException(301, "Interrupted.");
                    // Each chunk is copied, so OnTransfer gets an array that the next read will
                    // not overwrite.
                    byte[] chunk = new byte[read];
                    Array.Copy(buffer, chunk, read);
                    if (toSink && sink != null) sink.Write(chunk, 0, read);
                    else if (toSink) encryptedSink.Write(chunk, 0, read);
                    else memory.Write(chunk, 0, read);
                    total += read;
                    // Percent done is total * 100 / length, so 32768 of 65536 bytes gives 50; an
                    // unknown length (-1) always reports 0.
                    OnTransfer(1, total, length > 0 ? (int)(total * 100 / length) : 0, chunk);
                }
            }
            // The encrypted sink is flushed once, after the last chunk.
            if (toSink && encryptedSink != null) encryptedSink.Flush();
            OnEndTransfer(1);
            // Empty when the body was streamed to a sink.
            responseBody = memory.ToArray();
            // The body is written to localFile only for responses below 300 that were not
            // streamed, replacing any existing file.
            if (status < 300 && localFile.Length > 0 && !toSink) File.WriteAllBytes(localFile, responseBody);
            // A 100000-byte body with the default limit keeps its first 65536 bytes; a limit of 0
            // or less keeps the whole body.
            transferredData = responseBody.Length > transferredDataLimit && transferredDataLimit > 0
                ? Base64Helper.SubArray(responseBody, 0, (int)transferredDataLimit) : responseBody;
        }
    }
}
