/*
 * Wraps a QueueClient in a designer-friendly Component: Azure queue settings become properties,
 * queue operations become methods, and client callbacks become .NET events. Most properties and
 * every public method forward to the single obj instance and turn a StorageException into
 * InAzureQueueException or InAzureException. Each public method first runs a one-time runtime-key
 * check guarded by rtk_pass. The hidden Fire methods build event args, stamp them with the
 * client's charset, and raise the event either directly or through the InvokeThrough control while
 * holding syncObj. A handler that throws becomes a StorageException with code -1, which goes to
 * OnError and then back to the client's FireError.
 */
using System;
using System.Collections;
using App.Caching.Responses;

namespace nsoftware.InAzure {
	/// <summary>    /// The Queue component is used to send queue messages to an Azure storage account.    /// </summary>
	[System.ComponentModel.LicenseProviderAttribute(typeof(QueueExtraValues))]
	[System.ComponentModel.DefaultEvent("OnTransfer")]
	public class Queue : System.ComponentModel.Component, IQueueEvents
	{

		/// <summary>
		/// The QueueClient that nearly all properties and methods delegate to. It is created in the
		/// constructor with this component and syncObj, and disposed in MyDispose. Some members
		/// reach it through casts to SharedKeyRequest, BaseTransport, ClientBase or
		/// ConfigurationProvider.
		/// </summary>
		private QueueClient obj;
		/// <summary>
		/// Lock object shared with the client at construction and held while an event is marshaled
		/// through invoker. It is assigned only in the constructor, so changing SyncRoot later does
		/// not change what the Fire methods lock.
		/// </summary>
		private object syncObj;
		/// <summary>
		/// Becomes true once a runtime key check succeeds or licensing is switched off. Every
		/// public method tests it and runs ValidateRuntimeKey with rtk the first time it is still
		/// false.
		/// </summary>
		private bool rtk_pass = false;
		/// <summary>
		/// Static, so every instance passes the same object to LockContext and UnlockContext.
		/// UnlockContext only releases a lock taken with the identical object.
		/// </summary>
		private static readonly object licenseManagerLock = new object();

		/// <summary>
		/// Chains to the (container, rtk) constructor with nulls. With no key, licensing falls to
		/// the LicenseManager branches below.
		/// </summary>
		public Queue() : this((System.ComponentModel.IContainer)null, (string)null)
		{
		}

		/// <summary>
		/// A non-null key here takes the runtime key branch of the main constructor, so a bad key
		/// fails construction.
		/// </summary>
		public Queue(string rtk) : this((System.ComponentModel.IContainer)null, rtk)
		{
		}

		/// <summary>
		/// Lets a designer container own the component while licensing still uses the
		/// LicenseManager branches.
		/// </summary>
		public Queue(System.ComponentModel.IContainer container) : this(container, (string)null)
		{
		}

		public Queue(System.ComponentModel.IContainer container, string rtk)
		{
		  // Adding to the container first means the container disposes this component along with
		  // itself, which runs MyDispose through Dispose.
		  if (container != null)
		  {
		    container.Add(this);
		  }
		  // A StorageException thrown while the defaults are applied is swallowed, so construction
		  // still reaches the license step. Any other exception leaves the constructor.
		  try
		  {
		    // syncObj must exist before the client is built, because the client receives it.
		    syncObj = new object();
		    // Because the client is created before any license check runs, MyDispose can dispose
		    // obj even when licensing later fails.
		    obj = new QueueClient(this, syncObj);
		    ((SharedKeyRequest)obj).SetAccessKey("");
		    ((SharedKeyRequest)obj).SetAccountName("");
		    // Starting values are: redirects off, an empty queue name, Timeout 60 and
		    // VisibilityTimeout 0. The last three match the DefaultValue attributes on those
		    // properties, so the designer sees them as unchanged.
		    obj.SetFollowRedirects(0);
		    obj.SetQueueName("");
		    obj.SetTimeout(60);
		    obj.SetVisibilityTimeout(0);
		  }
		  catch (StorageException)
		  {
		  }

		  // License checks take one of four paths, tested in order: checks switched off, an
		  // explicit key, the HTTP-context runtime path, and the plain LicenseManager path. Only
		  // the first two set rtk_pass here.
		  if (ConfigurationProvider.IsLicenseCheckDisabled())
		  {
		    // When checks are off, every public method skips ValidateRuntimeKey for the life of
		    // this instance.
		    rtk_pass = true;
		  }
		  else if (rtk != null)
		  {
		    // The key is stored before validation so RuntimeLicense can report it. If
		    // ValidateRuntimeKey throws, the exception leaves the constructor and rtk_pass stays
		    // false.
		    this.rtk = rtk;
		    LicenseStore.ValidateRuntimeKey(12, typeof(Queue), rtk);
		    rtk_pass = true;
		  }
		  else if (GetHttpContext() != null && System.ComponentModel.LicenseManager.CurrentContext.UsageMode == System.ComponentModel.LicenseUsageMode.Runtime)
		  {
		    // This branch swaps LicenseManager.CurrentContext, which is process-wide. Locking on
		    // the LicenseManager type serializes it with any other code that locks the same type.
		    lock (typeof(System.ComponentModel.LicenseManager))
		    {
		      // Kept so the finally block can put the caller's license context back.
		      System.ComponentModel.LicenseContext previousContext = System.ComponentModel.LicenseManager.CurrentContext;
		      try
		      {
		        // A RuntimeLicenseContext is installed for the duration of Validate, and
		        // LockContext then blocks other changes to the context until it is unlocked.
		        System.ComponentModel.LicenseManager.CurrentContext = new RuntimeLicenseContext();
		        System.ComponentModel.LicenseManager.LockContext(licenseManagerLock);
		        // Any failure here is swallowed and the returned License is dropped. lob and
		        // rtk_pass are left unset, so the first method call still validates rtk, which is
		        // null on this path.
		        System.ComponentModel.LicenseManager.Validate(typeof(Queue), this);
		      }
		      catch (Exception)
		      {
		      }
		      finally
		      {
		        // Unlock must come before the context is restored, because LicenseManager will not
		        // change CurrentContext while it is locked. Being in finally, both steps run even
		        // if Validate threw.
		        System.ComponentModel.LicenseManager.UnlockContext(licenseManagerLock);
		        System.ComponentModel.LicenseManager.CurrentContext = previousContext;
		      }
		    }
		  }
		  else
		  {
		    // Design-time or desktop path. A failed Validate throws out of the constructor. On
		    // success the License is kept in lob until MyDispose releases it, and rtk_pass stays
		    // false.
		    lob = System.ComponentModel.LicenseManager.Validate(typeof(Queue), this);
		  }
		}

		private static object GetHttpContextBase()
		{
      return null;
		}

		/// <summary>
		/// Any exception raised while looking up the HTTP context is read as no context, which
		/// sends the constructor to the plain LicenseManager path.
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
    /// Runtime key given to ValidateRuntimeKey. It may be null when no key was passed to the
    /// constructor or set through RuntimeLicense.
    /// </summary>
    private string rtk;

		/// <summary>    /// Runtime license key (derived automatically from the development license).    /// </summary>
		[System.ComponentModel.Category("Queue")]
    [System.ComponentModel.Description("Runtime license key (derived automatically from the development license).")]
    [System.ComponentModel.DefaultValue("")]
    [System.ComponentModel.Browsable(false)]
    [System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Content)]
    public string RuntimeLicense {
      get {
        // A non-empty stored key is returned as is. Only a null or empty one makes the getter ask
        // LicenseStore to derive one.
        if (rtk != null && rtk.Length > 0) return rtk;
        try
        {
          int keyState = 0;
          // The state written into keyState is not used here. If GetRuntimeKey throws, rtk keeps
          // its previous null or empty value.
          rtk = LicenseStore.GetRuntimeKey(12, typeof(Queue), ref keyState);
        }
        catch (Exception)
        {
        }
        // Callers never see null: an underived key reads as "".
        return rtk == null ? "" : rtk;
      }
      set {
        // Null and empty values are ignored, so the stored key survives. "-" first passes this
        // test and is stored, then the next line clears it. Example: after setting "-", rtk is
        // null and the next read derives a key again.
        if (value != null && value.Length > 0) rtk = value;
        // Changing the key here leaves rtk_pass alone. Once a check has passed, a new key is not
        // validated again.
        if (value == "-") rtk = null;
      }
    }

		/// <summary>
		/// License returned by LicenseManager.Validate on the plain path. It is null on every other
		/// path.
		/// </summary>
		private System.ComponentModel.License lob;

		/// <summary>
		/// Releases the License first, then the client. lob is nulled so a second call does not
		/// dispose it twice.
		/// </summary>
		private void MyDispose()
		{
      if (lob != null)
      {
        lob.Dispose();
        lob = null;
      }
      // obj is null only when the QueueClient constructor itself threw the swallowed
      // StorageException.
      if (obj != null) obj.Dispose();
		}

		protected override void Dispose(bool disposing)
		{
      // MyDispose runs first. The finally block makes sure the Component base still disposes even
      // if releasing the license or the client throws.
      try
      {
        MyDispose();
      }
      finally
      {
        base.Dispose(disposing);
      }
		}

		/// <summary>    /// Information about the component.  Click to visit the product web page.    /// </summary>
		[System.ComponentModel.DefaultValue("Azure Integrator V2 - www.nsoftware.example")]
    [System.ComponentModel.Editor(typeof(AboutQueueTypeEditor), typeof(System.Drawing.Design.UITypeEditor))]
    [System.ComponentModel.ParenthesizePropertyName(true)]
    [System.ComponentModel.Description("Information about the component. Click to visit the product web page.")]
    public string About
    {
      get {
        // Returns a fixed build string no matter what was assigned.
        return "Azure Integrator V2 [Build 5050]";
      }
      // Deliberately empty, so a designer can assign the DefaultValue without error and the read
      // value never changes.
      set {
      }
    }

	/// <summary>    /// Fired immediately after a connection completes (or fails).    /// </summary>
		public delegate void OnConnectedHandler(object sender, QueueConnectedEventArgs e);
		/// <summary>
		/// Raised from FireConnected with the status code and description it receives.
		/// </summary>
		[System.ComponentModel.Description("Fired immediately after a connection completes (or fails).")]
    public event OnConnectedHandler OnConnected;

		/// <summary>    /// Fired when a connection is closed.    /// </summary>
		public delegate void OnDisconnectedHandler(object sender, QueueDisconnectedEventArgs e);
		/// <summary>
		/// Raised from FireDisconnected. Uses the same args shape as OnConnected.
		/// </summary>
		[System.ComponentModel.Description("Fired when a connection is closed.")]
    public event OnDisconnectedHandler OnDisconnected;

		/// <summary>    /// Fired when a document finishes transferring.    /// </summary>
		public delegate void OnEndTransferHandler(object sender, QueueEndTransferEventArgs e);
		/// <summary>
		/// Raised from FireEndTransfer with the integer direction passed in.
		/// </summary>
		[System.ComponentModel.Description("Fired when a document finishes transferring.")]
    public event OnEndTransferHandler OnEndTransfer;

		/// <summary>    /// Information about errors during data delivery.    /// </summary>
		public delegate void OnErrorHandler(object sender, QueueErrorEventArgs e);
		/// <summary>
		/// Raised both from FireError and directly by every other Fire method when its own handler
		/// throws.
		/// </summary>
		[System.ComponentModel.Description("Information about errors during data delivery.")]
    public event OnErrorHandler OnError;

		/// <summary>    /// Fired every time a header line comes in.    /// </summary>
		public delegate void OnHeaderHandler(object sender, QueueHeaderEventArgs e);
		[System.ComponentModel.Description("Fired every time a header line comes in.")]
    public event OnHeaderHandler OnHeader;

		/// <summary>    /// Fired for every message when ListMessages or PeekMessages is called.    /// </summary>
		public delegate void OnMessageHandler(object sender, QueueMessageEventArgs e);
		/// <summary>
		/// Raised once per message from FireMessage. The Id and PopReceipt it carries are the pair
		/// DeleteMessage takes.
		/// </summary>
		[System.ComponentModel.Description("Fired for every message when ListMessages or PeekMessages is called.")]
    public event OnMessageHandler OnMessage;

		/// <summary>    /// Fired for each name value pair in a queue's metadata when GetQueueMetadata or ListQueues is called.    /// </summary>
		public delegate void OnMetadataHandler(object sender, QueueMetadataEventArgs e);
		[System.ComponentModel.Description("Fired for each name value pair in a queue's metadata when GetQueueMetadata or ListQueues is called.")]
    public event OnMetadataHandler OnMetadata;

		/// <summary>    /// Fired for every queue when ListQueues is called.    /// </summary>
		public delegate void OnQueueListHandler(object sender, QueueQueueListEventArgs e);
		[System.ComponentModel.Description("Fired for every queue when ListQueues is called.")]
    public event OnQueueListHandler OnQueueList;

		/// <summary>    /// Fired after the server presents its certificate to the client.    /// </summary>
		public delegate void OnSSLServerAuthenticationHandler(object sender, QueueSSLServerAuthenticationEventArgs e);
		/// <summary>
		/// The only event whose handler can send a value back, through the Accept flag copied out
		/// in FireSSLServerAuthentication.
		/// </summary>
		[System.ComponentModel.Description("Fired after the server presents its certificate to the client.")]
    public event OnSSLServerAuthenticationHandler OnSSLServerAuthentication;

		/// <summary>    /// Shows the progress of the secure connection.    /// </summary>
		public delegate void OnSSLStatusHandler(object sender, QueueSSLStatusEventArgs e);
		[System.ComponentModel.Description("Shows the progress of the secure connection.")]
    public event OnSSLStatusHandler OnSSLStatus;

		/// <summary>    /// Fired when a document starts transferring (after the headers).    /// </summary>
		public delegate void OnStartTransferHandler(object sender, QueueStartTransferEventArgs e);
		[System.ComponentModel.Description("Fired when a document starts transferring (after the headers).")]
    public event OnStartTransferHandler OnStartTransfer;

		/// <summary>    /// Fired when the HTTP status line is received from the server.    /// </summary>
		public delegate void OnStatusHandler(object sender, QueueStatusEventArgs e);
		[System.ComponentModel.Description("Fired when the HTTP status line is received from the server.")]
    public event OnStatusHandler OnStatus;

		/// <summary>    /// Fired while a document transfers (delivers document).    /// </summary>
		public delegate void OnTransferHandler(object sender, QueueTransferEventArgs e);
		/// <summary>
		/// Raised from FireTransfer with the direction, byte count, percentage and raw bytes passed
		/// in.
		/// </summary>
		[System.ComponentModel.Description("Fired while a document transfers (delivers document).")]
    public event OnTransferHandler OnTransfer;

    /// <summary>
    /// Control used to marshal event calls. When it is null, handlers run on whichever thread
    /// called the Fire method.
    /// </summary>
    private System.Windows.Forms.Control invoker;

    /// <summary>
    /// Each Fire method checks InvokeRequired on this control. Only calls from a thread other than
    /// the control's go through BeginInvoke, and calls on the control's own thread run directly.
    /// </summary>
    [System.ComponentModel.Browsable(true),
    System.ComponentModel.Description("If set to a valid Control, all event calls are synchronized through it."),
    System.ComponentModel.DefaultValue(null)]
    public System.Windows.Forms.Control InvokeThrough {
      get
      {
        return this.invoker;
      }
      set
      {
        this.invoker = value;
      }
    }

    [System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden),
    System.ComponentModel.Description("Gets or sets an object that can be used to synchronize access to this component."),
    System.ComponentModel.Browsable(false)]
    public object SyncRoot
    {
      // Reads and writes the client's sync root. The syncObj field locked by the Fire methods is
      // set once in the constructor and does not follow this setter.
      get { return obj.GetSyncRoot(); }
      set { obj.SetSyncRoot(value); }
    }

    /// <summary>
    /// Pattern shared by every Fire method: build the args, stamp the client's charset, then call
    /// the handler, either directly or marshaled through invoker. If the handler throws, the
    /// exception is wrapped and reported instead of propagating.
    /// </summary>
    [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
    public void FireConnected(int statusCode, string description) {
      // With no subscriber, no args object is built and nothing is reported.
      if (OnConnected != null)
      {
    QueueConnectedEventArgs e = new QueueConnectedEventArgs();
    // Every args object takes the client's current charset, so string members decode the same way
    // across all events.
    e.Charset = obj.GetCharset();
    
    e._StatusCode = statusCode;
    e._Description = description;
    try
    {
      // Marshaling happens only when a control is set and the current thread is not its owner.
      // Otherwise the handler runs inline.
      if (invoker != null && invoker.InvokeRequired)
      {
        System.IAsyncResult r;
        lock (syncObj)
        {
          // syncObj is held from BeginInvoke until EndInvoke returns. The loop polls IsCompleted,
          // calling ThreadPacer.Wait with syncObj and 10 between checks.
          r = invoker.BeginInvoke(OnConnected, new object[] {this, e});
          while(!r.IsCompleted) ThreadPacer.Wait(syncObj, 10);
          // EndInvoke rethrows an exception thrown by the handler on the control's thread, so it
          // reaches the catch below just as a direct call would.
          invoker.EndInvoke(r);
        }
      }
      else
        OnConnected(this, e);
    }
    catch (Exception __ex) 
    {
      // The handler's exception becomes a StorageException with code -1 and its message behind a
      // fixed prefix. Example: a handler throwing with message "bad" gives description "External
      // application error: bad".
      StorageException ex = new StorageException(__ex, -1, "External application error: " + __ex.Message);
      if (OnError != null)
      {
        QueueErrorEventArgs err = new QueueErrorEventArgs();
        err._ErrorCode = ex.GetCode();
        err._Description = ex.GetDescription();
        // OnError is called here on the current thread, without invoker and outside the try, so an
        // exception from it leaves FireConnected.
        OnError(this, err); 
      }
      // The wrapped error is also handed to the client after OnError has run.
      obj.FireError(ex);
    }
  }
    }
		/// <summary>
		/// Same flow as FireConnected, carrying the status code and description of a closed
		/// connection.
		/// </summary>
		[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
    public void FireDisconnected(int statusCode, string description) {
      if (OnDisconnected != null)
      {
    QueueDisconnectedEventArgs e = new QueueDisconnectedEventArgs();
    e.Charset = obj.GetCharset();
    
    e._StatusCode = statusCode;
    e._Description = description;
    try
    {
      if (invoker != null && invoker.InvokeRequired)
      {
        System.IAsyncResult r;
        lock (syncObj)
        {
          r = invoker.BeginInvoke(OnDisconnected, new object[] {this, e});
          while(!r.IsCompleted) ThreadPacer.Wait(syncObj, 10);
          invoker.EndInvoke(r);
        }
      }
      else
        OnDisconnected(this, e);
    }
    catch (Exception __ex) 
    {
      StorageException ex = new StorageException(__ex, -1, "External application error: " + __ex.Message);
      if (OnError != null)
      {
        QueueErrorEventArgs err = new QueueErrorEventArgs();
        err._ErrorCode = ex.GetCode();
        err._Description = ex.GetDescription();
        // Called directly, as in FireConnected, before the client receives the same exception.
        OnError(this, err); 
      }
      obj.FireError(ex);
    }
  }
    }
		/// <summary>
		/// Same flow as FireConnected, with only the transfer direction in the args.
		/// </summary>
		[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
    public void FireEndTransfer(int direction) {
      if (OnEndTransfer != null)
      {
    QueueEndTransferEventArgs e = new QueueEndTransferEventArgs();
    e.Charset = obj.GetCharset();
    
    e._Direction = direction;
    try
    {
      if (invoker != null && invoker.InvokeRequired)
      {
        System.IAsyncResult r;
        lock (syncObj)
        {
          r = invoker.BeginInvoke(OnEndTransfer, new object[] {this, e});
          while(!r.IsCompleted) ThreadPacer.Wait(syncObj, 10);
          invoker.EndInvoke(r);
        }
      }
      else
        OnEndTransfer(this, e);
    }
    catch (Exception __ex) 
    {
      StorageException ex = new StorageException(__ex, -1, "External application error: " + __ex.Message);
      if (OnError != null)
      {
        QueueErrorEventArgs err = new QueueErrorEventArgs();
        err._ErrorCode = ex.GetCode();
        err._Description = ex.GetDescription();
        OnError(this, err); 
      }
      obj.FireError(ex);
    }
  }
    }
		/// <summary>
		/// Same flow as the other Fire methods, except that a throwing OnError handler is not
		/// reported back to OnError.
		/// </summary>
		[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
    public void FireError(int errorCode, string description) {
      if (OnError != null)
      {
    QueueErrorEventArgs e = new QueueErrorEventArgs();
    e.Charset = obj.GetCharset();
    
    e._ErrorCode = errorCode;
    e._Description = description;
    try
    {
      if (invoker != null && invoker.InvokeRequired)
      {
        System.IAsyncResult r;
        lock (syncObj)
        {
          r = invoker.BeginInvoke(OnError, new object[] {this, e});
          while(!r.IsCompleted) ThreadPacer.Wait(syncObj, 10);
          invoker.EndInvoke(r);
        }
      }
      else
        OnError(this, e);
    }
    catch (Exception __ex) 
    {
      // A failure inside the OnError handler goes only to the client's FireError, so the handler
      // that just failed is not called again with its own error.
      StorageException ex = new StorageException(__ex, -1, "External application error: " + __ex.Message);
      obj.FireError(ex); 
    }
  }
    }
		/// <summary>
		/// Same flow as FireConnected, once per header field and value pair.
		/// </summary>
		[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
    public void FireHeader(string field, string value) {
      if (OnHeader != null)
      {
    QueueHeaderEventArgs e = new QueueHeaderEventArgs();
    e.Charset = obj.GetCharset();
    
    e._Field = field;
    e._Value = value;
    try
    {
      if (invoker != null && invoker.InvokeRequired)
      {
        System.IAsyncResult r;
        lock (syncObj)
        {
          r = invoker.BeginInvoke(OnHeader, new object[] {this, e});
          while(!r.IsCompleted) ThreadPacer.Wait(syncObj, 10);
          invoker.EndInvoke(r);
        }
      }
      else
        OnHeader(this, e);
    }
    catch (Exception __ex) 
    {
      StorageException ex = new StorageException(__ex, -1, "External application error: " + __ex.Message);
      if (OnError != null)
      {
        QueueErrorEventArgs err = new QueueErrorEventArgs();
        err._ErrorCode = ex.GetCode();
        err._Description = ex.GetDescription();
        OnError(this, err); 
      }
      obj.FireError(ex);
    }
  }
    }
		/// <summary>
		/// Same flow as FireConnected. All message fields are copied into the args, with
		/// dequeueCount kept as an int and the times kept as strings.
		/// </summary>
		[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
    public void FireMessage(string id, string insertionTime, string expirationTime, string popReceipt, string timeNextVisible, int dequeueCount, string text) {
      if (OnMessage != null)
      {
    QueueMessageEventArgs e = new QueueMessageEventArgs();
    e.Charset = obj.GetCharset();
    
    e._Id = id;
    e._InsertionTime = insertionTime;
    e._ExpirationTime = expirationTime;
    e._PopReceipt = popReceipt;
    e._TimeNextVisible = timeNextVisible;
    e._DequeueCount = dequeueCount;
    e._Text = text;
    try
    {
      if (invoker != null && invoker.InvokeRequired)
      {
        System.IAsyncResult r;
        lock (syncObj)
        {
          r = invoker.BeginInvoke(OnMessage, new object[] {this, e});
          while(!r.IsCompleted) ThreadPacer.Wait(syncObj, 10);
          invoker.EndInvoke(r);
        }
      }
      else
        OnMessage(this, e);
    }
    catch (Exception __ex) 
    {
      StorageException ex = new StorageException(__ex, -1, "External application error: " + __ex.Message);
      if (OnError != null)
      {
        QueueErrorEventArgs err = new QueueErrorEventArgs();
        err._ErrorCode = ex.GetCode();
        err._Description = ex.GetDescription();
        OnError(this, err); 
      }
      obj.FireError(ex);
    }
  }
    }
		/// <summary>
		/// Same flow as FireConnected, once per metadata name and value pair.
		/// </summary>
		[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
    public void FireMetadata(string name, string value) {
      if (OnMetadata != null)
      {
    QueueMetadataEventArgs e = new QueueMetadataEventArgs();
    e.Charset = obj.GetCharset();
    
    e._Name = name;
    e._Value = value;
    try
    {
      if (invoker != null && invoker.InvokeRequired)
      {
        System.IAsyncResult r;
        lock (syncObj)
        {
          r = invoker.BeginInvoke(OnMetadata, new object[] {this, e});
          while(!r.IsCompleted) ThreadPacer.Wait(syncObj, 10);
          invoker.EndInvoke(r);
        }
      }
      else
        OnMetadata(this, e);
    }
    catch (Exception __ex) 
    {
      StorageException ex = new StorageException(__ex, -1, "External application error: " + __ex.Message);
      if (OnError != null)
      {
        QueueErrorEventArgs err = new QueueErrorEventArgs();
        err._ErrorCode = ex.GetCode();
        err._Description = ex.GetDescription();
        OnError(this, err); 
      }
      obj.FireError(ex);
    }
  }
    }
		/// <summary>
		/// Same flow as FireConnected, once per queue name and URL.
		/// </summary>
		[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
    public void FireQueueList(string name, string URL) {
      if (OnQueueList != null)
      {
    QueueQueueListEventArgs e = new QueueQueueListEventArgs();
    e.Charset = obj.GetCharset();
    
    e._Name = name;
    e._URL = URL;
    try
    {
      if (invoker != null && invoker.InvokeRequired)
      {
        System.IAsyncResult r;
        lock (syncObj)
        {
          r = invoker.BeginInvoke(OnQueueList, new object[] {this, e});
          while(!r.IsCompleted) ThreadPacer.Wait(syncObj, 10);
          invoker.EndInvoke(r);
        }
      }
      else
        OnQueueList(this, e);
    }
    catch (Exception __ex) 
    {
      StorageException ex = new StorageException(__ex, -1, "External application error: " + __ex.Message);
      if (OnError != null)
      {
        QueueErrorEventArgs err = new QueueErrorEventArgs();
        err._ErrorCode = ex.GetCode();
        err._Description = ex.GetDescription();
        OnError(this, err); 
      }
      obj.FireError(ex);
    }
  }
    }
		/// <summary>
		/// accept is a one-element array used as an in/out flag. The handler sees accept[0] as
		/// e.Accept, and whatever it leaves there is written back for the caller.
		/// </summary>
		[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
    public void FireSSLServerAuthentication(byte[] certEncoded, string certSubject, string certIssuer, string status, bool[] accept) {
      if (OnSSLServerAuthentication != null)
      {
    QueueSSLServerAuthenticationEventArgs e = new QueueSSLServerAuthenticationEventArgs();
    e.Charset = obj.GetCharset();
    
    e._CertEncodedB = certEncoded;
    e._CertSubject = certSubject;
    e._CertIssuer = certIssuer;
    e._Status = status;
    // The flag is read before the try, so a null or empty accept array throws here, outside the
    // error reporting below.
    e._Accept = accept[0];
    try
    {
      if ((invoker != null) && invoker.InvokeRequired)
      {
        System.IAsyncResult r;
        lock (syncObj)
        {
          r = invoker.BeginInvoke(OnSSLServerAuthentication, new object[] {this, e});
          while(!r.IsCompleted) ThreadPacer.Wait(syncObj, 10);
          invoker.EndInvoke(r);
        }
      }
      else
        OnSSLServerAuthentication(this, e);
    }
    catch (Exception __ex) 
    {
      StorageException ex = new StorageException(__ex, -1, "External application error: " + __ex.Message);
      if (OnError != null)
      {
        QueueErrorEventArgs err = new QueueErrorEventArgs();
        err._ErrorCode = ex.GetCode();
        err._Description = ex.GetDescription();
        OnError(this, err); 
      }
      obj.FireError(ex);
    }
    // The write-back runs after the catch, so even when the handler throws, accept[0] gets
    // whatever Accept held at that moment.
    accept[0] = e._Accept;
    }
  }
		/// <summary>
		/// Same flow as FireConnected, carrying one progress message string.
		/// </summary>
		[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
    public void FireSSLStatus(string message) {
      if (OnSSLStatus != null)
      {
    QueueSSLStatusEventArgs e = new QueueSSLStatusEventArgs();
    e.Charset = obj.GetCharset();
    
    e._Message = message;
    try
    {
      if (invoker != null && invoker.InvokeRequired)
      {
        System.IAsyncResult r;
        lock (syncObj)
        {
          r = invoker.BeginInvoke(OnSSLStatus, new object[] {this, e});
          while(!r.IsCompleted) ThreadPacer.Wait(syncObj, 10);
          invoker.EndInvoke(r);
        }
      }
      else
        OnSSLStatus(this, e);
    }
    catch (Exception __ex) 
    {
      StorageException ex = new StorageException(__ex, -1, "External application error: " + __ex.Message);
      if (OnError != null)
      {
        QueueErrorEventArgs err = new QueueErrorEventArgs();
        err._ErrorCode = ex.GetCode();
        err._Description = ex.GetDescription();
        OnError(this, err); 
      }
      obj.FireError(ex);
    }
  }
    }
		/// <summary>
		/// Same flow as FireConnected, with only the transfer direction in the args.
		/// </summary>
		[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
    public void FireStartTransfer(int direction) {
      if (OnStartTransfer != null)
      {
    QueueStartTransferEventArgs e = new QueueStartTransferEventArgs();
    e.Charset = obj.GetCharset();
    
    e._Direction = direction;
    try
    {
      if (invoker != null && invoker.InvokeRequired)
      {
        System.IAsyncResult r;
        lock (syncObj)
        {
          r = invoker.BeginInvoke(OnStartTransfer, new object[] {this, e});
          while(!r.IsCompleted) ThreadPacer.Wait(syncObj, 10);
          invoker.EndInvoke(r);
        }
      }
      else
        OnStartTransfer(this, e);
    }
    catch (Exception __ex) 
    {
      StorageException ex = new StorageException(__ex, -1, "External application error: " + __ex.Message);
      if (OnError != null)
      {
        QueueErrorEventArgs err = new QueueErrorEventArgs();
        err._ErrorCode = ex.GetCode();
        err._Description = ex.GetDescription();
        OnError(this, err); 
      }
      obj.FireError(ex);
    }
  }
    }
		/// <summary>
		/// Same flow as FireConnected, carrying the HTTP version, status code and description from
		/// the status line.
		/// </summary>
		[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
    public void FireStatus(string HTTPVersion, int statusCode, string description) {
      if (OnStatus != null)
      {
    QueueStatusEventArgs e = new QueueStatusEventArgs();
    e.Charset = obj.GetCharset();
    
    e._HTTPVersion = HTTPVersion;
    e._StatusCode = statusCode;
    e._Description = description;
    try
    {
      if (invoker != null && invoker.InvokeRequired)
      {
        System.IAsyncResult r;
        lock (syncObj)
        {
          r = invoker.BeginInvoke(OnStatus, new object[] {this, e});
          while(!r.IsCompleted) ThreadPacer.Wait(syncObj, 10);
          invoker.EndInvoke(r);
        }
      }
      else
        OnStatus(this, e);
    }
    catch (Exception __ex) 
    {
      StorageException ex = new StorageException(__ex, -1, "External application error: " + __ex.Message);
      if (OnError != null)
      {
        QueueErrorEventArgs err = new QueueErrorEventArgs();
        err._ErrorCode = ex.GetCode();
        err._Description = ex.GetDescription();
        OnError(this, err); 
      }
      obj.FireError(ex);
    }
  }
    }
		/// <summary>
		/// Same flow as FireConnected. The byte array is stored in _TextB as given, and the count
		/// is a long while the percentage is an int.
		/// </summary>
		[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
    public void FireTransfer(int direction, long bytesTransferred, int percentDone, byte[] text) {
      if (OnTransfer != null)
      {
    QueueTransferEventArgs e = new QueueTransferEventArgs();
    e.Charset = obj.GetCharset();
    
    e._Direction = direction;
    e._BytesTransferred = bytesTransferred;
    e._PercentDone = percentDone;
    e._TextB = text;
    try
    {
      if (invoker != null && invoker.InvokeRequired)
      {
        System.IAsyncResult r;
        lock (syncObj)
        {
          r = invoker.BeginInvoke(OnTransfer, new object[] {this, e});
          while(!r.IsCompleted) ThreadPacer.Wait(syncObj, 10);
          invoker.EndInvoke(r);
        }
      }
      else
        OnTransfer(this, e);
    }
    catch (Exception __ex) 
    {
      StorageException ex = new StorageException(__ex, -1, "External application error: " + __ex.Message);
      if (OnError != null)
      {
        QueueErrorEventArgs err = new QueueErrorEventArgs();
        err._ErrorCode = ex.GetCode();
        err._Description = ex.GetDescription();
        OnError(this, err); 
      }
      obj.FireError(ex);
    }
  }
    }
		

		#region Properties
	/// <summary>    /// A set of properties related to firewall access.    /// </summary>
		[System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Content),
    System.ComponentModel.Browsable(true),
    System.ComponentModel.Category("Queue"),
    System.ComponentModel.Description("A set of properties related to firewall access.")]
    public  Firewall Firewall
    {
      // Each read builds a new Firewall wrapper around the client's settings, or returns null when
      // the client has none. Reads therefore do not return the same object twice.
      get {
        try
        {
          FirewallSettings objRetVal = obj.GetFirewall();
          return objRetVal == null ? null : new Firewall(objRetVal);
        }
        catch (StorageException ex)
        {
          throw new InAzureQueueException(ex);
        }
      }
      set {
        try
        {
          // The wrapper is unwrapped back to client settings, and null passes through as null.
          obj.SetFirewall(value == null ? null : value.Unwrap());
        }
        catch (StorageException ex)
        {
          throw new InAzureQueueException(ex);
        }
      }
    }
		[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
    private bool ShouldSerializeFirewall()
    {
      // Designer serialization writes Firewall only when the getter returns non-null. This calls
      // the getter, so it can throw InAzureQueueException.
      return (!(this.Firewall == null));
    }

		
		/// <summary>    /// The list of messages returned by a call to ListMessages or PeekMessages.    /// </summary>
		[System.ComponentModel.Browsable(false),
    System.ComponentModel.Category("Queue"),
    System.ComponentModel.Description("The list of messages returned by a call to ListMessages or PeekMessages."),
    System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Visible)]
    public  AzureMessageList Messages
    {
      get {
        try
        {
          // Builds a fresh list wrapper over the client's messages on every read. Like the other
          // list properties, it maps failures to InAzureException, not InAzureQueueException.
          return new AzureMessageList(obj.GetMessages(), true);
        }
        catch (StorageException ex)
        {
          throw new InAzureException(ex);
        }
      }
    }

		
		/// <summary>    /// Returns a name-value pair list associated with the queue as metadata.    /// </summary>
		[System.ComponentModel.Browsable(false),
    System.ComponentModel.Category("Queue"),
    System.ComponentModel.Description("Returns a name-value pair list associated with the queue as metadata."),
    System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Visible)]
    public  AzureMetadataList Metadata
    {
      get {
        try
        {
          // Fresh wrapper over the client's metadata on each read. It reflects what the client
          // holds after its last call.
          return new AzureMetadataList(obj.GetMetadata(), true);
        }
        catch (StorageException ex)
        {
          throw new InAzureException(ex);
        }
      }
    }

		
		/// <summary>    /// Collection of headers returned from the last request.    /// </summary>
		[System.ComponentModel.Browsable(false),
    System.ComponentModel.Category("Queue"),
    System.ComponentModel.Description("Collection of headers returned from the last request."),
    System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Visible)]
    public  HeaderList ParsedHeaders
    {
      get {
        try
        {
          // Read through BaseTransport and wrapped anew each time. It holds the headers of the
          // last request only.
          return new HeaderList(((BaseTransport)obj).GetParsedHeaders(), true);
        }
        catch (StorageException ex)
        {
          throw new InAzureException(ex);
        }
      }
    }

		
		/// <summary>    /// A set of properties related to proxy access.    /// </summary>
		[System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Content),
    System.ComponentModel.Browsable(true),
    System.ComponentModel.Category("Queue"),
    System.ComponentModel.Description("A set of properties related to proxy access.")]
    public  Proxy Proxy
    {
      get {
        try
        {
          // Same wrap-on-read, unwrap-on-write handling as Firewall, read through the
          // BaseTransport cast.
          ProxySettings objRetVal = ((BaseTransport)obj).GetProxy();
          return objRetVal == null ? null : new Proxy(objRetVal);
        }
        catch (StorageException ex)
        {
          throw new InAzureQueueException(ex);
        }
      }
      set {
        try
        {
          obj.SetProxy(value == null ? null : value.Unwrap());
        }
        catch (StorageException ex)
        {
          throw new InAzureQueueException(ex);
        }
      }
    }
		[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
    private bool ShouldSerializeProxy()
    {
      // Proxy is serialized only when non-null, and the check runs the getter.
      return (!(this.Proxy == null));
    }

		
		/// <summary>    /// The list of queues returned by a call to ListQueues.    /// </summary>
		[System.ComponentModel.Browsable(false),
    System.ComponentModel.Category("Queue"),
    System.ComponentModel.Description("The list of queues returned by a call to ListQueues."),
    System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Visible)]
    public  AzureQueueList Queues
    {
      get {
        try
        {
          // Fresh wrapper over the queues the client collected, rebuilt on every read.
          return new AzureQueueList(obj.GetQueues(), true);
        }
        catch (StorageException ex)
        {
          throw new InAzureException(ex);
        }
      }
    }

		
		/// <summary>    /// Instructs the component to unconditionally accept the server certificate that matches the supplied certificate.    /// </summary>
		[System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Content),
    System.ComponentModel.Browsable(true),
    System.ComponentModel.Editor(typeof(CertificateUITypeEditor), typeof(System.Drawing.Design.UITypeEditor)),
    System.ComponentModel.Category("Queue"),
    System.ComponentModel.Description("Instructs the component to unconditionally accept the server certificate that matches the supplied certificate.")]
    public  Certificate SSLAcceptServerCert
    {
      get {
        try
        {
          // Wraps the client's accepted certificate in a new Certificate on each read, or returns
          // null when none is set.
          Certificate2 objRetVal = obj.GetSSLAcceptServerCert();
          return objRetVal == null ? null : new Certificate(objRetVal);
        }
        catch (StorageException ex)
        {
          throw new InAzureQueueException(ex);
        }
      }
      set {
        try
        {
          // Unwraps to the client's certificate type, and null passes through.
          obj.SetSSLAcceptServerCert(value == null ? null : value.Unwrap());
        }
        catch (StorageException ex)
        {
          throw new InAzureQueueException(ex);
        }
      }
    }
		[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
    private bool ShouldSerializeSSLAcceptServerCert()
    {
      // Serialized only when a certificate is set.
      return (!(this.SSLAcceptServerCert == null));
    }

		
		/// <summary>    /// The certificate to be used during SSL negotiation.    /// </summary>
		[System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Content),
    System.ComponentModel.Browsable(true),
    System.ComponentModel.Editor(typeof(CertificateUITypeEditor), typeof(System.Drawing.Design.UITypeEditor)),
    System.ComponentModel.Category("Queue"),
    System.ComponentModel.Description("The certificate to be used during SSL negotiation.")]
    public  Certificate SSLCert
    {
      get {
        try
        {
          // Same wrapping as SSLAcceptServerCert, applied to the local certificate used during
          // negotiation.
          Certificate2 objRetVal = obj.GetSSLCert();
          return objRetVal == null ? null : new Certificate(objRetVal);
        }
        catch (StorageException ex)
        {
          throw new InAzureQueueException(ex);
        }
      }
      set {
        try
        {
          obj.SetSSLCert(value == null ? null : value.Unwrap());
        }
        catch (StorageException ex)
        {
          throw new InAzureQueueException(ex);
        }
      }
    }
		[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
    private bool ShouldSerializeSSLCert()
    {
      // Serialized only when a certificate is set.
      return (!(SSLCert == null));
    }

		
		/// <summary>    /// The server certificate for the last established connection.    /// </summary>
		[System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Content),
    System.ComponentModel.Browsable(true),
    System.ComponentModel.Category("Queue"),
    System.ComponentModel.ReadOnly(true),
    System.ComponentModel.Description("The server certificate for the last established connection.")]
    public  Certificate SSLServerCert
    {
      get {
        try
        {
          // Read-only. It wraps whatever certificate the client recorded from the last connection.
          Certificate2 objRetVal = obj.GetSSLServerCert();
          return objRetVal == null ? null : new Certificate(objRetVal);
        }
        catch (StorageException ex)
        {
          throw new InAzureQueueException(ex);
        }
      }
    }
		[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
    private bool ShouldSerializeSSLServerCert()
    {
      // Always false, so the designer never writes this connection-time value into generated code.
      return false;
    }

		
		/// <summary>    /// The Windows Azure access key.    /// </summary>
		[System.ComponentModel.Browsable(true),
    System.ComponentModel.DefaultValue(""),
    System.ComponentModel.Category("Queue"),
    System.ComponentModel.Description("The Windows Azure access key.")]
    public  string AccessKey
    {
      get {
        try
        {
          // Read through the SharedKeyRequest cast. The constructor starts it as "", which matches
          // its DefaultValue.
          return ((SharedKeyRequest)obj).GetAccessKey();
        }
        catch (StorageException ex)
        {
          throw new InAzureQueueException(ex);
        }
      }
      set {
        try
        {
          ((SharedKeyRequest)obj).SetAccessKey(value);
        }
        catch (StorageException ex)
        {
          throw new InAzureQueueException(ex);
        }
      }
    }

		
		/// <summary>    /// The Windows Azure storage account name.    /// </summary>
		[System.ComponentModel.Browsable(true),
    System.ComponentModel.Category("Queue"),
    System.ComponentModel.Description("The Windows Azure storage account name."),
    System.ComponentModel.DefaultValue("")]
    public  string Account
    {
      get {
        try
        {
          // Also read through SharedKeyRequest, with "" as the starting value set in the
          // constructor.
          return ((SharedKeyRequest)obj).GetAccountName();
        }
        catch (StorageException ex)
        {
          throw new InAzureQueueException(ex);
        }
      }
      set {
        try
        {
          ((SharedKeyRequest)obj).SetAccountName(value);
        }
        catch (StorageException ex)
        {
          throw new InAzureQueueException(ex);
        }
      }
    }
		
		/// <summary>    /// The approximate number of messages in the queue.    /// </summary>
		[System.ComponentModel.Browsable(false),
    System.ComponentModel.DefaultValue(0),
    System.ComponentModel.Category("Queue"),
    System.ComponentModel.ReadOnly(true),
    System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden),
    System.ComponentModel.Description("The approximate number of messages in the queue.")]
    public  int ApproximateMessageCount
    {
      get {
        try
        {
          // Read-only pass-through to the client's count. The getter does not contact the server
          // itself.
          return obj.GetApproximateMessageCount();
        }
        catch (StorageException ex)
        {
          throw new InAzureQueueException(ex);
        }
      }
    }

		
		/// <summary>    /// Shows whether the component is connected.    /// </summary>
		[System.ComponentModel.Browsable(false),
    System.ComponentModel.DefaultValue(false),
    System.ComponentModel.Category("Queue"),
    System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden),
    System.ComponentModel.Description("Shows whether the component is connected.")]
    public  bool Connected
    {
      get {
        try
        {
          // Reports the client's connection state.
          return obj.GetConnected();
        }
        catch (StorageException ex)
        {
          throw new InAzureQueueException(ex);
        }
      }
      set {
        try
        {
          // Passes the flag straight to the client. What true or false triggers is up to
          // SetConnected.
          obj.SetConnected(value);
        }
        catch (StorageException ex)
        {
          throw new InAzureQueueException(ex);
        }
      }
    }

		
		/// <summary>    /// Determines what happens when the server issues a redirect.    /// </summary>
		[System.ComponentModel.Browsable(true),
    System.ComponentModel.Category("Queue"),
    System.ComponentModel.DefaultValue(QueueFollowRedirects.frNever),
    System.ComponentModel.Description("Determines what happens when the server issues a redirect.")]
    public  QueueFollowRedirects FollowRedirects
    {
      get {
        try
        {
          // Converted between the enum and the client's int both ways. An int with no matching
          // enum member comes back as an unnamed enum value.
          return (QueueFollowRedirects) ((BaseTransport)obj).GetFollowRedirects();
        }
        catch (StorageException ex)
        {
          throw new InAzureQueueException(ex);
        }
      }
      set {
        try
        {
          obj.SetFollowRedirects((int)value);
        }
        catch (StorageException ex)
        {
          throw new InAzureQueueException(ex);
        }
      }
    }

		
		/// <summary>    /// The current status of the component.    /// </summary>
		[System.ComponentModel.Browsable(true),
    System.ComponentModel.ReadOnly(true),
    System.ComponentModel.DefaultValue(true),
    System.ComponentModel.Category("Queue"),
    System.ComponentModel.Description("The current status of the component."),
    System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden)]
    public  bool Idle
    {
      get {
        try
        {
          // Read-only, taken from the BaseTransport cast.
          return ((BaseTransport)obj).IsIdle();
        }
        catch (StorageException ex)
        {
          throw new InAzureQueueException(ex);
        }
      }
    }

		
		/// <summary>    /// The name of the local host or user-assigned IP interface through which connections are initiated or accepted.    /// </summary>
		[System.ComponentModel.Browsable(true),
    System.ComponentModel.Category("Queue"),
    System.ComponentModel.Description("The name of the local host or user-assigned IP interface through which connections are initiated or accepted."),
    System.ComponentModel.DefaultValue(""),
    System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden)]
    public  string LocalHost
    {
      get {
        try
        {
          // Plain pass-through to the client, with StorageException mapped to
          // InAzureQueueException.
          return obj.GetLocalHost();
        }
        catch (StorageException ex)
        {
          throw new InAzureQueueException(ex);
        }
      }
      set {
        try
        {
          obj.SetLocalHost(value);
        }
        catch (StorageException ex)
        {
          throw new InAzureQueueException(ex);
        }
      }
    }

		
		/// <summary>    /// Other headers as determined by the user (optional).    /// </summary>
		[System.ComponentModel.Browsable(false),
    System.ComponentModel.Category("Queue"),
    System.ComponentModel.Description("Other headers as determined by the user (optional)."),
    System.ComponentModel.DefaultValue(""),
    System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden)]
    public  string OtherHeaders
    {
      get {
        try
        {
          // The getter reads through SharedKeyRequest while the setter writes through obj
          // directly. Both refer to the same client object.
          return ((SharedKeyRequest)obj).GetRawHeaders();
        }
        catch (StorageException ex)
        {
          throw new InAzureQueueException(ex);
        }
      }
      set {
        try
        {
          obj.SetRawHeaders(value);
        }
        catch (StorageException ex)
        {
          throw new InAzureQueueException(ex);
        }
      }
    }

		
		/// <summary>    /// A string value that identifies the current position in the list of results.    /// </summary>
		[System.ComponentModel.Browsable(false),
    System.ComponentModel.DefaultValue(""),
    System.ComponentModel.Category("Queue"),
    System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden),
    System.ComponentModel.Description("A string value that identifies the current position in the list of results.")]
    public  string QueueMarker
    {
      get {
        try
        {
          // Position string kept by the client for listing results, passed through unchanged in
          // both directions.
          return obj.GetQueueMarker();
        }
        catch (StorageException ex)
        {
          throw new InAzureQueueException(ex);
        }
      }
      set {
        try
        {
          obj.SetQueueMarker(value);
        }
        catch (StorageException ex)
        {
          throw new InAzureQueueException(ex);
        }
      }
    }

		
		/// <summary>    /// The name of the current queue.    /// </summary>
		[System.ComponentModel.Browsable(true),
    System.ComponentModel.Category("Queue"),
    System.ComponentModel.Description("The name of the current queue."),
    System.ComponentModel.DefaultValue("")]
    public  string QueueName
    {
      get {
        try
        {
          // The queue most per-queue methods act on. The constructor sets it to "", matching its
          // DefaultValue.
          return obj.GetQueueName();
        }
        catch (StorageException ex)
        {
          throw new InAzureQueueException(ex);
        }
      }
      set {
        try
        {
          obj.SetQueueName(value);
        }
        catch (StorageException ex)
        {
          throw new InAzureQueueException(ex);
        }
      }
    }

		
		/// <summary>    /// If set, ListQueues will only return queues that begin with this prefix.    /// </summary>
		[System.ComponentModel.Browsable(false),
    System.ComponentModel.Category("Queue"),
    System.ComponentModel.Description("If set, ListQueues will only return queues that begin with this prefix."),
    System.ComponentModel.DefaultValue(""),
    System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden)]
    public  string QueuePrefix
    {
      get {
        try
        {
          // Filter string stored on the client. Only the client decides how ListQueues applies it.
          return obj.GetQueuePrefix();
        }
        catch (StorageException ex)
        {
          throw new InAzureQueueException(ex);
        }
      }
      set {
        try
        {
          obj.SetQueuePrefix(value);
        }
        catch (StorageException ex)
        {
          throw new InAzureQueueException(ex);
        }
      }
    }

		
		/// <summary>    /// The first line of the last server response.    /// </summary>
		[System.ComponentModel.Browsable(false),
    System.ComponentModel.Category("Queue"),
    System.ComponentModel.DefaultValue(""),
    System.ComponentModel.ReadOnly(true),
    System.ComponentModel.Description("The first line of the last server response."),
    System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden)]
    public  string StatusLine
    {
      get {
        try
        {
          // Read-only, taken from BaseTransport. It holds the first response line of the last
          // request.
          return ((BaseTransport)obj).GetStatusLine();
        }
        catch (StorageException ex)
        {
          throw new InAzureQueueException(ex);
        }
      }
    }

		
		/// <summary>    /// A timeout for the component.    /// </summary>
		[System.ComponentModel.Browsable(true),
    System.ComponentModel.DefaultValue(60),
    System.ComponentModel.Category("Queue"),
    System.ComponentModel.Description("A timeout for the component.")]
    public  int Timeout
    {
      get {
        try
        {
          // Read through the ClientBase cast and written through obj. The constructor sets 60,
          // matching its DefaultValue.
          return ((ClientBase)obj).GetTimeout();
        }
        catch (StorageException ex)
        {
          throw new InAzureQueueException(ex);
        }
      }
      set {
        try
        {
          obj.SetTimeout(value);
        }
        catch (StorageException ex)
        {
          throw new InAzureQueueException(ex);
        }
      }
    }

		
		/// <summary>    /// Use SSL to access Azure Blob.    /// </summary>
		[System.ComponentModel.Browsable(false),
    System.ComponentModel.Category("Queue"),
    System.ComponentModel.DefaultValue(false),
    System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden),
    System.ComponentModel.Description("Use SSL to access Azure Blob.")]
    public  bool UseSSL
    {
      get {
        try
        {
          return ((SharedKeyRequest)obj).IsAnonymous();
        }
        catch (StorageException ex)
        {
          throw new InAzureQueueException(ex);
        }
      }
      set {
        try
        {
          obj.SetAnonymous(value);
        }
        catch (StorageException ex)
        {
          throw new InAzureQueueException(ex);
        }
      }
    }

		
		/// <summary>    /// The visibility duration in seconds for messages in the queue.    /// </summary>
		[System.ComponentModel.Browsable(true),
    System.ComponentModel.Category("Queue"),
    System.ComponentModel.DefaultValue(0),
    System.ComponentModel.Description("The visibility duration in seconds for messages in the queue.")]
    public  int VisibilityTimeout
    {
      get {
        try
        {
          // Starts at 0 from the constructor, matching its DefaultValue.
          return obj.GetVisibilityTimeout();
        }
        catch (StorageException ex)
        {
          throw new InAzureQueueException(ex);
        }
      }
      set {
        try
        {
          obj.SetVisibilityTimeout(value);
        }
        catch (StorageException ex)
        {
          throw new InAzureQueueException(ex);
        }
      }
    }
		
#endregion

		#region Methods
    /// <summary>
    /// Sets user-defined metadata for the queue.
    /// </summary>
		public void AddUserMetadata(string name, string value)
    {
      // Pattern shared by every method: validate rtk once if rtk_pass is still false, then forward
      // to the client. If the key check throws, the client is never called and the next call tries
      // again.
      if (!rtk_pass)
      {
        LicenseStore.ValidateRuntimeKey(12, typeof(Queue), rtk);
        rtk_pass = true;
      }
      try
      {
        // Forwards the name and value to the client's metadata store, with StorageException mapped
        // to InAzureQueueException.
        obj.AddMetadata(name, value);
      }
      catch (StorageException ex)
      {
        throw new InAzureQueueException(ex);
      }
		  
    }

		
    /// <summary>
    /// Clears the message queue.
    /// </summary>
		public void ClearMessages()
    {
      if (!rtk_pass)
      {
        LicenseStore.ValidateRuntimeKey(12, typeof(Queue), rtk);
        rtk_pass = true;
      }
      try
      {
        // Forwards to the client once the license check passes.
        obj.ClearMessages();
      }
      catch (StorageException ex)
      {
        throw new InAzureQueueException(ex);
      }
		  
    }

		
    /// <summary>
    /// sets or retrieves configuration settings
    /// </summary>
		public string Config(string configurationString)
    {
      if (!rtk_pass)
      {
        LicenseStore.ValidateRuntimeKey(12, typeof(Queue), rtk);
        rtk_pass = true;
      }
      // The exact, case-sensitive string "NodeID" is answered by NodeInfo without touching the
      // client. Every other string goes to the client's Config.
      if (configurationString == "NodeID")
      {
        return NodeInfo.GetNodeId();
      }
      try
      {
        // Cast to ConfigurationProvider to reach its Config. StorageException is mapped like
        // everywhere else.
        return ((ConfigurationProvider)obj).Config(configurationString);
      }
      catch (StorageException ex)
      {
        throw new InAzureQueueException(ex);
      }
      
    }

		
    /// <summary>
    /// Adds a message to the back of the queue.
    /// </summary>
		public void CreateMessage(string messageText)
    {
      if (!rtk_pass)
      {
        LicenseStore.ValidateRuntimeKey(12, typeof(Queue), rtk);
        rtk_pass = true;
      }
      try
      {
        // Maps to the client's PutMessage with the text unchanged.
        obj.PutMessage(messageText);
      }
      catch (StorageException ex)
      {
        throw new InAzureQueueException(ex);
      }
		  
    }

		
    /// <summary>
    /// Creates a queue.
    /// </summary>
		public void CreateQueue()
    {
      if (!rtk_pass)
      {
        LicenseStore.ValidateRuntimeKey(12, typeof(Queue), rtk);
        rtk_pass = true;
      }
      try
      {
        // Forwards to the client. The queue used is whatever the client holds as its queue name.
        obj.CreateQueue();
      }
      catch (StorageException ex)
      {
        throw new InAzureQueueException(ex);
      }
		  
    }

		
    /// <summary>
    /// Deletes the specified message from the queue.
    /// </summary>
		public void DeleteMessage(string messageId, string popReceipt)
    {
      if (!rtk_pass)
      {
        LicenseStore.ValidateRuntimeKey(12, typeof(Queue), rtk);
        rtk_pass = true;
      }
      try
      {
        // Both values are needed together. The Id and PopReceipt reported per message by OnMessage
        // are what this takes.
        obj.DeleteMessage(messageId, popReceipt);
      }
      catch (StorageException ex)
      {
        throw new InAzureQueueException(ex);
      }
		  
    }

		
    /// <summary>
    /// Deletes the queue.
    /// </summary>
		public void DeleteQueue()
    {
      if (!rtk_pass)
      {
        LicenseStore.ValidateRuntimeKey(12, typeof(Queue), rtk);
        rtk_pass = true;
      }
      try
      {
        // Forwards to the client after the one-time license check.
        obj.DeleteQueue();
      }
      catch (StorageException ex)
      {
        throw new InAzureQueueException(ex);
      }
		  
    }

		
    /// <summary>
    /// This method processes events and then returns.
    /// </summary>
		public void DoEvents()
    {
      if (!rtk_pass)
      {
        LicenseStore.ValidateRuntimeKey(12, typeof(Queue), rtk);
        rtk_pass = true;
      }
      // Reached through the ClientBase cast. It is license-checked like every other method.
      try
      {
        ((ClientBase)obj).DoEvents();
      }
      catch (StorageException ex)
      {
        throw new InAzureQueueException(ex);
      }
		  
    }

		
		/// <summary>    /// Fires an event for each metadata of the queue.    /// </summary>
		public void GetQueueMetadata()
    {
      if (!rtk_pass)
      {
        LicenseStore.ValidateRuntimeKey(12, typeof(Queue), rtk);
        rtk_pass = true;
      }
      try
      {
        // Forwards to the client. Any metadata pairs come back through FireMetadata, not as a
        // return value.
        obj.GetQueueMetadata();
      }
      catch (StorageException ex)
      {
        throw new InAzureQueueException(ex);
      }
		  
    }

		
		/// <summary>    /// This method interrupts the current method.    /// </summary>
		public void Interrupt()
    {
      if (!rtk_pass)
      {
        LicenseStore.ValidateRuntimeKey(12, typeof(Queue), rtk);
        rtk_pass = true;
      }
      try
      {
        // Maps to the client's Cancel. The license check still runs first, so an unvalidated key
        // blocks even the interrupt.
        obj.Cancel();
      }
      catch (StorageException ex)
      {
        throw new InAzureQueueException(ex);
      }
		  
    }

		
		/// <summary>    /// This method fires an event for each message in the queue.    /// </summary>
		public void ListMessages()
    {
      if (!rtk_pass)
      {
        LicenseStore.ValidateRuntimeKey(12, typeof(Queue), rtk);
        rtk_pass = true;
      }
      try
      {
        // Forwards to the client. Each message found is delivered through FireMessage.
        obj.ListMessages();
      }
      catch (StorageException ex)
      {
        throw new InAzureQueueException(ex);
      }
		  
    }

		
		/// <summary>    /// Fires an event for each queue in the account.    /// </summary>
		public void ListQueues()
    {
      if (!rtk_pass)
      {
        LicenseStore.ValidateRuntimeKey(12, typeof(Queue), rtk);
        rtk_pass = true;
      }
      try
      {
        // Forwards to the client. Each queue found is delivered through FireQueueList.
        obj.ListQueues();
      }
      catch (StorageException ex)
      {
        throw new InAzureQueueException(ex);
      }
		  
    }

		
		/// <summary>    /// This method fires an event for each message in the queue, but does not return them.    /// </summary>
		public void PeekMessages()
    {
      if (!rtk_pass)
      {
        LicenseStore.ValidateRuntimeKey(12, typeof(Queue), rtk);
        rtk_pass = true;
      }
      try
      {
        // Forwards to the client's PeekMessages. Results arrive through the same FireMessage path
        // as ListMessages.
        obj.PeekMessages();
      }
      catch (StorageException ex)
      {
        throw new InAzureQueueException(ex);
      }
		  
    }

		
    /// <summary>
    /// Resets the component.
    /// </summary>
		public void Reset()
    {
      if (!rtk_pass)
      {
        LicenseStore.ValidateRuntimeKey(12, typeof(Queue), rtk);
        rtk_pass = true;
      }
      try
      {
        // Delegates entirely to the client. This class does not reapply its constructor defaults
        // afterwards.
        obj.Reset();
      }
      catch (StorageException ex)
      {
        throw new InAzureQueueException(ex);
      }
		  
    }

		
    /// <summary>
    /// Clears all headers not explicity set.
    /// </summary>
		public void ResetHeaders()
    {
      if (!rtk_pass)
      {
        LicenseStore.ValidateRuntimeKey(12, typeof(Queue), rtk);
        rtk_pass = true;
      }
      try
      {
        ((BaseTransport)obj).ResetHeaders();
      }
      catch (StorageException ex)
      {
        throw new InAzureQueueException(ex);
      }
		  
    }

		
		/// <summary>    /// Sets the queue's metadata.    /// </summary>
		public void SetQueueMetadata()
    {
      if (!rtk_pass)
      {
        LicenseStore.ValidateRuntimeKey(12, typeof(Queue), rtk);
        rtk_pass = true;
      }
      try
      {
        // Forwards to the client after the license check. Failures surface as
        // InAzureQueueException.
        obj.SetQueueMetadata();
      }
      catch (StorageException ex)
      {
        throw new InAzureQueueException(ex);
      }
		  
    }

		#endregion
	}

}
