/*
 * Wraps one storage client object in a designer-friendly Component that exposes Azure Blob storage
 * operations as properties, methods and events. Each public property and method forwards to the
 * ContainerBlobClient built in the constructor and rethrows its StorageException as an InAzure
 * exception type; each method first registers the runtime key once per instance if the constructor
 * did not. The client receives this component and the shared sync object, and the public Fire*
 * methods, which satisfy IAzureBlobEvents, pack values into the event-argument classes defined at
 * the end of the namespace and raise the matching event, optionally marshalled through a UI
 * Control. Exceptions thrown by event handlers are reported through OnError and stored on the
 * client instead of escaping.
 */
namespace nsoftware.InAzure {
  using System;
  using System.Net.Sockets;
  using System.Threading;
  using System.ComponentModel;
  using System.Windows.Forms;
  using System.Drawing.Design;
  using System.Security.Permissions;
  using System.Runtime.CompilerServices;
  using App.Caching.Responses;

  [DefaultEvent("OnTransfer")]
  [LicenseProvider(typeof(nsoftware.InAzure.BlobExtraValues))]
  public class Blob : System.ComponentModel.Component, IAzureBlobEvents {
    /// <summary>
    /// The client that does all the work. Every property and method below forwards to it, often
    /// through a cast to one of its base types, and Dispose releases it.
    /// </summary>
    private ContainerBlobClient obj;

    /// <summary>
    /// Delegate types for the fifteen public events. Each takes the component as sender and one of
    /// the Blob*EventArgs classes defined below.
    /// </summary>
    public delegate void OnBlobListHandler(object sender, BlobBlobListEventArgs e);
    public delegate void OnBlockListHandler(object sender, BlobBlockListEventArgs e);
    public delegate void OnConnectedHandler(object sender, BlobConnectedEventArgs e);
    public delegate void OnContainerListHandler(object sender, BlobContainerListEventArgs e);
    public delegate void OnDisconnectedHandler(object sender, BlobDisconnectedEventArgs e);
    public delegate void OnEndTransferHandler(object sender, BlobEndTransferEventArgs e);
    public delegate void OnErrorHandler(object sender, BlobErrorEventArgs e);
    public delegate void OnHeaderHandler(object sender, BlobHeaderEventArgs e);
    public delegate void OnMetadataHandler(object sender, BlobMetadataEventArgs e);
    public delegate void OnPrefixListHandler(object sender, BlobPrefixListEventArgs e);
    public delegate void OnSSLServerAuthenticationHandler(object sender, BlobSSLServerAuthenticationEventArgs e);
    public delegate void OnSSLStatusHandler(object sender, BlobSSLStatusEventArgs e);
    public delegate void OnStartTransferHandler(object sender, BlobStartTransferEventArgs e);
    public delegate void OnStatusHandler(object sender, BlobStatusEventArgs e);
    public delegate void OnTransferHandler(object sender, BlobTransferEventArgs e);

    #region Event Handler Fields

    /// <summary>
    /// Lock object created in the constructor and handed to the client, so the component and the
    /// client share it. The Fire* methods also hold it while waiting for a marshalled handler to
    /// finish.
    /// </summary>
    private object syncObj;
    private Control invoker;        // used for invoking events from a specific (GUI) thread

    /// <summary>
    /// License returned by LicenseManager.Validate in the constructor's last branch; it stays null
    /// in every other branch. MyDispose disposes it and clears it.
    /// </summary>
    private License lob;
    /// <summary>
    /// Runtime key taken from the constructor or the RuntimeLicense setter, or looked up lazily by
    /// the RuntimeLicense getter. Methods pass it to LicenseStore.SetRuntimeKey when rtk_pass is
    /// false, even if it is null.
    /// </summary>
    private String rtk;

    /// <summary>
    /// Backing delegates for the events, one per event. The Fire* methods test each one for null
    /// and return before building any event arguments when nobody subscribed.
    /// </summary>
    private OnBlobListHandler asm;
    private OnBlockListHandler asn;
    private OnConnectedHandler aso;
    private OnContainerListHandler asp;
    private OnDisconnectedHandler asq;
    private OnEndTransferHandler asr;
    private OnErrorHandler ass;
    private OnHeaderHandler ast;
    private OnMetadataHandler asu;
    private OnPrefixListHandler asv;
    private OnSSLServerAuthenticationHandler asw;
    private OnSSLStatusHandler asx;
    private OnStartTransferHandler asy;
    private OnStatusHandler asz;
    private OnTransferHandler ata;
    #endregion

    #region Event Handler Delegates

    /// <summary>
    /// Each event uses explicit accessors marked MethodImplOptions.Synchronized, which locks on
    /// this instance, so concurrent subscribe and unsubscribe calls cannot lose a handler while the
    /// multicast delegate is rebuilt.
    /// </summary>
    [Description("Fired for every blob when ListBlobs is called.")]
    public event OnBlobListHandler OnBlobList {
      // The += on a delegate field builds a new combined delegate and assigns it back; the
      // synchronized accessor keeps that read-modify-write atomic against other accessors of this
      // instance.
      [MethodImpl(MethodImplOptions.Synchronized)]
      add { asm += value; }
      [MethodImpl(MethodImplOptions.Synchronized)]
      remove { asm -= value; }
    }

    [Description("Fired for every block when ListBlocks is called.")]
    public event OnBlockListHandler OnBlockList {
      [MethodImpl(MethodImplOptions.Synchronized)]
      add { asn += value; }
      [MethodImpl(MethodImplOptions.Synchronized)]
      remove { asn -= value; }
    }

    [Description("Fired immediately after a connection completes (or fails).")]
    public event OnConnectedHandler OnConnected {
      [MethodImpl(MethodImplOptions.Synchronized)]
      add { aso += value; }
      [MethodImpl(MethodImplOptions.Synchronized)]
      remove { aso -= value; }
    }

    [Description("Fired for every container when ListContainers is called.")]
    public event OnContainerListHandler OnContainerList {
      [MethodImpl(MethodImplOptions.Synchronized)]
      add { asp += value; }
      [MethodImpl(MethodImplOptions.Synchronized)]
      remove { asp -= value; }
    }

    [Description("Fired when a connection is closed.")]
    public event OnDisconnectedHandler OnDisconnected {
      [MethodImpl(MethodImplOptions.Synchronized)]
      add { asq += value; }
      [MethodImpl(MethodImplOptions.Synchronized)]
      remove { asq -= value; }
    }

    [Description("Fired when a document finishes transferring.")]
    public event OnEndTransferHandler OnEndTransfer {
      [MethodImpl(MethodImplOptions.Synchronized)]
      add { asr += value; }
      [MethodImpl(MethodImplOptions.Synchronized)]
      remove { asr -= value; }
    }

    /// <summary>
    /// Besides errors the client reports through FireError, this event also receives exceptions
    /// thrown by any other event handler, wrapped with code -1.
    /// </summary>
    [Description("Information about errors during data delivery.")]
    public event OnErrorHandler OnError {
      [MethodImpl(MethodImplOptions.Synchronized)]
      add { ass += value; }
      [MethodImpl(MethodImplOptions.Synchronized)]
      remove { ass -= value; }
    }

    [Description("Fired every time a header line comes in.")]
    public event OnHeaderHandler OnHeader {
      [MethodImpl(MethodImplOptions.Synchronized)]
      add { ast += value; }
      [MethodImpl(MethodImplOptions.Synchronized)]
      remove { ast -= value; }
    }

    [Description("Fired when valid blob or container metadata is returned.")]
    public event OnMetadataHandler OnMetadata {
      [MethodImpl(MethodImplOptions.Synchronized)]
      add { asu += value; }
      [MethodImpl(MethodImplOptions.Synchronized)]
      remove { asu -= value; }
    }

    [Description("Fired for each blob prefix returned when BlobDelimiter is set and ListBlobs is called.")]
    public event OnPrefixListHandler OnPrefixList {
      [MethodImpl(MethodImplOptions.Synchronized)]
      add { asv += value; }
      [MethodImpl(MethodImplOptions.Synchronized)]
      remove { asv -= value; }
    }

    /// <summary>
    /// Handlers can change the Accept flag on the arguments; FireSSLServerAuthentication copies it
    /// back into the caller's array after the handler returns.
    /// </summary>
    [Description("Fired after the server presents its certificate to the client.")]
    public event OnSSLServerAuthenticationHandler OnSSLServerAuthentication {
      [MethodImpl(MethodImplOptions.Synchronized)]
      add { asw += value; }
      [MethodImpl(MethodImplOptions.Synchronized)]
      remove { asw -= value; }
    }

    [Description("Shows the progress of the secure connection.")]
    public event OnSSLStatusHandler OnSSLStatus {
      [MethodImpl(MethodImplOptions.Synchronized)]
      add { asx += value; }
      [MethodImpl(MethodImplOptions.Synchronized)]
      remove { asx -= value; }
    }

    [Description("Fired when a document starts transferring (after the headers).")]
    public event OnStartTransferHandler OnStartTransfer {
      [MethodImpl(MethodImplOptions.Synchronized)]
      add { asy += value; }
      [MethodImpl(MethodImplOptions.Synchronized)]
      remove { asy -= value; }
    }

    [Description("Fired when the HTTP status line is received from the server.")]
    public event OnStatusHandler OnStatus {
      [MethodImpl(MethodImplOptions.Synchronized)]
      add { asz += value; }
      [MethodImpl(MethodImplOptions.Synchronized)]
      remove { asz -= value; }
    }

    [Description("Fired while a document transfers (delivers document).")]
    public event OnTransferHandler OnTransfer {
      [MethodImpl(MethodImplOptions.Synchronized)]
      add { ata += value; }
      [MethodImpl(MethodImplOptions.Synchronized)]
      remove { ata -= value; }
    }
    #endregion
    /// <summary>
    /// Shared across all instances and passed to both LicenseManager.LockContext and UnlockContext;
    /// those calls must receive the same object for the unlock to succeed.
    /// </summary>
    static readonly object licenseManagerLock = new object();

#pragma warning disable
    /// <summary>
    /// The convenience constructors all chain into the two-argument constructor, passing null for
    /// whatever is not supplied, so a null container skips designer registration and a null key
    /// falls through to the other license branches.
    /// </summary>
    public Blob() : this(null, null) {}
    public Blob(String rtk) : this(null, rtk) {}
    public Blob(IContainer container) : this(container, null) {}

    /// <summary>
    /// Set when the constructor already has a runtime key in place. When false, the first public
    /// method call registers rtk with LicenseStore and sets it, so the registration happens at most
    /// once per instance.
    /// </summary>
    private bool rtk_pass = false;

    /// <summary>
    /// Returns null; GetHttpContext calls it and the constructor tests that result to pick a
    /// license branch.
    /// </summary>
    private static object GetHttpContextBase()
    {
      return null;
    }
    
    /// <summary>
    /// Calls GetHttpContextBase and turns any exception it throws into a null result, so the
    /// constructor's branch test itself never throws.
    /// </summary>
    private static object GetHttpContext()
    {
      try
      {
        return GetHttpContextBase();
      }
      catch
      {
        return null;
      }
    }
    
    /// <summary>
    /// Registers with the designer container, builds the client with the shared lock and sets its
    /// starting values, then settles licensing. The license branches are tried in order: a runtime
    /// key already known to ConfigurationProvider, then an explicit rtk argument, then a
    /// runtime-mode check under a temporary RuntimeLicenseContext, and finally a plain
    /// LicenseManager.Validate whose License is kept in lob.
    /// </summary>
    public Blob(IContainer container, String rtk) {
      
      // Adding to an IContainer makes the container own this component, so disposing the container
      // also disposes it.
      if (container != null) {
        container.Add(this);
      }
      // Any StorageException raised while setting the initial client values is swallowed, so
      // construction continues to the license checks with whatever values were applied before the
      // failure.
      try {
        syncObj = new object();
        // The client gets both this component and syncObj, which is why syncObj has to be created
        // on the line before.
        obj = new ContainerBlobClient(this, syncObj);
        // Starting values: empty strings for the text settings, no overwrite, and a timeout of 60,
        // which matches the DefaultValue on the Timeout property.
        obj.SetAccessKey("");
        obj.SetPublicAccessLevel(2);
        ((SharedKeyRequest)obj).SetAccountName("");
        obj.SetSnapshot("");
        obj.SetContainerName("");
        obj.SetFollowRedirects(0);
        obj.SetIfMatch("");
        obj.SetLeaseId("");
        obj.SetLocalFilePath("");
        obj.SetOverwriteEnabled(false);
        obj.SetRange("");
        obj.SetTimeout(60);
      } catch (StorageException ex) {
      }

      // When a runtime key is already present no validation runs here and rtk_pass is set so later
      // method calls skip SetRuntimeKey.
      if (ConfigurationProvider.HasRuntimeKey()) {
        rtk_pass = true;
      }
      else if (rtk != null) {
        this.rtk = rtk;
        LicenseStore.SetRuntimeKey(11, typeof(Blob), rtk);

        rtk_pass = true;
      }
      else if (GetHttpContext() != null && LicenseManager.CurrentContext.UsageMode == LicenseUsageMode.Runtime)
      {
        // Locking on the LicenseManager type serializes this swap of the process-wide
        // CurrentContext with any other code that takes the same lock.
        lock (typeof(LicenseManager))
        {
          // The current context is saved so the finally block can put it back; other components in
          // the process would otherwise validate against the RuntimeLicenseContext set below.
          LicenseContext context = LicenseManager.CurrentContext;
          try
          {
            // Validation in this branch runs against a fresh RuntimeLicenseContext instead of the
            // ambient one; LockContext then keeps other code from replacing CurrentContext until
            // UnlockContext is called with the same lock object.
            LicenseManager.CurrentContext = new RuntimeLicenseContext();
            LicenseManager.LockContext(licenseManagerLock);
            // The License returned here is not stored, so lob stays null in this branch, and any
            // exception from Validate is caught by the block below.
            LicenseManager.Validate(typeof(nsoftware.InAzure.Blob), this);
          }
          catch (Exception e) {
          }
          finally
          {
            // Unlock runs before the context is restored because CurrentContext cannot be changed
            // while it is locked.
            LicenseManager.UnlockContext(licenseManagerLock);
            LicenseManager.CurrentContext = context;
          }
        }
      }
      else
      {
        // LicenseManager.Validate throws LicenseException when no valid license is found, so in
        // this branch a failed check aborts construction. rtk_pass stays false here, so the first
        // method call will still register rtk.
        lob = LicenseManager.Validate(typeof(nsoftware.InAzure.Blob), this);
      }
      
    }

    /// <summary>
    /// Releases the license first and nulls it so a second call does not dispose it again, then
    /// disposes the client. The client reference is not cleared.
    /// </summary>
    private void MyDispose() {
      if (lob != null) {
        lob.Dispose();
        lob = null;
      }
      if (obj != null) obj.Dispose();
    }

    /// <summary>
    /// Getter returns the stored key if it is non-empty; otherwise it asks LicenseStore and caches
    /// the answer in rtk, returning an empty string if nothing was found.
    /// </summary>
    [Description("Runtime license key (derived automatically from the development license).")]
    [Category("Blob")]
    [DefaultValue("")]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
    [Browsable(false)]
    public String RuntimeLicense {
      get {
        // A non-empty cached key short-circuits the LicenseStore lookup, so once a key is found or
        // set it is returned on every later read.
        if (rtk != null && rtk.Length > 0) return rtk;
        try {
          int licInfo = 0;
          // licInfo receives a value through the ref parameter but is not used afterwards; any
          // exception from the lookup leaves rtk unchanged.
          rtk = LicenseStore.GetLicenseInfo(11, typeof(Blob), ref licInfo);
        }
        catch (Exception e) {
        }
        // Null is turned into an empty string so callers and the designer never see null.
        return (rtk != null) ? rtk : "";
      }
      set {
        // Null or empty values are ignored, so assigning "" does not clear an existing key.
        if (value != null && value.Length > 0) {
          rtk = value;
        }
        // The value "-" is the one way to clear the key: it first passes the length check and is
        // stored, then this test resets rtk to null. Example: setting "-" then reading
        // RuntimeLicense triggers a fresh LicenseStore lookup.
        if (value == "-") {
          rtk = null;
        }
      }
    }

    /// <summary>
    /// MyDispose runs whether disposing is true or false, and base.Dispose runs in the finally so
    /// the component is still removed from its container if releasing the license or client throws.
    /// </summary>
    protected override void Dispose(bool disposing) {
      try {
        MyDispose();
      }
      finally {
        base.Dispose(disposing);
      }
    }

    /// <summary>
    /// Read-only information for the property grid; the getter returns a fixed build string that
    /// differs from the DefaultValue text.
    /// </summary>
    [Editor(typeof(AboutBlobTypeEditor), typeof(UITypeEditor))]
    [ParenthesizePropertyName(true)]
    [DefaultValue("Azure Integrator V2 - www.componentvendor.example")]
    [Description("Information about the component. Click to visit the product web page.")]
    public string About {
      get {
        return "Azure Integrator V2 [Build 5050]";
      }
      // Empty setter so the designer can assign the property without error; assigned values are
      // discarded.
      set {
      }
    }

    #region Events
    
    /// <summary>
    /// Raises OnBlobList for one listed blob. The argument object is filled field by field, with
    /// the client's current charset copied in so string decoding on the arguments matches the
    /// client.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public void FireBlobList(string name, string blobType, string ETag, string URL, string leaseStatus, string snapshot, long contentLength, string contentType, string contentEncoding, string contentLanguage, string cacheControl, string lastModified) {
      // Returning before any work means no argument object is built and the client's charset is
      // not read when nobody listens.
      if (asm == null) return;
      BlobBlobListEventArgs e = new BlobBlobListEventArgs();
      e.Charset = obj.GetCharset();
      e._Name = name;
      e._BlobType = blobType;
      e._ETag = ETag;
      e._URL = URL;
      e._LeaseStatus = leaseStatus;
      e._Snapshot = snapshot;
      e._ContentLength = contentLength;
      e._ContentType = contentType;
      e._ContentEncoding = contentEncoding;
      e._ContentLanguage = contentLanguage;
      e._CacheControl = cacheControl;
      e._LastModified = lastModified;
      try {
        // With no InvokeThrough control, or when already on that control's thread, the handler
        // runs synchronously on the calling thread.
        if (invoker == null || !invoker.InvokeRequired) {
          asm(this, e);
        }
        else { // for Win Forms
          // Otherwise the handler is posted to the control's thread with BeginInvoke and this
          // thread waits for it while holding syncObj, so the call still behaves synchronously for
          // the client.
          lock(syncObj) {
            IAsyncResult ar = invoker.BeginInvoke(asm, new object[] {this, e});
            // Polls completion with a 10 ms wait through ThreadPacer on syncObj instead of
            // blocking outright on EndInvoke.
            while(!ar.IsCompleted) { ThreadPacer.Wait(syncObj, 10); }
            // Control.EndInvoke rethrows any exception the handler threw on the UI thread, so
            // handler failures reach the catch block below on either path.
            invoker.EndInvoke(ar);
          }
        }
      }
      catch (Exception ex) {
        // A handler exception is wrapped as a StorageException with code -1 and the message
        // prefixed by "External application error: ". Example: a handler throwing "bad name"
        // yields error code -1 and description "External application error: bad name".
        StorageException bex  = new StorageException(ex, -1, "External application error: " + ex.Message);
        // The wrapped error is raised on OnError directly on the current thread, not through the
        // InvokeThrough control, and an exception from that OnError handler itself is not caught
        // here.
        if ( ass != null) {
          BlobErrorEventArgs er = new BlobErrorEventArgs();
          er._ErrorCode = bex.Code;
          er._Description = bex.Message;
          ass(this, er);
        }
        // The failure is recorded on the client instead of being thrown back into it, so the
        // operation that fired the event receives no exception from this method.
        obj.SetLastError(bex);
      }
    }
    
    /// <summary>
    /// Raises OnBlockList with a block id, its type code and its size, using the same direct or
    /// marshalled dispatch and error wrapping as FireBlobList.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public void FireBlockList(string id, int blockType, int size) {
      if (asn == null) return;
      BlobBlockListEventArgs e = new BlobBlockListEventArgs();
      e.Charset = obj.GetCharset();
      e._Id = id;
      e._BlockType = blockType;
      e._Size = size;
      try {
        if (invoker == null || !invoker.InvokeRequired) {
          asn(this, e);
        }
        else { // for Win Forms
          lock(syncObj) {
            IAsyncResult ar = invoker.BeginInvoke(asn, new object[] {this, e});
            while(!ar.IsCompleted) { ThreadPacer.Wait(syncObj, 10); }
            invoker.EndInvoke(ar);
          }
        }
      }
      catch (Exception ex) {
        StorageException bex  = new StorageException(ex, -1, "External application error: " + ex.Message);
        if ( ass != null) {
          BlobErrorEventArgs er = new BlobErrorEventArgs();
          er._ErrorCode = bex.Code;
          er._Description = bex.Message;
          ass(this, er);
        }
        obj.SetLastError(bex);
      }
    }
    
    /// <summary>
    /// Raises OnConnected with the status code and description supplied by the caller; dispatch and
    /// handler error handling follow FireBlobList.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public void FireConnected(int statusCode, string description) {
      if (aso == null) return;
      BlobConnectedEventArgs e = new BlobConnectedEventArgs();
      e.Charset = obj.GetCharset();
      e._StatusCode = statusCode;
      e._Description = description;
      try {
        if (invoker == null || !invoker.InvokeRequired) {
          aso(this, e);
        }
        else { // for Win Forms
          lock(syncObj) {
            IAsyncResult ar = invoker.BeginInvoke(aso, new object[] {this, e});
            while(!ar.IsCompleted) { ThreadPacer.Wait(syncObj, 10); }
            invoker.EndInvoke(ar);
          }
        }
      }
      catch (Exception ex) {
        StorageException bex  = new StorageException(ex, -1, "External application error: " + ex.Message);
        if ( ass != null) {
          BlobErrorEventArgs er = new BlobErrorEventArgs();
          er._ErrorCode = bex.Code;
          er._Description = bex.Message;
          ass(this, er);
        }
        obj.SetLastError(bex);
      }
    }

    /// <summary>
    /// Raises OnContainerList for one container with its name, ETag, URL and last-modified text.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public void FireContainerList(string name, string ETag, string URL, string lastModified) {
      if (asp == null) return;
      BlobContainerListEventArgs e = new BlobContainerListEventArgs();
      e.Charset = obj.GetCharset();
      e._Name = name;
      e._ETag = ETag;
      e._URL = URL;
      e._LastModified = lastModified;
      try {
        if (invoker == null || !invoker.InvokeRequired) {
          asp(this, e);
        }
        else { // for Win Forms
          lock(syncObj) {
            IAsyncResult ar = invoker.BeginInvoke(asp, new object[] {this, e});
            while(!ar.IsCompleted) { ThreadPacer.Wait(syncObj, 10); }
            invoker.EndInvoke(ar);
          }
        }
      }
      catch (Exception ex) {
        StorageException bex  = new StorageException(ex, -1, "External application error: " + ex.Message);
        if ( ass != null) {
          BlobErrorEventArgs er = new BlobErrorEventArgs();
          er._ErrorCode = bex.Code;
          er._Description = bex.Message;
          ass(this, er);
        }
        obj.SetLastError(bex);
      }
    }

    /// <summary>
    /// Raises OnDisconnected with a status code and description, dispatched like the other events.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public void FireDisconnected(int statusCode, string description) {
      if (asq == null) return;
      BlobDisconnectedEventArgs e = new BlobDisconnectedEventArgs();
      e.Charset = obj.GetCharset();
      e._StatusCode = statusCode;
      e._Description = description;
      try {
        if (invoker == null || !invoker.InvokeRequired) {
          asq(this, e);
        }
        else { // for Win Forms
          lock(syncObj) {
            IAsyncResult ar = invoker.BeginInvoke(asq, new object[] {this, e});
            while(!ar.IsCompleted) { ThreadPacer.Wait(syncObj, 10); }
            invoker.EndInvoke(ar);
          }
        }
      }
      catch (Exception ex) {
        StorageException bex  = new StorageException(ex, -1, "External application error: " + ex.Message);
        if ( ass != null) {
          BlobErrorEventArgs er = new BlobErrorEventArgs();
          er._ErrorCode = bex.Code;
          er._Description = bex.Message;
          ass(this, er);
        }
        obj.SetLastError(bex);
      }
    }

    /// <summary>
    /// Raises OnEndTransfer with the direction code of the finished transfer; FireStartTransfer is
    /// the matching start event.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public void FireEndTransfer(int direction) {
      if (asr == null) return;
      BlobEndTransferEventArgs e = new BlobEndTransferEventArgs();
      e.Charset = obj.GetCharset();
      e._Direction = direction;
      try {
        if (invoker == null || !invoker.InvokeRequired) {
          asr(this, e);
        }
        else { // for Win Forms
          lock(syncObj) {
            IAsyncResult ar = invoker.BeginInvoke(asr, new object[] {this, e});
            while(!ar.IsCompleted) { ThreadPacer.Wait(syncObj, 10); }
            invoker.EndInvoke(ar);
          }
        }
      }
      catch (Exception ex) {
        StorageException bex  = new StorageException(ex, -1, "External application error: " + ex.Message);
        if ( ass != null) {
          BlobErrorEventArgs er = new BlobErrorEventArgs();
          er._ErrorCode = bex.Code;
          er._Description = bex.Message;
          ass(this, er);
        }
        obj.SetLastError(bex);
      }
    }

    /// <summary>
    /// Raises OnError with a code and description. Unlike the other Fire methods, a failure inside
    /// the handler is only stored on the client and not raised again on OnError, since the failing
    /// handler is OnError itself.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public void FireError(int errorCode, string description) {
      if (ass == null) return;
      BlobErrorEventArgs e = new BlobErrorEventArgs();
      e.Charset = obj.GetCharset();
      e._ErrorCode = errorCode;
      e._Description = description;
      try {
        if (invoker == null || !invoker.InvokeRequired) {
          ass(this, e);
        }
        else { // for Win Forms
          lock(syncObj) {
            IAsyncResult ar = invoker.BeginInvoke(ass, new object[] {this, e});
            while(!ar.IsCompleted) { ThreadPacer.Wait(syncObj, 10); }
            invoker.EndInvoke(ar);
          }
        }
      }
      catch (Exception ex) {
        // Same wrapping as elsewhere, code -1 and the prefixed message, but only recorded with
        // SetLastError.
        StorageException bex  = new StorageException(ex, -1, "External application error: " + ex.Message);
        obj.SetLastError(bex);
      }
    }

    /// <summary>
    /// Raises OnHeader once per header field and value pair it is given.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public void FireHeader(string field, string value) {
      if (ast == null) return;
      BlobHeaderEventArgs e = new BlobHeaderEventArgs();
      e.Charset = obj.GetCharset();
      e._Field = field;
      e._Value = value;
      try {
        if (invoker == null || !invoker.InvokeRequired) {
          ast(this, e);
        }
        else { // for Win Forms
          lock(syncObj) {
            IAsyncResult ar = invoker.BeginInvoke(ast, new object[] {this, e});
            while(!ar.IsCompleted) { ThreadPacer.Wait(syncObj, 10); }
            invoker.EndInvoke(ar);
          }
        }
      }
      catch (Exception ex) {
        StorageException bex  = new StorageException(ex, -1, "External application error: " + ex.Message);
        if ( ass != null) {
          BlobErrorEventArgs er = new BlobErrorEventArgs();
          er._ErrorCode = bex.Code;
          er._Description = bex.Message;
          ass(this, er);
        }
        obj.SetLastError(bex);
      }
    }
    
    /// <summary>
    /// Raises OnMetadata with the name of the blob or container, plus one metadata name and value.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public void FireMetadata(string objectName, string name, string value) {
      if (asu == null) return;
      BlobMetadataEventArgs e = new BlobMetadataEventArgs();
      e.Charset = obj.GetCharset();
      e._ObjectName = objectName;
      e._Name = name;
      e._Value = value;
      try {
        if (invoker == null || !invoker.InvokeRequired) {
          asu(this, e);
        }
        else { // for Win Forms
          lock(syncObj) {
            IAsyncResult ar = invoker.BeginInvoke(asu, new object[] {this, e});
            while(!ar.IsCompleted) { ThreadPacer.Wait(syncObj, 10); }
            invoker.EndInvoke(ar);
          }
        }
      }
      catch (Exception ex) {
        StorageException bex  = new StorageException(ex, -1, "External application error: " + ex.Message);
        if ( ass != null) {
          BlobErrorEventArgs er = new BlobErrorEventArgs();
          er._ErrorCode = bex.Code;
          er._Description = bex.Message;
          ass(this, er);
        }
        obj.SetLastError(bex);
      }
    }

    /// <summary>
    /// Raises OnPrefixList with a prefix and an extra data string, dispatched like the other
    /// events.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public void FirePrefixList(string prefix, string otherData) {
      if (asv == null) return;
      BlobPrefixListEventArgs e = new BlobPrefixListEventArgs();
      e.Charset = obj.GetCharset();
      e._Prefix = prefix;
      e._OtherData = otherData;
      try {
        if (invoker == null || !invoker.InvokeRequired) {
          asv(this, e);
        }
        else { // for Win Forms
          lock(syncObj) {
            IAsyncResult ar = invoker.BeginInvoke(asv, new object[] {this, e});
            while(!ar.IsCompleted) { ThreadPacer.Wait(syncObj, 10); }
            invoker.EndInvoke(ar);
          }
        }
      }
      catch (Exception ex) {
        StorageException bex  = new StorageException(ex, -1, "External application error: " + ex.Message);
        if ( ass != null) {
          BlobErrorEventArgs er = new BlobErrorEventArgs();
          er._ErrorCode = bex.Code;
          er._Description = bex.Message;
          ass(this, er);
        }
        obj.SetLastError(bex);
      }
    }
    
    /// <summary>
    /// Raises OnSSLServerAuthentication with the server certificate bytes, subject, issuer and
    /// status. The one-element accept array acts as an in/out flag: its value seeds Accept and the
    /// handler's final choice is written back.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public void FireSSLServerAuthentication(byte[] certEncoded, string certSubject, string certIssuer, string status, bool[] accept) {
      // With no subscriber the method returns before touching accept, so the array keeps whatever
      // value the caller put in.
      if (asw == null) return;
      BlobSSLServerAuthenticationEventArgs e = new BlobSSLServerAuthenticationEventArgs();
      e.Charset = obj.GetCharset();
      e._CertEncodedB = certEncoded;
      e._CertSubject = certSubject;
      e._CertIssuer = certIssuer;
      e._Status = status;
      // Only element 0 is read; the caller has to pass an array with at least one element.
      e._Accept = accept[0];
      try {
        if (invoker == null || !invoker.InvokeRequired) {
          asw(this, e);
        }
        else { // for Win Forms
          lock(syncObj) {
            IAsyncResult ar = invoker.BeginInvoke(asw, new object[] {this, e});
            while(!ar.IsCompleted) { ThreadPacer.Wait(syncObj, 10); }
            invoker.EndInvoke(ar);
          }
        }
      }
      catch (Exception ex) {
        StorageException bex  = new StorageException(ex, -1, "External application error: " + ex.Message);
        if ( ass != null) {
          BlobErrorEventArgs er = new BlobErrorEventArgs();
          er._ErrorCode = bex.Code;
          er._Description = bex.Message;
          ass(this, er);
        }
        obj.SetLastError(bex);
      }
      // Runs after the try/catch, so Accept is copied back even if the handler threw. Example:
      // accept[0] false, handler sets e.Accept to true then throws; accept[0] ends true and the
      // error is also reported.
      accept[0] = e._Accept;
    }
    
    /// <summary>
    /// Raises OnSSLStatus with one progress message from the secure connection.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public void FireSSLStatus(string message) {
      if (asx == null) return;
      BlobSSLStatusEventArgs e = new BlobSSLStatusEventArgs();
      e.Charset = obj.GetCharset();
      e._Message = message;
      try {
        if (invoker == null || !invoker.InvokeRequired) {
          asx(this, e);
        }
        else { // for Win Forms
          lock(syncObj) {
            IAsyncResult ar = invoker.BeginInvoke(asx, new object[] {this, e});
            while(!ar.IsCompleted) { ThreadPacer.Wait(syncObj, 10); }
            invoker.EndInvoke(ar);
          }
        }
      }
      catch (Exception ex) {
        StorageException bex  = new StorageException(ex, -1, "External application error: " + ex.Message);
        if ( ass != null) {
          BlobErrorEventArgs er = new BlobErrorEventArgs();
          er._ErrorCode = bex.Code;
          er._Description = bex.Message;
          ass(this, er);
        }
        obj.SetLastError(bex);
      }
    }

    /// <summary>
    /// Raises OnStartTransfer with a direction code; handlers see it before any OnTransfer for that
    /// transfer only if the caller fires them in that order.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public void FireStartTransfer(int direction) {
      if (asy == null) return;
      BlobStartTransferEventArgs e = new BlobStartTransferEventArgs();
      e.Charset = obj.GetCharset();
      e._Direction = direction;
      try {
        if (invoker == null || !invoker.InvokeRequired) {
          asy(this, e);
        }
        else { // for Win Forms
          lock(syncObj) {
            IAsyncResult ar = invoker.BeginInvoke(asy, new object[] {this, e});
            while(!ar.IsCompleted) { ThreadPacer.Wait(syncObj, 10); }
            invoker.EndInvoke(ar);
          }
        }
      }
      catch (Exception ex) {
        StorageException bex  = new StorageException(ex, -1, "External application error: " + ex.Message);
        if ( ass != null) {
          BlobErrorEventArgs er = new BlobErrorEventArgs();
          er._ErrorCode = bex.Code;
          er._Description = bex.Message;
          ass(this, er);
        }
        obj.SetLastError(bex);
      }
    }
    
    /// <summary>
    /// Raises OnStatus with the HTTP version, status code and description supplied by the caller.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public void FireStatus(string HTTPVersion, int statusCode, string description) {
      if (asz == null) return;
      BlobStatusEventArgs e = new BlobStatusEventArgs();
      e.Charset = obj.GetCharset();
      e._HTTPVersion = HTTPVersion;
      e._StatusCode = statusCode;
      e._Description = description;
      try {
        if (invoker == null || !invoker.InvokeRequired) {
          asz(this, e);
        }
        else { // for Win Forms
          lock(syncObj) {
            IAsyncResult ar = invoker.BeginInvoke(asz, new object[] {this, e});
            while(!ar.IsCompleted) { ThreadPacer.Wait(syncObj, 10); }
            invoker.EndInvoke(ar);
          }
        }
      }
      catch (Exception ex) {
        StorageException bex  = new StorageException(ex, -1, "External application error: " + ex.Message);
        if ( ass != null) {
          BlobErrorEventArgs er = new BlobErrorEventArgs();
          er._ErrorCode = bex.Code;
          er._Description = bex.Message;
          ass(this, er);
        }
        obj.SetLastError(bex);
      }
    }
    
    /// <summary>
    /// Raises OnTransfer with direction, byte count, percent done and the raw chunk; the chunk is
    /// stored as given, and BlobTransferEventArgs.Text decodes it with the copied charset on each
    /// read.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public void FireTransfer(int direction, long bytesTransferred, int percentDone, byte[] text) {
      if (ata == null) return;
      BlobTransferEventArgs e = new BlobTransferEventArgs();
      e.Charset = obj.GetCharset();
      e._Direction = direction;
      e._BytesTransferred = bytesTransferred;
      e._PercentDone = percentDone;
      e._TextB = text;
      try {
        if (invoker == null || !invoker.InvokeRequired) {
          ata(this, e);
        }
        else { // for Win Forms
          lock(syncObj) {
            IAsyncResult ar = invoker.BeginInvoke(ata, new object[] {this, e});
            while(!ar.IsCompleted) { ThreadPacer.Wait(syncObj, 10); }
            invoker.EndInvoke(ar);
          }
        }
      }
      catch (Exception ex) {
        StorageException bex  = new StorageException(ex, -1, "External application error: " + ex.Message);
        if ( ass != null) {
          BlobErrorEventArgs er = new BlobErrorEventArgs();
          er._ErrorCode = bex.Code;
          er._Description = bex.Message;
          ass(this, er);
        }
        obj.SetLastError(bex);
      }
    }
    #endregion


    #region Properties
    
    /// <summary>
    /// Each read builds a new AzureBlobList wrapper over the client's current blob list, so keep
    /// one reference instead of reading the property repeatedly in a loop.
    /// </summary>
    [Browsable(false)]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
    [Category("Blob")]
    [Description("Collection of blobs in the current blob listing.")]
    public AzureBlobList Blobs {
      get {
        try {
          return new AzureBlobList(obj.GetBlobList(), true);
        }
        catch (StorageException ex) {
          // The collection getters rethrow as InAzureException, whereas the scalar properties
          // below use InAzureBlobException.
          throw new InAzureException(ex);
        }
      }
    }

    /// <summary>
    /// Built from the client's block list; the wrapper receives false as its second argument, as
    /// does Metadata, while Blobs, Containers and ParsedHeaders pass true.
    /// </summary>
    [Browsable(false)]
    [Category("Blob")]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
    [Description("Collection of blocks in the current block listing.")]
    public AzureBlockList Blocks {
      get {
        try {
          return new AzureBlockList(obj.GetBlocks(), false);
        }
        catch (StorageException ex) {
          throw new InAzureException(ex);
        }
      }
    }
    
    /// <summary>
    /// New AzureContainerList over the client's container list on every read.
    /// </summary>
    [Browsable(false)]
    [Category("Blob")]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
    [Description("Collection of containers in the current container listing. The list of containers returned by a call to ListContainers.")]
    public AzureContainerList Containers {
      get {
        try {
          return new AzureContainerList(obj.GetContainerList(), true);
        }
        catch (StorageException ex) {
          throw new InAzureException(ex);
        }
      }
    }

    /// <summary>
    /// Returns null when the client has no firewall settings; otherwise a new Firewall wrapper
    /// around them. The setter hands the client the unwrapped settings, or null.
    /// </summary>
    [Browsable(true)]
    [Category("Blob")]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
    [Description("A set of properties related to firewall access.")]
    public Firewall Firewall {
      get {
        try {
          
          FirewallSettings ret_val = obj.GetFirewall();
          return ret_val == null ? null : new nsoftware.InAzure.Firewall(ret_val);
        }
        catch (StorageException ex) {
          throw new InAzureBlobException(ex);
        }
      }
      set {
        try {
          obj.SetFirewall(value == null ? null : value.Unwrap());
        }
        catch (StorageException ex) {
          throw new InAzureBlobException(ex);
        }
      }
    }

    /// <summary>
    /// Designer serialization calls this by naming convention; the property is written only when
    /// the getter returns a non-null Firewall.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    private bool ShouldSerializeFirewall() {
      return Firewall != null;
    }
    
    /// <summary>
    /// New AzureMetadataList over the client's metadata list on each read; AddUserMetadata is the
    /// method that adds entries.
    /// </summary>
    [Browsable(false)]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
    [Category("Blob")]
    [Description("Collection of blob/container metadata.")]
    public AzureMetadataList Metadata {
      get {
        try {
          return new AzureMetadataList(obj.GetMetadataList(), false);
        }
        catch (StorageException ex) {
          throw new InAzureException(ex);
        }
      }
    }
    
    /// <summary>
    /// Headers parsed from the last response, read through the client's BaseTransport base and
    /// wrapped anew on each read.
    /// </summary>
    [Browsable(false)]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
    [Category("Blob")]
    [Description("Collection of headers returned from the last request.")]
    public HeaderList ParsedHeaders {
      get {
        try {
          return new HeaderList(((BaseTransport)obj).GetParsedHeaders(), true);
        }
        catch (StorageException ex) {
          throw new InAzureException(ex);
        }
      }
    }

    /// <summary>
    /// Same null-in, null-out wrapping as Firewall, reading through BaseTransport and writing the
    /// unwrapped settings back.
    /// </summary>
    [Browsable(true)]
    [Category("Blob")]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
    [Description("A set of properties related to proxy access.")]
    public Proxy Proxy {
      get {
        try {
          
          ProxySettings ret_val = ((BaseTransport)obj).GetProxy();
          return ret_val == null ? null : new nsoftware.InAzure.Proxy(ret_val);
        }
        catch (StorageException ex) {
          throw new InAzureBlobException(ex);
        }
      }
      set {
        try {
          obj.SetProxy(value == null ? null : value.Unwrap());
        }
        catch (StorageException ex) {
          throw new InAzureBlobException(ex);
        }
      }
    }

    /// <summary>
    /// Proxy is serialized by the designer only while it is non-null.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    private bool ShouldSerializeProxy() {
      return Proxy != null;
    }
    
    /// <summary>
    /// Null means no certificate is configured; non-null values are wrapped on read and unwrapped
    /// on write.
    /// </summary>
    [Browsable(true)]
    [Category("Blob")]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
    [Description("Instructs the component to unconditionally accept the server certificate that matches the supplied certificate.")]
    [Editor(typeof(CertificateUITypeEditor), typeof(UITypeEditor))]
    public Certificate SSLAcceptServerCert {
      get {
        try {
          
          Certificate2 ret_val = obj.GetSSLAcceptServerCert();
          return ret_val == null ? null : new nsoftware.InAzure.Certificate(ret_val);
        }
        catch (StorageException ex) {
          throw new InAzureBlobException(ex);
        }
      }
      set {
        try {
          obj.SetSSLAcceptServerCert(value == null ? null : value.Unwrap());
        }
        catch (StorageException ex) {
          throw new InAzureBlobException(ex);
        }
      }
    }

    /// <summary>
    /// Serialized only when a certificate has been set.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    private bool ShouldSerializeSSLAcceptServerCert() {
      return SSLAcceptServerCert != null;
    }
    
    /// <summary>
    /// Same wrapping pattern as SSLAcceptServerCert for the client-side certificate.
    /// </summary>
    [Browsable(true)]
    [Category("Blob")]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
    [Description("The certificate to be used during SSL negotiation.")]
    [Editor(typeof(CertificateUITypeEditor), typeof(UITypeEditor))]
    public Certificate SSLCert {
      get {
        try {
          
          Certificate2 ret_val = obj.GetSSLCert();
          return ret_val == null ? null : new nsoftware.InAzure.Certificate(ret_val);
        }
        catch (StorageException ex) {
          throw new InAzureBlobException(ex);
        }
      }
      set {
        try {
          obj.SetSSLCert(value == null ? null : value.Unwrap());
        }
        catch (StorageException ex) {
          throw new InAzureBlobException(ex);
        }
      }
    }

    [EditorBrowsable(EditorBrowsableState.Never)]
    private bool ShouldSerializeSSLCert() {
      return SSLCert != null;
    }
    
    /// <summary>
    /// Read-only and recomputed on each get from the client's record of the last connection.
    /// </summary>
    [Browsable(true)]
    [Category("Blob")]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
    [Description("The server certificate for the last established connection.")]
    [ReadOnly(true)]
    public Certificate SSLServerCert {
      get {
        try {
          
          Certificate2 ret_val = obj.GetSSLServerCert();
          return ret_val == null ? null : new nsoftware.InAzure.Certificate(ret_val);
        }
        catch (StorageException ex) {
          throw new InAzureBlobException(ex);
        }
      }
    }

    /// <summary>
    /// Always false, so the designer never writes this read-only, connection-dependent value.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    private bool ShouldSerializeSSLServerCert() {
      return false;
    }

    /// <summary>
    /// Read through the client's SharedKeyRequest base but written through the client directly; the
    /// constructor starts it as an empty string.
    /// </summary>
    [Browsable(true)]
    [Category("Blob")]
    [DefaultValue("")]
    [Description("The Windows Azure access key.")]
    public string AccessKey {
      get {
        try {
          return ((SharedKeyRequest)obj).GetAccessKey();
        }
        catch (StorageException ex) {
          throw new InAzureBlobException(ex);
        }
      }
      set {
        try {
          obj.SetAccessKey(value);
        }
        catch (StorageException ex) {
          throw new InAzureBlobException(ex);
        }
      }
    }
    
    /// <summary>
    /// The int from the client is cast to the enum without range checking, so a value with no named
    /// member still comes back as that number.
    /// </summary>
    [Browsable(true)]
    [Category("Blob")]
    [DefaultValue(BlobAccessPolicies.apPrivate)]
    [Description("The access policy assigned to a container.")]
    public BlobAccessPolicies AccessPolicy {
      get {
        try {
          return (BlobAccessPolicies)obj.GetPublicAccessLevel();
        }
        catch (StorageException ex) {
          throw new InAzureBlobException(ex);
        }
      }
      set {
        try {
          obj.SetPublicAccessLevel((int)value);
        }
        catch (StorageException ex) {
          throw new InAzureBlobException(ex);
        }
      }
    }

    /// <summary>
    /// Both read and write go through the SharedKeyRequest base type of the client.
    /// </summary>
    [Browsable(true)]
    [Category("Blob")]
    [DefaultValue("")]
    [Description("The Windows Azure storage account name.")]
    public string Account {
      get {
        try {
          return ((SharedKeyRequest)obj).GetAccountName();
        }
        catch (StorageException ex) {
          throw new InAzureBlobException(ex);
        }
      }
      set {
        try {
          ((SharedKeyRequest)obj).SetAccountName(value);
        }
        catch (StorageException ex) {
          throw new InAzureBlobException(ex);
        }
      }
    }

    /// <summary>
    /// The setter stores a clone of the array, so later changes to the caller's array do not alter
    /// the data held by the client; null is passed through as null.
    /// </summary>
    [Browsable(false)]
    [Category("Blob")]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    [Description("Contains the data of one blob/block.")]
    public byte[] BlobDataB {
      get {
        try {
          return obj.GetBlobData();
        }
        catch (StorageException ex) {
          throw new InAzureBlobException(ex);
        }
      }
      set {
        try {
          obj.SetBlobData(value == null ? null : (byte[])value.Clone());
        }
        catch (StorageException ex) {
          throw new InAzureBlobException(ex);
        }
      }
    }
    
    /// <summary>
    /// String view of the same data as BlobDataB, converted by TextCodec using the client's charset
    /// at the time of each get or set, so changing the charset between a set and a get changes the
    /// text read back.
    /// </summary>
    [Browsable(false)]
    [Category("Blob")]
    [DefaultValue("")]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    [Description("Contains the data of one blob/block.")]
    public string BlobData {
      get {
        try {
          return TextCodec.Bytes2String(obj.GetBlobData(), obj.GetCharset());
        }
        catch (StorageException ex) {
          throw new InAzureBlobException(ex);
        }
      }
      set {
        try {
          obj.SetBlobData(TextCodec.String2Bytes(value, obj.GetCharset()));
        }
        catch (StorageException ex) {
          throw new InAzureBlobException(ex);
        }
      }
    }

    /// <summary>
    /// Stores only the part of value described by offset and length, via
    /// Base64Helper.MarshalByteArray, instead of the whole array as BlobDataB does.
    /// </summary>
    public void SetBlobData(byte[] value, int offset, int length) {
      try {
        obj.SetBlobData(Base64Helper.MarshalByteArray(value, offset, length));
      }
      catch (StorageException ex) {
        throw new InAzureBlobException(ex);
      }
    }
    
    /// <summary>
    /// Plain pass-through to the client's delimiter; OnPrefixList is raised during ListBlobs when
    /// this is set.
    /// </summary>
    [Browsable(false)]
    [Category("Blob")]
    [DefaultValue("")]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    [Description("The delimiter to be used when listing blobs.")]
    public string BlobDelimiter {
      get {
        try {
          return obj.GetDelimiter();
        }
        catch (StorageException ex) {
          throw new InAzureBlobException(ex);
        }
      }
      set {
        try {
          obj.SetDelimiter(value);
        }
        catch (StorageException ex) {
          throw new InAzureBlobException(ex);
        }
      }
    }
    
    /// <summary>
    /// Pass-through string; the constructor starts it empty.
    /// </summary>
    [Browsable(true)]
    [Category("Blob")]
    [DefaultValue("")]
    [Description("The DateTime value that uniquely identifies a snapshot.")]
    public string BlobSnapshot {
      get {
        try {
          return obj.GetSnapshot();
        }
        catch (StorageException ex) {
          throw new InAzureBlobException(ex);
        }
      }
      set {
        try {
          obj.SetSnapshot(value);
        }
        catch (StorageException ex) {
          throw new InAzureBlobException(ex);
        }
      }
    }

    /// <summary>
    /// Both directions forward to the client, so assigning this property asks the client to change
    /// its connection state.
    /// </summary>
    [Browsable(false)]
    [Category("Blob")]
    [DefaultValue(false)]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    [Description("Shows whether the component is connected.")]
    public bool Connected {
      get {
        try {
          return obj.GetConnected();
        }
        catch (StorageException ex) {
          throw new InAzureBlobException(ex);
        }
      }
      set {
        try {
          obj.SetConnected(value);
        }
        catch (StorageException ex) {
          throw new InAzureBlobException(ex);
        }
      }
    }
    
    [Browsable(true)]
    [Category("Blob")]
    [DefaultValue("")]
    [Description("Identifies the container in which an operation will be performed.")]
    public string ContainerName {
      get {
        try {
          return obj.GetContainerName();
        }
        catch (StorageException ex) {
          throw new InAzureBlobException(ex);
        }
      }
      set {
        try {
          obj.SetContainerName(value);
        }
        catch (StorageException ex) {
          throw new InAzureBlobException(ex);
        }
      }
    }
    
    [Browsable(false)]
    [Category("Blob")]
    [DefaultValue("")]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    [Description("The password to use when encrypting/decrypting a blob.")]
    public string EncryptionPassword {
      get {
        try {
          return obj.GetEncryptionPassword();
        }
        catch (StorageException ex) {
          throw new InAzureBlobException(ex);
        }
      }
      set {
        try {
          obj.SetEncryptionPassword(value);
        }
        catch (StorageException ex) {
          throw new InAzureBlobException(ex);
        }
      }
    }
    
    /// <summary>
    /// Enum and int are cast in both directions without validation, reading through BaseTransport.
    /// </summary>
    [Browsable(true)]
    [Category("Blob")]
    [DefaultValue(BlobFollowRedirects.frNever)]
    [Description("Determines what happens when the server issues a redirect.")]
    public BlobFollowRedirects FollowRedirects {
      get {
        try {
          return (BlobFollowRedirects)((BaseTransport)obj).GetFollowRedirects();
        }
        catch (StorageException ex) {
          throw new InAzureBlobException(ex);
        }
      }
      set {
        try {
          obj.SetFollowRedirects((int)value);
        }
        catch (StorageException ex) {
          throw new InAzureBlobException(ex);
        }
      }
    }

    /// <summary>
    /// Read-only view of the client's idle flag through BaseTransport.
    /// </summary>
    [Browsable(true)]
    [Category("Blob")]
    [DefaultValue(true)]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    [Description("The current status of the component.")]
    [ReadOnly(true)]
    public bool Idle {
      get {
        try {
          return ((BaseTransport)obj).GetIdle();
        }
        catch (StorageException ex) {
          throw new InAzureBlobException(ex);
        }
      }
    }
    
    /// <summary>
    /// Pass-through condition string, empty after construction.
    /// </summary>
    [Browsable(true)]
    [Category("Blob")]
    [DefaultValue("")]
    [Description("Specifies the condition for which the operation should be performed.")]
    public string IfMatch {
      get {
        try {
          return obj.GetIfMatch();
        }
        catch (StorageException ex) {
          throw new InAzureBlobException(ex);
        }
      }
      set {
        try {
          obj.SetIfMatch(value);
        }
        catch (StorageException ex) {
          throw new InAzureBlobException(ex);
        }
      }
    }

    [Browsable(true)]
    [Category("Blob")]
    [DefaultValue("")]
    [Description("The unique Lease ID of a blob.")]
    public string LeaseId {
      get {
        try {
          return obj.GetLeaseId();
        }
        catch (StorageException ex) {
          throw new InAzureBlobException(ex);
        }
      }
      set {
        try {
          obj.SetLeaseId(value);
        }
        catch (StorageException ex) {
          throw new InAzureBlobException(ex);
        }
      }
    }
    
    /// <summary>
    /// Pass-through file path, empty after construction; ResetHeaders calls a client method named
    /// for clearing it together with the raw headers.
    /// </summary>
    [Browsable(true)]
    [Category("Blob")]
    [DefaultValue("")]
    [Description("The path to a local file for uploading or downloading blob data.    When downloading, if the file exists it is overwritten (optional).")]
    public string LocalFile {
      get {
        try {
          return obj.GetLocalFilePath();
        }
        catch (StorageException ex) {
          throw new InAzureBlobException(ex);
        }
      }
      set {
        try {
          obj.SetLocalFilePath(value);
        }
        catch (StorageException ex) {
          throw new InAzureBlobException(ex);
        }
      }
    }
    
    [Browsable(true)]
    [Category("Blob")]
    [DefaultValue("")]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    [Description("The name of the local host or user-assigned IP interface through which connections are initiated or accepted.")]
    public string LocalHost {
      get {
        try {
          return obj.GetLocalHost();
        }
        catch (StorageException ex) {
          throw new InAzureBlobException(ex);
        }
      }
      set {
        try {
          obj.SetLocalHost(value);
        }
        catch (StorageException ex) {
          throw new InAzureBlobException(ex);
        }
      }
    }
    
    /// <summary>
    /// Stored and returned as given; nothing here parses or checks the marker.
    /// </summary>
    [Browsable(false)]
    [Category("Blob")]
    [DefaultValue("")]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    [Description("A string value that identifies the current position in the list of results.")]
    public string Marker {
      get {
        try {
          return obj.GetMarker();
        }
        catch (StorageException ex) {
          throw new InAzureBlobException(ex);
        }
      }
      set {
        try {
          obj.SetMarker(value);
        }
        catch (StorageException ex) {
          throw new InAzureBlobException(ex);
        }
      }
    }

    /// <summary>
    /// Raw header text, read and written through the SharedKeyRequest base type.
    /// </summary>
    [Browsable(false)]
    [Category("Blob")]
    [DefaultValue("")]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    [Description("Other headers as determined by the user (optional).")]
    public string OtherHeaders {
      get {
        try {
          return ((SharedKeyRequest)obj).GetRawHeaders();
        }
        catch (StorageException ex) {
          throw new InAzureBlobException(ex);
        }
      }
      set {
        try {
          ((SharedKeyRequest)obj).SetRawHeaders(value);
        }
        catch (StorageException ex) {
          throw new InAzureBlobException(ex);
        }
      }
    }
    
    /// <summary>
    /// Pass-through flag, false after construction.
    /// </summary>
    [Browsable(true)]
    [Category("Blob")]
    [DefaultValue(false)]
    [Description("Whether or not the component should overwrite files during transfer.")]
    public bool Overwrite {
      get {
        try {
          return obj.IsOverwriteEnabled();
        }
        catch (StorageException ex) {
          throw new InAzureBlobException(ex);
        }
      }
      set {
        try {
          obj.SetOverwriteEnabled(value);
        }
        catch (StorageException ex) {
          throw new InAzureBlobException(ex);
        }
      }
    }

    /// <summary>
    /// Pass-through filter string for listings.
    /// </summary>
    [Browsable(false)]
    [Category("Blob")]
    [DefaultValue("")]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    [Description("Filters the results to return only blobs/containers whose names begin with the specified prefix.")]
    public string Prefix {
      get {
        try {
          return obj.GetPrefix();
        }
        catch (StorageException ex) {
          throw new InAzureBlobException(ex);
        }
      }
      set {
        try {
          obj.SetPrefix(value);
        }
        catch (StorageException ex) {
          throw new InAzureBlobException(ex);
        }
      }
    }
    
    /// <summary>
    /// Pass-through range string, empty after construction; not parsed here.
    /// </summary>
    [Browsable(true)]
    [Category("Blob")]
    [DefaultValue("")]
    [Description("The byte-range to be sent to the server.")]
    public string Range {
      get {
        try {
          return obj.GetRange();
        }
        catch (StorageException ex) {
          throw new InAzureBlobException(ex);
        }
      }
      set {
        try {
          obj.SetRange(value);
        }
        catch (StorageException ex) {
          throw new InAzureBlobException(ex);
        }
      }
    }

    /// <summary>
    /// Read-only, taken from the client's BaseTransport base.
    /// </summary>
    [Browsable(false)]
    [Category("Blob")]
    [DefaultValue("")]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    [Description("The first line of the last server response.")]
    [ReadOnly(true)]
    public string StatusLine {
      get {
        try {
          return ((BaseTransport)obj).GetStatusLine();
        }
        catch (StorageException ex) {
          throw new InAzureBlobException(ex);
        }
      }
    }
    
    /// <summary>
    /// Read through the ClientBase base type, written through the client; 60 after construction.
    /// </summary>
    [Browsable(true)]
    [Category("Blob")]
    [DefaultValue(60)]
    [Description("A timeout for the component.")]
    public int Timeout {
      get {
        try {
          return ((ClientBase)obj).GetTimeout();
        }
        catch (StorageException ex) {
          throw new InAzureBlobException(ex);
        }
      }
      set {
        try {
          obj.SetTimeout(value);
        }
        catch (StorageException ex) {
          throw new InAzureBlobException(ex);
        }
      }
    }
    
    /// <summary>
    /// The getter returns the client's IsAnonymous result and the setter calls SetAnonymous with
    /// the same value.
    /// </summary>
    [Browsable(false)]
    [Category("Blob")]
    [DefaultValue(false)]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    [Description("Specifies whether SSL will be used to access Azure Blob.")]
    public bool UseSSL {
      get {
        try {
          return ((SharedKeyRequest)obj).IsAnonymous();
        }
        catch (StorageException ex) {
          throw new InAzureBlobException(ex);
        }
      }
      set {
        try {
          obj.SetAnonymous(value);
        }
        catch (StorageException ex) {
          throw new InAzureBlobException(ex);
        }
      }
    }
    #endregion
    #region Methods
    /// <summary>
    /// Every method follows the same two steps: register rtk with LicenseStore once if rtk_pass is
    /// still false, then call one client operation and rethrow a StorageException as
    /// InAzureBlobException. Other exception types pass through unchanged.
    /// </summary>
    public void AddBlock(int blockType, string id) {
      // Registration happens before the try, so an exception from LicenseStore is not converted to
      // InAzureBlobException.
      if (!rtk_pass) {
        LicenseStore.SetRuntimeKey(11, typeof(Blob), rtk);
        rtk_pass = true;
      }
      try {
        obj.AddBlockEntry(blockType, id);
      }
      catch (StorageException ex) {
        throw new InAzureBlobException(ex);
      }
    }
    public void AddUserMetadata(string name, string value) {
      if (!rtk_pass) {
        LicenseStore.SetRuntimeKey(11, typeof(Blob), rtk);
        rtk_pass = true;
      }
      try {
        obj.AddMetadata(name, value);
      }
      catch (StorageException ex) {
        throw new InAzureBlobException(ex);
      }
    }
    
    /// <summary>
    /// Returns the client's answer for a configuration string, except for the exact, case-sensitive
    /// text "NodeID", which is answered by NodeInfo without consulting the client.
    /// </summary>
    public string Config(string configurationString) {
      if (!rtk_pass) {
        LicenseStore.SetRuntimeKey(11, typeof(Blob), rtk);
        rtk_pass = true;
      }
      // Checked before the try, so this special entry never reaches the client and never throws
      // InAzureBlobException.
      if (configurationString == "NodeID") {
        return NodeInfo.GetNodeId();
      }
      try {
        return ((ConfigurationProvider)obj).Config(configurationString);
      }
      catch (StorageException ex) {
        throw new InAzureBlobException(ex);
      }
    }
    
    public void CopyBlob(string blobName, string newContainer, string newBlobName) {
      if (!rtk_pass) {
        LicenseStore.SetRuntimeKey(11, typeof(Blob), rtk);
        rtk_pass = true;
      }
      try {
        obj.CopyBlob(blobName, newContainer, newBlobName);
      }
      catch (StorageException ex) {
        throw new InAzureBlobException(ex);
      }
    }
    
    /// <summary>
    /// Forwards to the client's UploadBlob with the given name.
    /// </summary>
    public void CreateBlob(string blobName) {
      if (!rtk_pass) {
        LicenseStore.SetRuntimeKey(11, typeof(Blob), rtk);
        rtk_pass = true;
      }
      try {
        obj.UploadBlob(blobName);
      }
      catch (StorageException ex) {
        throw new InAzureBlobException(ex);
      }
    }
    
    public void CreateBlock(string blobName, string blockId) {
      if (!rtk_pass) {
        LicenseStore.SetRuntimeKey(11, typeof(Blob), rtk);
        rtk_pass = true;
      }
      try {
        obj.CreateBlock(blobName, blockId);
      }
      catch (StorageException ex) {
        throw new InAzureBlobException(ex);
      }
    }
    
    public void CreateContainer() {
      if (!rtk_pass) {
        LicenseStore.SetRuntimeKey(11, typeof(Blob), rtk);
        rtk_pass = true;
      }
      try {
        obj.CreateContainer();
      }
      catch (StorageException ex) {
        throw new InAzureBlobException(ex);
      }
    }
    
    public void CreateSnapshot(string blobName) {
      if (!rtk_pass) {
        LicenseStore.SetRuntimeKey(11, typeof(Blob), rtk);
        rtk_pass = true;
      }
      try {
        obj.CreateSnapshot(blobName);
      }
      catch (StorageException ex) {
        throw new InAzureBlobException(ex);
      }
    }
    
    public void DeleteBlob(string blobName, int deleteBlobAction) {
      if (!rtk_pass) {
        LicenseStore.SetRuntimeKey(11, typeof(Blob), rtk);
        rtk_pass = true;
      }
      try {
        obj.DeleteBlob(blobName, deleteBlobAction);
      }
      catch (StorageException ex) {
        throw new InAzureBlobException(ex);
      }
    }
    
    public void DeleteContainer() {
      if (!rtk_pass) {
        LicenseStore.SetRuntimeKey(11, typeof(Blob), rtk);
        rtk_pass = true;
      }
      try {
        obj.DeleteContainer();
      }
      catch (StorageException ex) {
        throw new InAzureBlobException(ex);
      }
    }

    /// <summary>
    /// Forwards to the client's DoEvents through its ClientBase base.
    /// </summary>
    public void DoEvents() {
      if (!rtk_pass) {
        LicenseStore.SetRuntimeKey(11, typeof(Blob), rtk);
        rtk_pass = true;
      }
      try {
        ((ClientBase)obj).DoEvents();
      }
      catch (StorageException ex) {
        throw new InAzureBlobException(ex);
      }
    }
    
    public void GetBlob(string blobName) {
      if (!rtk_pass) {
        LicenseStore.SetRuntimeKey(11, typeof(Blob), rtk);
        rtk_pass = true;
      }
      try {
        obj.GetBlob(blobName);
      }
      catch (StorageException ex) {
        throw new InAzureBlobException(ex);
      }
    }
    
    public void GetBlobMetadata(string blobName) {
      if (!rtk_pass) {
        LicenseStore.SetRuntimeKey(11, typeof(Blob), rtk);
        rtk_pass = true;
      }
      try {
        obj.GetBlobMetadata(blobName);
      }
      catch (StorageException ex) {
        throw new InAzureBlobException(ex);
      }
    }
    
    public void GetContainerACL() {
      if (!rtk_pass) {
        LicenseStore.SetRuntimeKey(11, typeof(Blob), rtk);
        rtk_pass = true;
      }
      try {
        obj.GetContainerAcl();
      }
      catch (StorageException ex) {
        throw new InAzureBlobException(ex);
      }
    }
    
    public void GetContainerMetadata() {
      if (!rtk_pass) {
        LicenseStore.SetRuntimeKey(11, typeof(Blob), rtk);
        rtk_pass = true;
      }
      try {
        obj.GetContainerMetadata();
      }
      catch (StorageException ex) {
        throw new InAzureBlobException(ex);
      }
    }
    
    /// <summary>
    /// Returns the string produced by the client's GetSharedAccessSignature for the blob name and
    /// expires value.
    /// </summary>
    public string GetLink(string blobName, int expires) {
      if (!rtk_pass) {
        LicenseStore.SetRuntimeKey(11, typeof(Blob), rtk);
        rtk_pass = true;
      }
      try {
        return obj.GetSharedAccessSignature(blobName, expires);
      }
      catch (StorageException ex) {
        throw new InAzureBlobException(ex);
      }
    }
    
    /// <summary>
    /// Calls Cancel on the client.
    /// </summary>
    public void Interrupt() {
      if (!rtk_pass) {
        LicenseStore.SetRuntimeKey(11, typeof(Blob), rtk);
        rtk_pass = true;
      }
      try {
        obj.Cancel();
      }
      catch (StorageException ex) {
        throw new InAzureBlobException(ex);
      }
    }
    
    public void LeaseBlob(string blobName, int leaseAction) {
      if (!rtk_pass) {
        LicenseStore.SetRuntimeKey(11, typeof(Blob), rtk);
        rtk_pass = true;
      }
      try {
        obj.LeaseBlob(blobName, leaseAction);
      }
      catch (StorageException ex) {
        throw new InAzureBlobException(ex);
      }
    }
    
    public void ListBlobs() {
      if (!rtk_pass) {
        LicenseStore.SetRuntimeKey(11, typeof(Blob), rtk);
        rtk_pass = true;
      }
      try {
        obj.ListBlobs();
      }
      catch (StorageException ex) {
        throw new InAzureBlobException(ex);
      }
    }
    
    /// <summary>
    /// Forwards to the client's GetBlockList with the blob name and list type.
    /// </summary>
    public void ListBlocks(string blobName, int blockListType) {
      if (!rtk_pass) {
        LicenseStore.SetRuntimeKey(11, typeof(Blob), rtk);
        rtk_pass = true;
      }
      try {
        obj.GetBlockList(blobName, blockListType);
      }
      catch (StorageException ex) {
        throw new InAzureBlobException(ex);
      }
    }
    
    public void ListContainers() {
      if (!rtk_pass) {
        LicenseStore.SetRuntimeKey(11, typeof(Blob), rtk);
        rtk_pass = true;
      }
      try {
        obj.ListContainers();
      }
      catch (StorageException ex) {
        throw new InAzureBlobException(ex);
      }
    }
    
    /// <summary>
    /// Forwards to the client's CommitBlockList for the named blob.
    /// </summary>
    public void PutBlockList(string blobName) {
      if (!rtk_pass) {
        LicenseStore.SetRuntimeKey(11, typeof(Blob), rtk);
        rtk_pass = true;
      }
      try {
        obj.CommitBlockList(blobName);
      }
      catch (StorageException ex) {
        throw new InAzureBlobException(ex);
      }
    }
    
    public void Reset() {
      if (!rtk_pass) {
        LicenseStore.SetRuntimeKey(11, typeof(Blob), rtk);
        rtk_pass = true;
      }
      try {
        obj.Reset();
      }
      catch (StorageException ex) {
        throw new InAzureBlobException(ex);
      }
    }
    
    /// <summary>
    /// Calls the client's ClearRawHeadersAndLocalFile.
    /// </summary>
    public void ResetHeaders() {
      if (!rtk_pass) {
        LicenseStore.SetRuntimeKey(11, typeof(Blob), rtk);
        rtk_pass = true;
      }
      try {
        obj.ClearRawHeadersAndLocalFile();
      }
      catch (StorageException ex) {
        throw new InAzureBlobException(ex);
      }
    }
    
    /// <summary>
    /// Calls SetBlobPropertiesOrMetadata on the client for the named blob.
    /// </summary>
    public void SetBlobMetadata(string blobName) {
      if (!rtk_pass) {
        LicenseStore.SetRuntimeKey(11, typeof(Blob), rtk);
        rtk_pass = true;
      }
      try {
        obj.SetBlobPropertiesOrMetadata(blobName);
      }
      catch (StorageException ex) {
        throw new InAzureBlobException(ex);
      }
    }
    
    public void SetContainerACL() {
      if (!rtk_pass) {
        LicenseStore.SetRuntimeKey(11, typeof(Blob), rtk);
        rtk_pass = true;
      }
      try {
        obj.SetContainerAcl();
      }
      catch (StorageException ex) {
        throw new InAzureBlobException(ex);
      }
    }
    
    public void SetContainerMetadata() {
      if (!rtk_pass) {
        LicenseStore.SetRuntimeKey(11, typeof(Blob), rtk);
        rtk_pass = true;
      }
      try {
        obj.SetContainerMetadata();
      }
      catch (StorageException ex) {
        throw new InAzureBlobException(ex);
      }
    }
    
    /// <summary>
    /// The stream is converted with an explicit cast to StreamAdapter inside the try, but only
    /// StorageException is translated, so any other exception from the cast or the call propagates
    /// unchanged.
    /// </summary>
    public void SetDownloadStream(System.IO.Stream downloadStream) {
      if (!rtk_pass) {
        LicenseStore.SetRuntimeKey(11, typeof(Blob), rtk);
        rtk_pass = true;
      }
      try {
        obj.SetDownloadStream((StreamAdapter)downloadStream);
      }
      catch (StorageException ex) {
        throw new InAzureBlobException(ex);
      }
    }
    
    /// <summary>
    /// Same cast and error handling as SetDownloadStream, passing the result to ApplySourceStream.
    /// </summary>
    public void SetUploadStream(System.IO.Stream uploadStream) {
      if (!rtk_pass) {
        LicenseStore.SetRuntimeKey(11, typeof(Blob), rtk);
        rtk_pass = true;
      }
      try {
        obj.ApplySourceStream((StreamAdapter)uploadStream);
      }
      catch (StorageException ex) {
        throw new InAzureBlobException(ex);
      }
    }
    #endregion

    /// <summary>
    /// Read by every Fire* method on each event; when the control reports InvokeRequired, handlers
    /// run on its thread while the firing thread waits.
    /// </summary>
    [Description("If set to a valid Control, all event calls are synchronized through it.")]
    [DefaultValue(null)]
    [Browsable(true)]
    public Control InvokeThrough {
      get {
        return invoker;
      }
      set {
        invoker = value;
      }
    }

    // Provides support for linking an external synchronization object
    // to this component.
    [Description("Gets or sets an object that can be used to synchronize access to this component.")]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    [Browsable(false)]
    public object SyncRoot {
      // Forwards straight to the client with no try block, so client exceptions here are not
      // converted.
      get {
        return obj.GetSyncRoot();
      }
      set {
        obj.SetSyncRoot(value);
      }
    }

  }



  #region Event Arg Classes
      
  /// <summary>
  /// Event arguments are filled through the internal fields by the Fire* methods and exposed
  /// through read-only properties; none of them copy the values they hold.
  /// </summary>
  public class BlobBlobListEventArgs : EventArgs {
    
    public string Name { get { return _Name;}}
    internal string _Name;
    
    public string BlobType { get { return _BlobType;}}
    internal string _BlobType;
    
    public string ETag { get { return _ETag;}}
    internal string _ETag;
    
    public string URL { get { return _URL;}}
    internal string _URL;
    
    public string LeaseStatus { get { return _LeaseStatus;}}
    internal string _LeaseStatus;
    
    public string Snapshot { get { return _Snapshot;}}
    internal string _Snapshot;
    
    public long ContentLength { get { return _ContentLength;}}
    internal long _ContentLength;
    
    public string ContentType { get { return _ContentType;}}
    internal string _ContentType;
    
    public string ContentEncoding { get { return _ContentEncoding;}}
    internal string _ContentEncoding;
    
    public string ContentLanguage { get { return _ContentLanguage;}}
    internal string _ContentLanguage;
    
    public string CacheControl { get { return _CacheControl;}}
    internal string _CacheControl;
    
    public string LastModified { get { return _LastModified;}}
    internal string _LastModified;
    
    /// <summary>
    /// Set by the firing method from the client's charset; the empty default stays only if an
    /// instance is created elsewhere.
    /// </summary>
    internal String Charset = "";
  }
      
  public class BlobBlockListEventArgs : EventArgs {
    
    public string Id { get { return _Id;}}
    internal string _Id;
    
    public int BlockType { get { return _BlockType;}}
    internal int _BlockType;
    
    public int Size { get { return _Size;}}
    internal int _Size;
    
    internal String Charset = "";
  }
      
  public class BlobConnectedEventArgs : EventArgs {
    
    public int StatusCode { get { return _StatusCode;}}
    internal int _StatusCode;
    
    public string Description { get { return _Description;}}
    internal string _Description;
    
    internal String Charset = "";
  }
      
  public class BlobContainerListEventArgs : EventArgs {
    
    public string Name { get { return _Name;}}
    internal string _Name;
    
    public string ETag { get { return _ETag;}}
    internal string _ETag;
    
    public string URL { get { return _URL;}}
    internal string _URL;
    
    public string LastModified { get { return _LastModified;}}
    internal string _LastModified;
    
    internal String Charset = "";
  }
      
  public class BlobDisconnectedEventArgs : EventArgs {
    
    public int StatusCode { get { return _StatusCode;}}
    internal int _StatusCode;
    
    public string Description { get { return _Description;}}
    internal string _Description;
    
    internal String Charset = "";
  }
      
  public class BlobEndTransferEventArgs : EventArgs {
    
    public int Direction { get { return _Direction;}}
    internal int _Direction;
    
    internal String Charset = "";
  }
      
  public class BlobErrorEventArgs : EventArgs {
    
    public int ErrorCode { get { return _ErrorCode;}}
    internal int _ErrorCode;
    
    public string Description { get { return _Description;}}
    internal string _Description;
    
    internal String Charset = "";
  }
      
  public class BlobHeaderEventArgs : EventArgs {
    
    public string Field { get { return _Field;}}
    internal string _Field;
    
    public string Value { get { return _Value;}}
    internal string _Value;
    
    internal String Charset = "";
  }
      
  public class BlobMetadataEventArgs : EventArgs {
    
    public string ObjectName { get { return _ObjectName;}}
    internal string _ObjectName;
    
    public string Name { get { return _Name;}}
    internal string _Name;
    
    public string Value { get { return _Value;}}
    internal string _Value;
    
    internal String Charset = "";
  }
      
  public class BlobPrefixListEventArgs : EventArgs {
    
    public string Prefix { get { return _Prefix;}}
    internal string _Prefix;
    
    public string OtherData { get { return _OtherData;}}
    internal string _OtherData;
    
    internal String Charset = "";
  }
      
  public class BlobSSLServerAuthenticationEventArgs : EventArgs {
    
    public byte[] CertEncodedB { get { return _CertEncodedB;}}
    internal byte[] _CertEncodedB;
    /// <summary>
    /// Decoded from the raw bytes with Charset each time it is read, so it always reflects
    /// CertEncodedB.
    /// </summary>
    public string CertEncoded { get { return TextCodec.Bytes2String(_CertEncodedB, Charset);}}
    
    public string CertSubject { get { return _CertSubject;}}
    internal string _CertSubject;
    
    public string CertIssuer { get { return _CertIssuer;}}
    internal string _CertIssuer;
    
    public string Status { get { return _Status;}}
    internal string _Status;
    
    internal bool _Accept;
    /// <summary>
    /// The only writable member among the event-argument classes; FireSSLServerAuthentication reads
    /// it back after the handler returns.
    /// </summary>
    public bool Accept { get { return _Accept;} set { _Accept = value; }}

    internal String Charset = "";
  }
      
  public class BlobSSLStatusEventArgs : EventArgs {
    
    public string Message { get { return _Message;}}
    internal string _Message;
    
    internal String Charset = "";
  }
      
  public class BlobStartTransferEventArgs : EventArgs {
    
    public int Direction { get { return _Direction;}}
    internal int _Direction;
    
    internal String Charset = "";
  }
      
  public class BlobStatusEventArgs : EventArgs {
    
    public string HTTPVersion { get { return _HTTPVersion;}}
    internal string _HTTPVersion;
    
    public int StatusCode { get { return _StatusCode;}}
    internal int _StatusCode;
    
    public string Description { get { return _Description;}}
    internal string _Description;
    
    internal String Charset = "";
  }
      
  public class BlobTransferEventArgs : EventArgs {
    
    public int Direction { get { return _Direction;}}
    internal int _Direction;
    
    public long BytesTransferred { get { return _BytesTransferred;}}
    internal long _BytesTransferred;
    
    public int PercentDone { get { return _PercentDone;}}
    internal int _PercentDone;
    
    public byte[] TextB { get { return _TextB;}}
    internal byte[] _TextB;
    /// <summary>
    /// Decoded from TextB with Charset on each read, so the result follows the client charset
    /// captured when the event was fired.
    /// </summary>
    public string Text { get { return TextCodec.Bytes2String(_TextB, Charset);}}
    

    internal String Charset = "";
  }
  #endregion

}
