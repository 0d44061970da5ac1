/*
 * Parses a response body either as XML into an XmlDocumentReader or as JSON into a FallbackCache,
 * and the isXml flag decides which of the two every later getter reads from. LoadAttachment picks
 * the parser from the string ej() returns, and WriteBytes is used when neither "xml" nor "json"
 * matches. If pendingKey is set and that path exists in the freshly parsed body, the parse throws
 * a StorageException carrying the text found there. The event and Write methods forward to the
 * parent only when the parent implements IBlobCommands; otherwise they do nothing.
 */
using System;
using System.Windows.Forms;
namespace App.Caching.Responses {
  internal class ContentSession : BaseTransport, ITableCommands, IEntityEvents {
    protected internal XmlDocumentReader cache;
    private IBlobCommands owner;
    protected internal bool isXml = true;
    private FallbackCache fallbackCache;
    private string pendingKey;
    public ContentSession(object parent, Object target) : base(parent, target) {
      // owner stays null when the parent does not implement IBlobCommands, and every forwarding
      // method below checks for that.
      if (parent is IBlobCommands) {
        this.owner = (IBlobCommands) parent;
      }
      // Both parsers are built before Initialize runs, because Initialize calls Clear and LT on
      // them.
      this.cache = new XmlDocumentReader(this, ky);
      this.fallbackCache = new FallbackCache(this, ky);
      // A StorageException thrown during Initialize is swallowed, so construction still finishes,
      // with whatever state was set before the throw.
      try {
        this.Initialize();
      } catch (StorageException) {
      }
    }
    public override void Dispose(bool disposing) {
      // The null checks let Dispose run even if the constructor failed before these fields were
      // assigned.
      if (this.cache != null) this.cache.Dispose();
      if (fallbackCache != null) fallbackCache.Dispose();
      base.Dispose(disposing);
    }
    /// <summary>
    /// Names that are not handled here go to the base class. A handled name whose IsQuery() check is true
    /// returns its value right away. Otherwise the value from e is applied and
    /// ConfigurationProvider.kj is returned.
    /// </summary>
    protected internal override string ResolveContent(ParameterArgs e) {
      if (e.IsNamed("From")) {
        // A get returns EmptyResult followed by the value, so the result is always a string even
        // when the value is not.
        if (e.IsQuery()) return ConfigurationProvider.EmptyResult + this.eP();
        this.XO(e.GetValue());
      }
      else if (e.IsNamed("CacheContent")) {
        if (e.IsQuery()) return ConfigurationProvider.EmptyResult + this.cache.eR();
        this.cache.GetChildCount(e.GetBoolValue());
      }
      else if (e.IsNamed("ParseJSON")) {
        if (!e.IsQuery()) {
          this.ParseJson();
        }
      }
      else if (e.IsNamed("AttachedFile")) {
        if (e.IsQuery()) return ((ILocalFileSettings)this).Lf();
        base.eD(e.GetStringValue());
      }
      else {
        return base.ResolveContent(e);
      }
      return ConfigurationProvider.EmptyResult;
    }
    public virtual void Initialize() {
      // Resets the session state. Parsed content in both parsers is cleared and pendingKey is
      // emptied, so no earlier path check carries over.
      this.XN(-1);
      pendingKey = "";
      this.XR(ConfigurationProvider.EmptyBytes);
      this.eI(4);
      this.SetRequestMethod("text/xml");
      this.cache.Clear();
      fallbackCache.LT();
    }
    public override void SetXmlContent(String fileName) {
      this.LoadAttachment(fileName, 1);
    }
    public override void SetJsonContent(string filename) {
        this.LoadAttachment(filename, 2);
    }
    public override void SetFileContent(String fileName) {
      this.LoadAttachment(fileName, 5);
    }
    /// <summary>
    /// The integer is forwarded to eI unchanged. It differs for XML (1), JSON (2) and file (5)
    /// loads, and Initialize uses 4.
    /// </summary>
    private void LoadAttachment(String fileName, int attachmentType) {
      this.eA(fileName);
      this.eI(attachmentType);
      // The "xml" test runs first, so a value containing both "xml" and "json" is parsed as XML.
      // IndexOf is case-sensitive here, so "XML" matches neither branch and the body goes raw to
      // WriteBytes.
      if (this.ej().IndexOf("xml") >= 0) {
        this.WriteXmlResponse();
      }
      else if (this.ej().IndexOf("json") >= 0) {
        this.ParseJson();
      }
      else {
        this.WriteBytes(this.GetResponseBody());
      }
    }
    /// <summary>
    /// Sets isXml before parsing, so the getters switch to the XML reader even if the parse or the
    /// key check throws.
    /// </summary>
    protected internal void WriteXmlResponse() {
      isXml = true;
      // Clearing first keeps nodes from an earlier response out of the new document.
      this.cache.Clear();
      this.cache.Parse(Base64Helper.BytesToString(this.GetResponseBody()));
      // An empty pendingKey skips the check. A null pendingKey would throw at .Length, so
      // SetPendingKey must not be given null.
      if (pendingKey.Length > 0 && this.cache.HasPath(pendingKey)) {
        this.cache.SelectPath(pendingKey);
        // Throws only after SelectPath, so GetText returns the text at pendingKey. The throw
        // escapes LoadAttachment to the caller.
        throw new StorageException(0, this.cache.GetText());
      }
    }
    /// <summary>
    /// Mirrors WriteXmlResponse for JSON: it clears with LT, parses the decoded body, and throws
    /// with the text at pendingKey if that path exists.
    /// </summary>
    private void ParseJson() {
      isXml = false;
      fallbackCache.LT();
      fallbackCache.eO(Base64Helper.BytesToString(this.GetResponseBody()));
      if (pendingKey.Length > 0 && fallbackCache.eL(pendingKey)) {
        fallbackCache.ee(pendingKey);
        throw new StorageException(0, fallbackCache.eL());
      }
    }
    public String GetStoredValue(String s) {
      // In JSON mode this returns EmptyResult without consulting the fallback cache. GetHeaders,
      // GetCacheUrl, GetCacheTag and GetRawEntries behave the same way.
      return (isXml ? this.cache.ej(s) : ConfigurationProvider.EmptyResult);
    }
    public bool IsCached() {
      return this.cache.eO();
    }
    /// <summary>
    /// Touches only the XML reader, whatever the current mode.
    /// </summary>
    public void SetCacheEnabled(bool b) {
      this.cache.eM(b);
    }
    public bool IsReady() {
      return (isXml ? this.cache.es() : fallbackCache.Lf());
    }
    /// <summary>
    /// Sets the flag on both parsers, so it still holds after a switch between XML and JSON.
    /// </summary>
    public void SetExpiryFlag(bool b) {
      this.cache.eK(b);
      fallbackCache.eR(b);
    }
    public ItemList GetHeaders() {
      return (isXml ? this.cache.ee() : new ItemList());
    }
    /// <summary>
    /// JSON entries are wrapped in XmlElementEntry objects, so callers get the same item type in both
    /// modes. Fields that have no JSON counterpart are left empty or zero.
    /// </summary>
    public ItemList GetEntryList() {
      if (isXml) {
        return this.cache.GetChildren();
      }
      else {
        ItemList locs = fallbackCache.Lc();
        ItemList locales = new ItemList();
        for(int i = 0;i < locs.Size(); i++) {
          // The cast throws InvalidCastException if the fallback list holds any item that is not a
          // StoredEntry.
          StoredEntry loch = (StoredEntry) locs.ItemAt(i);
          XmlElementEntry ca = new XmlElementEntry(null, "", loch.LH(), "", "", new ItemList(), new ItemList(), 0, 0);
          ca.eG(loch.LA());
          locales.Add(ca);
        }
        return locales;
      }
    }
    public String GetCachedPayload() {
      return (isXml ? this.cache.ew() : fallbackCache.LA());
    }
    public String GetCacheUrl() {
      return (this.isXml ? this.cache.ej() : ConfigurationProvider.EmptyResult);
    }
    public String GetContentType() {
      return (this.isXml ? this.cache.Parse() : this.fallbackCache.Lz());
    }
    public String GetStoredKey() {
      return (this.isXml ? this.cache.eK() : this.fallbackCache.eR());
    }
    /// <summary>
    /// Selects path s in whichever parser is active. These are the same calls the parse methods
    /// make before reading the text at pendingKey.
    /// </summary>
    public void StoreValue(String s) {
      if (this.isXml) {
        this.cache.SelectPath(s);
      }
      else {
        this.fallbackCache.ee(s);
      }
    }
    public String GetCacheTag() {
      return (this.isXml ? this.cache.GetChild() : ConfigurationProvider.EmptyResult);
    }
    public String GetContentHash() {
      return (this.isXml ? this.cache.GetAttributeValue() : this.fallbackCache.ey());
    }
    public String GetErrorMessage() {
      return (this.isXml ? this.cache.GetText() : this.fallbackCache.eL());
    }
    public ItemList GetRawEntries() {
      return (this.isXml ? this.cache.ey() : new ItemList());
    }
    public String GetPendingKey() {
      return this.pendingKey;
    }
    /// <summary>
    /// The key takes effect at the next WriteXmlResponse or ParseJson call, not on a body that was
    /// already parsed.
    /// </summary>
    public void SetPendingKey(String s) {
      this.pendingKey = s;
    }
    public override  void RaiseConnected(int code, String description) {
        if (owner != null) {
            owner.R(code, description);
        }
    }
    /// <summary>
    /// The value argument is not forwarded.
    /// </summary>
    public override  void RaiseConnectionStatus(String type, int errCode, String errMsg, String value) {
        if (owner != null) {
            owner.R(type, errCode, errMsg);
        }
    }
    public override  void RaiseRedirect(String urlPath, bool[] permissions) {
      if (this.owner != null) this.owner.e(urlPath, permissions);
    }
    public override void RaiseDisconnected(int id, String bytesSoFar) {
        if (owner != null) {
            owner.y(id, bytesSoFar);
        }
    }
    public override void RaiseHeader(String id, String file) {
        if (owner != null) {
            // While kv is not null, header events are dropped, even though an owner exists.
            if (this.kv == null) {
                owner.L(id, file);
            }
        }
    }
    /// <summary>
    /// Same kv gate as RaiseHeader.
    /// </summary>
    public override void ForwardRecord(String id, String status, String uploadedFile, String fileSize,
    String transferredBytes, bool doneTransfer) {
        if (owner != null) {
            if (this.kv == null) {
                owner.R(id, status, uploadedFile, fileSize, transferredBytes, doneTransfer);
            }
        }
    }
    public override void RaiseError(int queueItem, String status) {
        if (owner != null) {
            owner.X(queueItem, status);
        }
    }
    public override void RaiseStatus(String id, int bytesTransferred, String status) {
        if (owner != null) {
            owner.y(id, bytesTransferred, status);
        }
    }
    public virtual  void WriteBytes(byte[] chunk) {
        if (owner != null) {
            owner.g(chunk);
        }
    }
    public virtual  void WriteText(string file) {
        if (owner != null) {
            owner.x(file);
        }
    }
    public virtual  void WriteResource(string localFile, string remoteFile, string contentType, bool creating) {
        if (owner != null) {
            owner.R(localFile, remoteFile, contentType, creating);
        }
    }
    public virtual  void WriteLine(string contentType) {
        if (owner != null) {
            // Uses the same four-argument overload as WriteResource, with contentType in the
            // second slot and empty strings and false elsewhere.
            owner.R("", contentType, "", false);
        }
    }
    public virtual  void WriteMessage(string dir) {
        if (owner != null) {
            owner.K(dir);
        }
    }
    public virtual  void WriteList(string remoteFile, string[] permissions) {
        if (owner != null) {
            owner.s(remoteFile, permissions);
        }
    }
    public virtual  void WriteWarning(string remoteFile) {
        if (owner != null) {
            owner.o(remoteFile);
        }
    }
    public virtual  void WriteNote(string destDir) {
        if (owner != null) {
            owner.D(destDir);
        }
    }
    public virtual  void WriteDebug(string remoteFile) {
        if (owner != null) {
            owner.r(remoteFile);
        }
    }
    public virtual  void WriteKeyValue(string direction, string file) {
        if (owner != null) {
            owner.O(direction, file);
        }
    }
    public virtual  void WriteRecord(string remoteFile, string value, string localFile, bool overwrite) {
        if (owner != null) {
            owner.y(remoteFile, value, localFile, overwrite);
        }
    }
    public virtual  void WriteStatus(string CurrDir) {
        if (owner != null) {
            // Same padding pattern as WriteLine: CurrDir fills the second slot of the
            // four-argument y overload.
            owner.y("", CurrDir, "", false);
        }
    }
    public virtual  void WriteDetail(string path, string value) {
        if (owner != null) {
            owner.D(path, value);
        }
    }

  }
}
