/*
 * Wraps an internal AzureTableClient in a designer-friendly Component that exposes table and
 * entity operations, connection settings and progress events. The constructor builds the client
 * with default settings and then checks the license in one of three ways. Properties and methods
 * forward to the client, turning each StorageException into an InAzureTableException or
 * InAzureException. Before forwarding, each public method validates the runtime key if that has
 * not yet passed. The client calls back into the public Fire* methods. These build event arguments
 * and run the subscribed handlers, either on the calling thread or marshalled through the
 * InvokeThrough control, and report any exception a handler throws back to the client.
 */
using System;
using System.Runtime.CompilerServices;
using nsoftware.InAzure;
using App.Caching.Responses;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Windows.Forms;
using System.Drawing.Design;
using System.Reflection;

namespace nsoftware.InAzure{
	/// <summary>
	/// DefaultEvent makes OnTransfer the event the forms designer opens by default. LicenseProvider
	/// names the type that LicenseManager.Validate consults when the constructor takes its
	/// LicenseManager path.
	/// </summary>
	[DefaultEvent("OnTransfer"),LicenseProvider(typeof(InAzure.TableExtraValues))]
  public class Table :Component, ITableEvents {
		/// <summary>
		/// Returns null unconditionally, so GetHttpContext also always yields null. As a result the
		/// constructor's RuntimeLicenseContext branch is never entered, and unlicensed code without
		/// a key always goes through the plain LicenseManager.Validate call.
		/// </summary>
		private static Object GetHttpContextBase() {
			return null;
		}

		/// <summary>
		/// Wraps GetHttpContextBase so that any exception becomes a null result instead of escaping
		/// into the constructor.
		/// </summary>
		private static Object GetHttpContext() {
			try {
				return GetHttpContextBase();
			}
			catch (Exception) {
				return null;
			}
		}
		/// <summary>
		/// Static, so every Table instance shares it. It is the key passed to
		/// LicenseManager.LockContext and UnlockContext around the temporary license-context swap.
		/// </summary>
		private static readonly Object licenseManagerLock = new object();
		/// <summary>
		/// The client that does all the real work. Every property and method forwards to it,
		/// sometimes through casts to SharedKeyRequest, BaseTransport, ClientBase or
		/// ConfigurationProvider. It is created once in the constructor and disposed in MyDispose.
		/// </summary>
		private AzureTableClient obj;
		/// <summary>
		/// Handed to the client at construction. Each Fire* method locks it while it waits for a
		/// handler marshalled through InvokeThrough to finish.
		/// </summary>
		private Object syncObj;
		
		/// <summary>
		/// All three convenience constructors chain to the two-argument one, passing null for
		/// whichever argument is missing.
		/// </summary>
		public Table() : this((IContainer)null, (string)null) {}
		public Table(string rtk) : this((IContainer)null, rtk) {}
		public Table(IContainer container) : this(container, (string)null) {}
		/// <summary>
		/// Runtime key. It is set by the constructor or the RuntimeLicense setter, or filled lazily
		/// by the RuntimeLicense getter. It is passed to ValidateRuntimeKey when a method runs
		/// before licensing has passed.
		/// </summary>
		private string rtk;
		/// <summary>
		/// Becomes true once licensing succeeds. Each public method checks it first and calls
		/// ValidateRuntimeKey only while it is still false, so that validation runs at most once
		/// per successful path.
		/// </summary>
		private bool rtk_pass = false;
		/// <summary>
		/// Creates and configures the client before doing any license work. That order means
		/// property access works even if licensing later throws out of the constructor.
		/// </summary>
		public Table(IContainer container, string rtk) {
			// Registering with the container lets the container's disposal reach this component's
			// Dispose and so release the client and license.
			if(container != null) container.Add(this);
			LicenseContext context;
			// The defaults set here match the DefaultValue attributes on AccessKey, Account,
			// IfMatch, TableName and Timeout, so the designer does not serialize untouched values.
			// If any setter throws StorageException, the remaining setters are skipped and
			// construction carries on.
			try {
				syncObj = new Object();
				obj = new AzureTableClient(this, syncObj);
				((SharedKeyRequest)obj).SetAccessKey("");
				((SharedKeyRequest)obj).SetAccountName("");
				// 0 is passed straight as the redirect mode. The FollowRedirects property converts
				// between this int and the TableFollowRedirects enum.
				obj.SetFollowRedirects(0);
				obj.SetEtag("");
				obj.SetTableName("");
				// The timeout is 60, matching the DefaultValue(60) attribute on Timeout.
				obj.SetTimeout(60);
			}catch(StorageException ex) {}
			// There are three license paths. A global license from ConfigurationProvider passes
			// immediately. An explicit key is validated now. Otherwise the standard LicenseManager
			// validation runs.
			if (ConfigurationProvider.IsLicensed()) {
				rtk_pass = true;
			}
			else {
				if (rtk != null) {
					this.rtk = rtk;
					// rtk_pass is set only after this call returns, so a key rejected by an
					// exception leaves the flag false and the constructor fails.
					LicenseStore.ValidateRuntimeKey(13, typeof(Table), rtk);
					rtk_pass = true;
				} else {
					// This branch needs a non-null HTTP context and runtime usage mode. Given
					// GetHttpContext above, in practice control reaches the else at 71.
					if (GetHttpContext() != null && LicenseManager.CurrentContext.UsageMode == LicenseUsageMode.Runtime) {
						// Locking on the LicenseManager type serializes this save, replace and
						// restore of the global CurrentContext among all instances that take this
						// path.
						lock(typeof(LicenseManager)) {
							context = LicenseManager.CurrentContext;
							try {
								try {
									// A RuntimeLicenseContext is installed for the validation. Any
									// exception from Validate is discarded, and the License it
									// would return is not kept in lob on this path.
									LicenseManager.CurrentContext = new RuntimeLicenseContext();
									LicenseManager.LockContext(licenseManagerLock);
									LicenseManager.Validate(typeof(Table), this);} catch(Exception ex){}
							} finally {
								// The lock is released and the saved context restored in finally,
								// so other code sees the original LicenseManager.CurrentContext
								// even if validation throws.
								LicenseManager.UnlockContext(licenseManagerLock); LicenseManager.CurrentContext = context;
							}
						}
					} else {
						// LicenseManager.Validate throws LicenseException when no valid license
						// exists. Otherwise the returned License is kept so that MyDispose can
						// release it.
						lob = LicenseManager.Validate(typeof(Table), this);
					}
				}
			}
		}
		/// <summary>
		/// Holds the License returned at 71. It is null when licensing went through
		/// ConfigurationProvider, an explicit key, or the runtime-context branch.
		/// </summary>
		private License lob;
		/// <summary>
		/// Releases the license first, then the client. Setting lob to null makes a repeated call
		/// skip the license disposal.
		/// </summary>
		private void MyDispose() {
			if(lob != null) {
				lob.Dispose();
				lob = null;
			}
			if(obj != null) obj.Dispose();
		}
	
		/// <summary>
		/// Hidden from the property grid but serialized by content. The getter can produce a key
		/// from the development license, which then lets the constructor's explicit-key path be
		/// used at run time.
		/// </summary>
		[Category("Table"),Browsable(false),Description("Runtime license key (derived automatically from the development license)."),DefaultValue(""),DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
		public string RuntimeLicense
		{
			// A non-empty cached key is returned as it is. Otherwise LicenseStore is asked for a
			// key under the same code 13 used throughout, and failures are ignored. The result is
			// cached in rtk, and null comes back as the empty string.
			get {
				if(rtk != null && rtk.Length > 0) return rtk; 
				try{
					int i = 0; rtk = LicenseStore.GetRuntimeKey(13,typeof(Table), ref i);
				}catch(Exception ex){} 
				return (rtk == null ? "" : rtk); }
			// Null or empty values are ignored, so setting "" keeps the current key. The value "-"
			// is first stored and then cleared to null, which makes the next getter call derive a
			// key again.
			set {
				if(value != null && value.Length > 0) rtk = value; if(value == "-") rtk = null;}
		}

		/// <summary>
		/// MyDispose runs for both disposing and finalizing calls. The finally makes sure
		/// base.Dispose runs even if releasing the license or client throws.
		/// </summary>
		protected override void Dispose(bool disposing) {
			try {
				MyDispose();
			} finally {
				base.Dispose(disposing);
			}
		}

		/// <summary>
		/// The getter returns a fixed build string and the setter discards its value. The property
		/// exists only so the designer can show it with AboutTableTypeEditor.
		/// </summary>
		[Editor(typeof(AboutTableTypeEditor), typeof(UITypeEditor)),ParenthesizePropertyName(true),Description("Information about the component. Click to visit the product web page."),DefaultValue("Azure Integrator V2 - www.vendor.example")]
		public string About {
			get {
				return "Azure Integrator V2 [Build 5050]";
			}
			set { }}
		
/// <summary>
/// Each event has its own delegate type and a private backing field. The Fire* method reads that
/// field, so a null field means no handler and no event arguments are built.
/// </summary>
public delegate void OnConnectedHandler(Object sender, TableConnectedEventArgs e);		
		[Description("Fired immediately after a connection completes (or fails).")]
		public event OnConnectedHandler OnConnected
		{
			// MethodImplOptions.Synchronized on these instance accessors locks the Table instance,
			// so concurrent subscribe and unsubscribe calls do not lose handlers.
			[MethodImpl(MethodImplOptions.Synchronized)] add {connectedEvent += value;}
			[MethodImpl(MethodImplOptions.Synchronized)] remove {connectedEvent -= value;}
		}
		private OnConnectedHandler connectedEvent;
		
public delegate void OnDisconnectedHandler(Object sender, TableDisconnectedEventArgs e);		
		[Description("Fired when a connection is closed.")]
		public event OnDisconnectedHandler OnDisconnected
		{
			[MethodImpl(MethodImplOptions.Synchronized)] add {disconnectedEvent += value;}
			[MethodImpl(MethodImplOptions.Synchronized)] remove {disconnectedEvent -= value;}
		}
		private OnDisconnectedHandler disconnectedEvent;
		
public delegate void OnEndTransferHandler(Object sender, TableEndTransferEventArgs e);		
		[Description("Fired when a document finishes transferring.")]
		public event OnEndTransferHandler OnEndTransfer
		{
			[MethodImpl(MethodImplOptions.Synchronized)] add {endTransferEvent += value;}
			[MethodImpl(MethodImplOptions.Synchronized)] remove {endTransferEvent -= value;}
		}
		private OnEndTransferHandler endTransferEvent;
		
/// <summary>
/// Raised through FireEntityList, once per entity the client reports while ListEntities runs.
/// </summary>
public delegate void OnEntityListHandler(Object sender, TableEntityListEventArgs e);		
		[Description("Fired for every entity when ListEntities is called.")]
		public event OnEntityListHandler OnEntityList
		{
			[MethodImpl(MethodImplOptions.Synchronized)] add {entityListEvent += value;}
			[MethodImpl(MethodImplOptions.Synchronized)] remove {entityListEvent -= value;}
		}
		private OnEntityListHandler entityListEvent;
		
/// <summary>
/// Besides client-reported errors, the other Fire* methods raise this event directly when one of
/// their own handlers throws.
/// </summary>
public delegate void OnErrorHandler(Object sender, TableErrorEventArgs e);		
		[Description("Information about errors during data delivery.")]
		public event OnErrorHandler OnError
		{
			[MethodImpl(MethodImplOptions.Synchronized)] add {errorEvent += value;}
			[MethodImpl(MethodImplOptions.Synchronized)] remove {errorEvent -= value;}
		}
		private OnErrorHandler errorEvent;
		
public delegate void OnHeaderHandler(Object sender, TableHeaderEventArgs e);		
		[Description("Fired every time a header line comes in.")]
		public event OnHeaderHandler OnHeader
		{
			[MethodImpl(MethodImplOptions.Synchronized)] add {headerEvent += value;}
			[MethodImpl(MethodImplOptions.Synchronized)] remove {headerEvent -= value;}
		}
		private OnHeaderHandler headerEvent;
		
/// <summary>
/// The handler's Accept value is copied back to the client through the accept array in
/// FireSSLServerAuthentication.
/// </summary>
public delegate void OnSSLServerAuthenticationHandler(Object sender, TableSSLServerAuthenticationEventArgs e);		
		[Description("Fired after the server presents its certificate to the client.")]
		public event OnSSLServerAuthenticationHandler OnSSLServerAuthentication
		{
			[MethodImpl(MethodImplOptions.Synchronized)] add {sslServerAuthenticationEvent += value;}
			[MethodImpl(MethodImplOptions.Synchronized)] remove {sslServerAuthenticationEvent -= value;}
		}
		private OnSSLServerAuthenticationHandler sslServerAuthenticationEvent;
		
public delegate void OnSSLStatusHandler(Object sender, TableSSLStatusEventArgs e);		
		[Description("Shows the progress of the secure connection.")]
		public event OnSSLStatusHandler OnSSLStatus
		{
			[MethodImpl(MethodImplOptions.Synchronized)] add {sslStatusEvent += value;}
			[MethodImpl(MethodImplOptions.Synchronized)] remove {sslStatusEvent -= value;}
		}
		private OnSSLStatusHandler sslStatusEvent;
		
public delegate void OnStartTransferHandler(Object sender, TableStartTransferEventArgs e);		
		[Description("Fired when a document starts transferring (after the headers).")]
		public event OnStartTransferHandler OnStartTransfer
		{
			[MethodImpl(MethodImplOptions.Synchronized)] add {startTransferEvent += value;}
			[MethodImpl(MethodImplOptions.Synchronized)] remove {startTransferEvent -= value;}
		}
		private OnStartTransferHandler startTransferEvent;
		
public delegate void OnStatusHandler(Object sender, TableStatusEventArgs e);		
		[Description("Fired when the HTTP status line is received from the server.")]
		public event OnStatusHandler OnStatus
		{
			[MethodImpl(MethodImplOptions.Synchronized)] add {statusEvent += value;}
			[MethodImpl(MethodImplOptions.Synchronized)] remove {statusEvent -= value;}
		}
		private OnStatusHandler statusEvent;
		
/// <summary>
/// Raised through FireTableList, once per table the client reports while ListTables runs.
/// </summary>
public delegate void OnTableListHandler(Object sender, TableTableListEventArgs e);		
		[Description("Fired for every table when ListTables is called.")]
		public event OnTableListHandler OnTableList
		{
			[MethodImpl(MethodImplOptions.Synchronized)] add {tableListEvent += value;}
			[MethodImpl(MethodImplOptions.Synchronized)] remove {tableListEvent -= value;}
		}
		private OnTableListHandler tableListEvent;
		
/// <summary>
/// This is the designer's default event, per the DefaultEvent attribute on the class.
/// </summary>
public delegate void OnTransferHandler(Object sender, TableTransferEventArgs e);		
		[Description("Fired while a document transfers (delivers document).")]
		public event OnTransferHandler OnTransfer
		{
			[MethodImpl(MethodImplOptions.Synchronized)] add {transferEvent += value;}
			[MethodImpl(MethodImplOptions.Synchronized)] remove {transferEvent -= value;}
		}
		private OnTransferHandler transferEvent;
		
		/// <summary>
		/// When this is null or not on a different thread, every handler runs synchronously on the
		/// thread that called the Fire* method.
		/// </summary>
		private System.Windows.Forms.Control invoker;

		[DefaultValue(null), Browsable(true), Description("If set to a valid Control, all event calls are synchronized through it.")]
		public System.Windows.Forms.Control InvokeThrough{
		  get {return invoker;}
		  set {invoker = value;}
		}
  	
		/// <summary>
		/// Stored by the client rather than by this component. It is not the syncObj that the Fire*
		/// methods lock.
		/// </summary>
		[Browsable(false),Description("Gets or sets an object that can be used to synchronize access to this component."),DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public Object SyncRoot
		{
			get
			{
				return obj.GetSyncRoot();
			}
			set
			{
				obj.SetSyncRoot(value);
			}
		}
	[EditorBrowsable(EditorBrowsableState.Never)]
	public void FireConnected(int statusCode, string description) {
		if(connectedEvent != null) {
			TableConnectedEventArgs e = new TableConnectedEventArgs();
			e.Charset = obj.GetCharset();
			e._StatusCode = statusCode;
			e._Description = description;
			try {
				// Marshalling happens only when InvokeThrough is set and its thread differs from
				// the caller's. Otherwise the delegate runs inline at the else branch.
				if (invoker != null && invoker.InvokeRequired) {
					// syncObj is held for the whole round trip. BeginInvoke queues the handlers on
					// the control's thread, and the loop polls for completion every 10 ms through
					// ThreadPacer.Wait.
					lock (syncObj) {
						IAsyncResult result = invoker.BeginInvoke(connectedEvent, new object[]{this, e});
						while (!result.IsCompleted) ThreadPacer.Wait(syncObj, 10);
						// EndInvoke rethrows any exception the handler raised on the UI thread,
						// which sends it to the catch below just like an inline failure.
						invoker.EndInvoke(result);
					}
				}
				else 
					connectedEvent(this, e);
			}catch(Exception ex) {
				// Any handler exception is wrapped with code -1 and an "External application
				// error: " prefix. For example, a handler throwing "boom" yields the description
				// "External application error: boom".
				StorageException error = new StorageException(ex, -1, "External application error: " + ex.Message);
				// OnError handlers are called directly here, not through InvokeThrough, so they
				// may run on the client's thread.
				if(errorEvent != null) {
					TableErrorEventArgs errArgs = new TableErrorEventArgs();
					errArgs._ErrorCode = error.GetCode();
					errArgs._Description = error.GetDescription();
					errorEvent(this, errArgs);
				}
				// The error is always reported to the client, whether or not any OnError handler
				// exists.
				obj.ReportError(error);
			}
		}
	}
  	
	[EditorBrowsable(EditorBrowsableState.Never)]
	public void FireDisconnected(int statusCode, string description) {
		if(disconnectedEvent != null) {
			TableDisconnectedEventArgs e = new TableDisconnectedEventArgs();
			e.Charset = obj.GetCharset();
			e._StatusCode = statusCode;
			e._Description = description;
			try {
				if (invoker != null && invoker.InvokeRequired) {
					lock (syncObj) {
						IAsyncResult result = invoker.BeginInvoke(disconnectedEvent, new object[]{this, e});
						while (!result.IsCompleted) ThreadPacer.Wait(syncObj, 10);
						invoker.EndInvoke(result);
					}
				}
				else 
					disconnectedEvent(this, e);
			}catch(Exception ex) {
				StorageException error = new StorageException(ex, -1, "External application error: " + ex.Message);
				if(errorEvent != null) {
					TableErrorEventArgs errArgs = new TableErrorEventArgs();
					errArgs._ErrorCode = error.GetCode();
					errArgs._Description = error.GetDescription();
					errorEvent(this, errArgs);
				}
				obj.ReportError(error);
			}
		}
	}
  	
	[EditorBrowsable(EditorBrowsableState.Never)]
	public void FireEndTransfer(int direction) {
		if(endTransferEvent != null) {
			TableEndTransferEventArgs e = new TableEndTransferEventArgs();
			e.Charset = obj.GetCharset();
			e._Direction = direction;
			try {
				if (invoker != null && invoker.InvokeRequired) {
					lock (syncObj) {
						IAsyncResult result = invoker.BeginInvoke(endTransferEvent, new object[]{this, e});
						while (!result.IsCompleted) ThreadPacer.Wait(syncObj, 10);
						invoker.EndInvoke(result);
					}
				}
				else 
					endTransferEvent(this, e);
			}catch(Exception ex) {
				StorageException error = new StorageException(ex, -1, "External application error: " + ex.Message);
				if(errorEvent != null) {
					TableErrorEventArgs errArgs = new TableErrorEventArgs();
					errArgs._ErrorCode = error.GetCode();
					errArgs._Description = error.GetDescription();
					errorEvent(this, errArgs);
				}
				obj.ReportError(error);
			}
		}
	}
  	
	[EditorBrowsable(EditorBrowsableState.Never)]
	public void FireEntityList(string partitionKey, string rowKey, string URL, string lastModified) {
		if(entityListEvent != null) {
			TableEntityListEventArgs e = new TableEntityListEventArgs();
			e.Charset = obj.GetCharset();
			e._PartitionKey = partitionKey;
			e._RowKey = rowKey;
			e._URL = URL;
			e._LastModified = lastModified;
			try {
				if (invoker != null && invoker.InvokeRequired) {
					lock (syncObj) {
						IAsyncResult result = invoker.BeginInvoke(entityListEvent, new object[]{this, e});
						while (!result.IsCompleted) ThreadPacer.Wait(syncObj, 10);
						invoker.EndInvoke(result);
					}
				}
				else 
					entityListEvent(this, e);
			}catch(Exception ex) {
				StorageException error = new StorageException(ex, -1, "External application error: " + ex.Message);
				if(errorEvent != null) {
					TableErrorEventArgs errArgs = new TableErrorEventArgs();
					errArgs._ErrorCode = error.GetCode();
					errArgs._Description = error.GetDescription();
					errorEvent(this, errArgs);
				}
				obj.ReportError(error);
			}
		}
	}
  	
	[EditorBrowsable(EditorBrowsableState.Never)]
	public void FireError(int errorCode, string description) {
		if(errorEvent != null) {
			TableErrorEventArgs e = new TableErrorEventArgs();
			e.Charset = obj.GetCharset();
			e._ErrorCode = errorCode;
			e._Description = description;
			try {
				if (invoker != null && invoker.InvokeRequired) {
					lock (syncObj) {
						IAsyncResult result = invoker.BeginInvoke(errorEvent, new object[]{this, e});
						while (!result.IsCompleted) ThreadPacer.Wait(syncObj, 10);
						invoker.EndInvoke(result);
					}
				}
				else 
					errorEvent(this, e);
			}catch(Exception ex) {
				StorageException error = new StorageException(ex, -1, "External application error: " + ex.Message);
				obj.ReportError(error);
			}
		}
	}
  	
	[EditorBrowsable(EditorBrowsableState.Never)]
	public void FireHeader(string field, string value) {
		if(headerEvent != null) {
			TableHeaderEventArgs e = new TableHeaderEventArgs();
			e.Charset = obj.GetCharset();
			e._Field = field;
			e._Value = value;
			try {
				if (invoker != null && invoker.InvokeRequired) {
					lock (syncObj) {
						IAsyncResult result = invoker.BeginInvoke(headerEvent, new object[]{this, e});
						while (!result.IsCompleted) ThreadPacer.Wait(syncObj, 10);
						invoker.EndInvoke(result);
					}
				}
				else 
					headerEvent(this, e);
			}catch(Exception ex) {
				StorageException error = new StorageException(ex, -1, "External application error: " + ex.Message);
				if(errorEvent != null) {
					TableErrorEventArgs errArgs = new TableErrorEventArgs();
					errArgs._ErrorCode = error.GetCode();
					errArgs._Description = error.GetDescription();
					errorEvent(this, errArgs);
				}
				obj.ReportError(error);
			}
		}
	}
  	
	[EditorBrowsable(EditorBrowsableState.Never)]
	public void FireSSLServerAuthentication(byte[] certEncoded, string certSubject, string certIssuer, string status, bool[] accept) {
		if(sslServerAuthenticationEvent != null) {
			TableSSLServerAuthenticationEventArgs e = new TableSSLServerAuthenticationEventArgs();
			e.Charset = obj.GetCharset();
			e._CertEncodedB = certEncoded;
			e._CertSubject = certSubject;
			e._CertIssuer = certIssuer;
			e._Status = status;
			// The handler sees the client's proposed decision and may change it through the event
			// arguments.
			e._Accept = accept[0];
			try {
				if (invoker != null && invoker.InvokeRequired) {
					lock (syncObj) {
						IAsyncResult result = invoker.BeginInvoke(sslServerAuthenticationEvent, new object[]{this, e});
						while (!result.IsCompleted) ThreadPacer.Wait(syncObj, 10);
						invoker.EndInvoke(result);
					}
				}
				else 
					sslServerAuthenticationEvent(this, e);
			}catch(Exception ex) {
				StorageException error = new StorageException(ex, -1, "External application error: " + ex.Message);
				if(errorEvent != null) {
					TableErrorEventArgs errArgs = new TableErrorEventArgs();
					errArgs._ErrorCode = error.GetCode();
					errArgs._Description = error.GetDescription();
					errorEvent(this, errArgs);
				}
				obj.ReportError(error);
			}
      // The decision is copied back after the try, so the handler's last Accept value reaches the
      // caller even if the handler threw. If no handler is attached, the method returns before
      // this line and accept is unchanged.
      accept[0] = e._Accept;
		}
	}
  	
	[EditorBrowsable(EditorBrowsableState.Never)]
	public void FireSSLStatus(string message) {
		if(sslStatusEvent != null) {
			TableSSLStatusEventArgs e = new TableSSLStatusEventArgs();
			e.Charset = obj.GetCharset();
			e._Message = message;
			try {
				if (invoker != null && invoker.InvokeRequired) {
					lock (syncObj) {
						IAsyncResult result = invoker.BeginInvoke(sslStatusEvent, new object[]{this, e});
						while (!result.IsCompleted) ThreadPacer.Wait(syncObj, 10);
						invoker.EndInvoke(result);
					}
				}
				else 
					sslStatusEvent(this, e);
			}catch(Exception ex) {
				StorageException error = new StorageException(ex, -1, "External application error: " + ex.Message);
				if(errorEvent != null) {
					TableErrorEventArgs errArgs = new TableErrorEventArgs();
					errArgs._ErrorCode = error.GetCode();
					errArgs._Description = error.GetDescription();
					errorEvent(this, errArgs);
				}
				obj.ReportError(error);
			}
		}
	}
  	
	[EditorBrowsable(EditorBrowsableState.Never)]
	public void FireStartTransfer(int direction) {
		if(startTransferEvent != null) {
			TableStartTransferEventArgs e = new TableStartTransferEventArgs();
			e.Charset = obj.GetCharset();
			e._Direction = direction;
			try {
				if (invoker != null && invoker.InvokeRequired) {
					lock (syncObj) {
						IAsyncResult result = invoker.BeginInvoke(startTransferEvent, new object[]{this, e});
						while (!result.IsCompleted) ThreadPacer.Wait(syncObj, 10);
						invoker.EndInvoke(result);
					}
				}
				else 
					startTransferEvent(this, e);
			}catch(Exception ex) {
				StorageException error = new StorageException(ex, -1, "External application error: " + ex.Message);
				if(errorEvent != null) {
					TableErrorEventArgs errArgs = new TableErrorEventArgs();
					errArgs._ErrorCode = error.GetCode();
					errArgs._Description = error.GetDescription();
					errorEvent(this, errArgs);
				}
				obj.ReportError(error);
			}
		}
	}
	
	[EditorBrowsable(EditorBrowsableState.Never)]
	public void FireStatus(string HTTPVersion, int statusCode, string description) {
		if(statusEvent != null) {
			TableStatusEventArgs e = new TableStatusEventArgs();
			e.Charset = obj.GetCharset();
			e._HTTPVersion = HTTPVersion;
			e._StatusCode = statusCode;
			e._Description = description;
			try {
				if (invoker != null && invoker.InvokeRequired) {
					lock (syncObj) {
						IAsyncResult result = invoker.BeginInvoke(statusEvent, new object[]{this, e});
						while (!result.IsCompleted) ThreadPacer.Wait(syncObj, 10);
						invoker.EndInvoke(result);
					}
				}
				else 
					statusEvent(this, e);
			}catch(Exception ex) {
				StorageException error = new StorageException(ex, -1, "External application error: " + ex.Message);
				if(errorEvent != null) {
					TableErrorEventArgs errArgs = new TableErrorEventArgs();
					errArgs._ErrorCode = error.GetCode();
					errArgs._Description = error.GetDescription();
					errorEvent(this, errArgs);
				}
				obj.ReportError(error);
			}
		}
	}
	
	[EditorBrowsable(EditorBrowsableState.Never)]
	public void FireTableList(string name, string URL, string lastModified) {
		if(tableListEvent != null) {
			TableTableListEventArgs e = new TableTableListEventArgs();
			e.Charset = obj.GetCharset();
			e._Name = name;
			e._URL = URL;
			e._LastModified = lastModified;
			try {
				if (invoker != null && invoker.InvokeRequired) {
					lock (syncObj) {
						IAsyncResult result = invoker.BeginInvoke(tableListEvent, new object[]{this, e});
						while (!result.IsCompleted) ThreadPacer.Wait(syncObj, 10);
						invoker.EndInvoke(result);
					}
				}
				else 
					tableListEvent(this, e);
			}catch(Exception ex) {
				StorageException error = new StorageException(ex, -1, "External application error: " + ex.Message);
				if(errorEvent != null) {
					TableErrorEventArgs errArgs = new TableErrorEventArgs();
					errArgs._ErrorCode = error.GetCode();
					errArgs._Description = error.GetDescription();
					errorEvent(this, errArgs);
				}
				obj.ReportError(error);
			}
		}
	}
	
	[EditorBrowsable(EditorBrowsableState.Never)]
	public void FireTransfer(int direction, long bytesTransferred, int percentDone, byte[] text) {
		if(transferEvent != null) {
			TableTransferEventArgs e = new TableTransferEventArgs();
			e.Charset = obj.GetCharset();
			e._Direction = direction;
			e._BytesTransferred = bytesTransferred;
			e._PercentDone = percentDone;
			e._TextB = text;
			try {
				if (invoker != null && invoker.InvokeRequired) {
					lock (syncObj) {
						IAsyncResult result = invoker.BeginInvoke(transferEvent, new object[]{this, e});
						while (!result.IsCompleted) ThreadPacer.Wait(syncObj, 10);
						invoker.EndInvoke(result);
					}
				}
				else 
					transferEvent(this, e);
			}catch(Exception ex) {
				StorageException error = new StorageException(ex, -1, "External application error: " + ex.Message);
				if(errorEvent != null) {
					TableErrorEventArgs errArgs = new TableErrorEventArgs();
					errArgs._ErrorCode = error.GetCode();
					errArgs._Description = error.GetDescription();
					errorEvent(this, errArgs);
				}
				obj.ReportError(error);
			}
		}
	}
  	
		/// <summary>
		/// Each read builds a new wrapper over the client's property list for the current entity.
		/// Its failures surface as InAzureException rather than InAzureTableException.
		/// </summary>
		[Browsable(false),Category("Table"),Description("The list of entity properties of current entity."),DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
		public AzureEntityPropertyList EntityProperties
		{
			get { try {
				return new AzureEntityPropertyList(obj.GetProperties(), false); }
			catch(StorageException ex) { throw new InAzureException(ex); }
			}
		}

		/// <summary>
		/// A null client setting reads as null. The setter passes the wrapped settings through
		/// Unwrap, and null clears the setting.
		/// </summary>
		[Browsable(true),Category("Table"),Description("A set of properties related to firewall access."),DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
		public Firewall Firewall
		{
			get { try {
				FirewallSettings val = obj.GetFirewall();
if (val != null)
	return new Firewall(val);
else
	return null; }
			catch(StorageException ex) { throw new InAzureTableException(ex); }
			}
			set { try {
				obj.SetFirewall((value != null ? value.Unwrap() : null)); }
			catch(StorageException ex) { throw new InAzureTableException(ex); }
			}
		}
		/// <summary>
		/// The designer finds ShouldSerializeFirewall by name even though it is private, and writes
		/// Firewall only while the getter returns a non-null value.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		private bool ShouldSerializeFirewall() {
			return this.Firewall != null;
		}

		/// <summary>
		/// Each read builds a new HeaderList over the client's parsed headers from the last
		/// request.
		/// </summary>
		[Browsable(false),Category("Table"),Description("Collection of headers returned from the last request."),DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
		public HeaderList ParsedHeaders
		{
			get { try {
				return new HeaderList(((BaseTransport)obj).GetParsedHeaders(), true); }
			catch(StorageException ex) { throw new InAzureException(ex); }
			}
		}

		/// <summary>
		/// Works like Firewall: null maps to null in both directions, and the getter reads through
		/// the BaseTransport view of the client.
		/// </summary>
		[Browsable(true),Category("Table"),Description("A set of properties related to proxy access."),DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
		public Proxy Proxy
		{
			get { try {
				ProxySettings val = ((BaseTransport)obj).GetProxy();
if (val != null)
	return new Proxy(val);
else
	return null; }
			catch(StorageException ex) { throw new InAzureTableException(ex); }
			}
			set { try {
				obj.SetProxy((value != null ? value.Unwrap() : null)); }
			catch(StorageException ex) { throw new InAzureTableException(ex); }
			}
		}
		[EditorBrowsable(EditorBrowsableState.Never)]
		private bool ShouldSerializeProxy() {
			return this.Proxy != null;
		}

		/// <summary>
		/// Each read wraps the client's Certificate2 in a new Certificate, and null passes through
		/// as null. ShouldSerializeSSLAcceptServerCert below makes the designer persist it only
		/// when one is set.
		/// </summary>
		[Browsable(true),Editor(typeof(InAzure.CertificateUITypeEditor), typeof(UITypeEditor)),Category("Table"),Description("Instructs the component to unconditionally accept the server certificate that matches the supplied certificate."),DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
		public Certificate SSLAcceptServerCert
		{
			get { try {
				Certificate2 val = obj.GetSSLAcceptServerCert();
if (val != null)
	return new Certificate(val);
else
	return null; }
			catch(StorageException ex) { throw new InAzureTableException(ex); }
			}
			set { try {
				obj.SetSSLAcceptServerCert((value != null ? value.Unwrap() : null)); }
			catch(StorageException ex) { throw new InAzureTableException(ex); }
			}
		}
		[EditorBrowsable(EditorBrowsableState.Never)]
		private bool ShouldSerializeSSLAcceptServerCert() {
			return SSLAcceptServerCert != null;
		}

		/// <summary>
		/// Works like SSLAcceptServerCert but for the client-side certificate used in negotiation.
		/// </summary>
		[Browsable(true),Editor(typeof(InAzure.CertificateUITypeEditor), typeof(UITypeEditor)),Category("Table"),Description("The certificate to be used during SSL negotiation."),DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
		public Certificate SSLCert
		{
			get { try {
				Certificate2 val = obj.GetSSLCert();
if (val != null)
	return new Certificate(val);
else
	return null; }
			catch(StorageException ex) { throw new InAzureTableException(ex); }
			}
			set { try {
				obj.SetSSLCert((value != null ? value.Unwrap() : null)); }
			catch(StorageException ex) { throw new InAzureTableException(ex); }
			}
		}
		[EditorBrowsable(EditorBrowsableState.Never)]
		private bool ShouldSerializeSSLCert() {
			return SSLCert != null;
		}

		/// <summary>
		/// Read-only view of the certificate from the last connection. Because
		/// ShouldSerializeSSLServerCert returns false, the designer never writes it.
		/// </summary>
		[Browsable(true),Category("Table"),Description("The server certificate for the last established connection."),ReadOnly(true),DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
		public Certificate SSLServerCert
		{
			get { try {
				Certificate2 val = obj.GetSSLServerCert();
if (val != null)
	return new Certificate(val);
else
	return null; }
			catch(StorageException ex) { throw new InAzureTableException(ex); }
			}
		}
		[EditorBrowsable(EditorBrowsableState.Never)]
		private bool ShouldSerializeSSLServerCert() {
			return false;
		}

		/// <summary>
		/// Each read builds a new wrapper over the tables gathered by the client, and errors
		/// surface as InAzureException.
		/// </summary>
		[Browsable(false),Category("Table"),Description("The list of tables returned by a call to ListTables."),DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
		public AzureTableList Tables
		{
			get { try {
				return new AzureTableList(obj.GetTables(), true); }
			catch(StorageException ex) { throw new InAzureException(ex); }
			}
		}

		/// <summary>
		/// Read and written through the client's SharedKeyRequest view. The constructor starts it
		/// as "".
		/// </summary>
		[Browsable(true),Category("Table"),Description("The Windows Azure access key."),DefaultValue("")]
		public string AccessKey {
			get { try {
				return ((SharedKeyRequest)obj).GetAccessKey(); }
			catch(StorageException ex) { throw new InAzureTableException(ex); }
			}
			set { try {
				((SharedKeyRequest)obj).SetAccessKey(value); }
			catch(StorageException ex) { throw new InAzureTableException(ex); }
			}
		}
		[Browsable(true),Category("Table"),Description("The Windows Azure storage account name."),DefaultValue("")]
		public string Account {
			get { try {
				return ((SharedKeyRequest)obj).GetAccountName(); }
			catch(StorageException ex) { throw new InAzureTableException(ex); }
			}
			set { try {
				((SharedKeyRequest)obj).SetAccountName(value); }
			catch(StorageException ex) { throw new InAzureTableException(ex); }
			}
		}
		/// <summary>
		/// Writing this property forwards the value to the client's SetConnected, so it can change
		/// connection state as well as report it.
		/// </summary>
		[Browsable(false),Category("Table"),Description("Shows whether the component is connected."),DefaultValue(false),DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public bool Connected {
			get { try {
				return obj.GetConnected(); }
			catch(StorageException ex) { throw new InAzureTableException(ex); }
			}
			set { try {
				obj.SetConnected(value); }
			catch(StorageException ex) { throw new InAzureTableException(ex); }
			}
		}
		/// <summary>
		/// Reflects the client's current response. The Entity* getters below describe whichever
		/// entity EntityIndex selects.
		/// </summary>
		[Browsable(false),Category("Table"),Description("Returns the number of entities in the response from the server."),ReadOnly(true),DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden),DefaultValue(0)]
		public int EntityCount {
			get { try {
				return obj.GetEntityCount(); }
			catch(StorageException ex) { throw new InAzureTableException(ex); }
			}
		}
		[Browsable(false),Category("Table"),Description("Gets the etag of the current entity."),ReadOnly(true),DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden),DefaultValue("")]
		public string EntityETag {
			get { try {
				return obj.GetEntityEtag(); }
			catch(StorageException ex) { throw new InAzureTableException(ex); }
			}
		}
		/// <summary>
		/// The setter calls SelectEntity rather than storing the number, which switches the current
		/// entity read by EntityETag, EntityPartitionKey, EntityRowKey, EntityURL,
		/// EntityLastModified and EntityProperties.
		/// </summary>
		[Browsable(false),Category("Table"),Description("Indicates the index of the current entity."),DefaultValue(0),DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public int EntityIndex {
			get { try {
				return obj.GetEntityIndex(); }
			catch(StorageException ex) { throw new InAzureTableException(ex); }
			}
			set { try {
				obj.SelectEntity(value); }
			catch(StorageException ex) { throw new InAzureTableException(ex); }
			}
		}
		[Browsable(false),Category("Table"),Description("Gets the last modification date of the current entity."),ReadOnly(true),DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden),DefaultValue("")]
		public string EntityLastModified {
			get { try {
				return obj.GetEntityLastModified(); }
			catch(StorageException ex) { throw new InAzureTableException(ex); }
			}
		}
		[Browsable(false),Category("Table"),Description("Gets the partition key of the current entity."),ReadOnly(true),DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden),DefaultValue("")]
		public string EntityPartitionKey {
			get { try {
				return obj.GetEntityPartitionKey(); }
			catch(StorageException ex) { throw new InAzureTableException(ex); }
			}
		}
		[Browsable(false),Category("Table"),Description("Gets the row key of the current entity."),ReadOnly(true),DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden),DefaultValue("")]
		public string EntityRowKey {
			get { try {
				return obj.GetEntityRowKey(); }
			catch(StorageException ex) { throw new InAzureTableException(ex); }
			}
		}
		[Browsable(false),Category("Table"),Description("Gets the URL of the current entity."),ReadOnly(true),DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden),DefaultValue("")]
		public string EntityURL {
			get { try {
				return obj.GetEntityUrl(); }
			catch(StorageException ex) { throw new InAzureTableException(ex); }
			}
		}
		/// <summary>
		/// Converts between the TableFollowRedirects enum and the client's integer redirect mode in
		/// both directions.
		/// </summary>
		[Browsable(true),Category("Table"),Description("Determines what happens when the server issues a redirect."),DefaultValue(InAzure.TableFollowRedirects.frNever)]
		public InAzure.TableFollowRedirects FollowRedirects {
			get { try {
				return (InAzure.TableFollowRedirects)((BaseTransport)obj).GetFollowRedirects(); }
			catch(StorageException ex) { throw new InAzureTableException(ex); }
			}
			set { try {
				obj.SetFollowRedirects((int)value); }
			catch(StorageException ex) { throw new InAzureTableException(ex); }
			}
		}
		[Browsable(true),Category("Table"),Description("The current status of the component."),ReadOnly(true),DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden),DefaultValue(true)]
		public bool Idle {
			get { try {
				return ((BaseTransport)obj).IsIdle(); }
			catch(StorageException ex) { throw new InAzureTableException(ex); }
			}
		}
		/// <summary>
		/// Stored as the client's Etag, so the condition is the etag value the constructor
		/// initializes to "".
		/// </summary>
		[Browsable(true),Category("Table"),Description("Specifies the condition for which the update/merge/delete should be performed."),DefaultValue("")]
		public string IfMatch {
			get { try {
				return obj.GetEtag(); }
			catch(StorageException ex) { throw new InAzureTableException(ex); }
			}
			set { try {
				obj.SetEtag(value); }
			catch(StorageException ex) { throw new InAzureTableException(ex); }
			}
		}
		[Browsable(true),Category("Table"),Description("The name of the local host or user-assigned IP interface through which connections are initiated or accepted."),DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden),DefaultValue("")]
		public string LocalHost {
			get { try {
				return obj.GetLocalHost(); }
			catch(StorageException ex) { throw new InAzureTableException(ex); }
			}
			set { try {
				obj.SetLocalHost(value); }
			catch(StorageException ex) { throw new InAzureTableException(ex); }
			}
		}
		/// <summary>
		/// NextPartitionKey and NextRowKey hold continuation keys, and NextTableName holds the next
		/// table name. All three are plain client state that can be read or written between list or
		/// query calls.
		/// </summary>
		[Browsable(false),Category("Table"),Description("Indicates the next partition key to be returned in a subsequent query against the table."),DefaultValue(""),DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public string NextPartitionKey {
			get { try {
				return obj.GetNextPartitionKey(); }
			catch(StorageException ex) { throw new InAzureTableException(ex); }
			}
			set { try {
				obj.SetNextPartitionKey(value); }
			catch(StorageException ex) { throw new InAzureTableException(ex); }
			}
		}
		[Browsable(false),Category("Table"),Description("Indicates the next row key to be returned in a subsequent query against the table."),DefaultValue(""),DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public string NextRowKey {
			get { try {
				return obj.GetNextRowKey(); }
			catch(StorageException ex) { throw new InAzureTableException(ex); }
			}
			set { try {
				obj.SetNextRowKey(value); }
			catch(StorageException ex) { throw new InAzureTableException(ex); }
			}
		}
		[Browsable(false),Category("Table"),Description("Indicates the name of the next table in the list, if the list of tables returned is not complete."),DefaultValue(""),DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public string NextTableName {
			get { try {
				return obj.GetNextTableName(); }
			catch(StorageException ex) { throw new InAzureTableException(ex); }
			}
			set { try {
				obj.SetNextTableName(value); }
			catch(StorageException ex) { throw new InAzureTableException(ex); }
			}
		}
		/// <summary>
		/// The getter reads through the SharedKeyRequest view, while the setter calls SetRawHeaders
		/// on the client directly.
		/// </summary>
		[Browsable(false),Category("Table"),Description("Other headers as determined by the user (optional)."),DefaultValue(""),DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public string OtherHeaders {
			get { try {
				return ((SharedKeyRequest)obj).GetRawHeaders(); }
			catch(StorageException ex) { throw new InAzureTableException(ex); }
			}
			set { try {
				obj.SetRawHeaders(value); }
			catch(StorageException ex) { throw new InAzureTableException(ex); }
			}
		}
		[Browsable(false),Category("Table"),Description("The first line of the last server response."),ReadOnly(true),DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden),DefaultValue("")]
		public string StatusLine {
			get { try {
				return ((BaseTransport)obj).GetStatusLine(); }
			catch(StorageException ex) { throw new InAzureTableException(ex); }
			}
		}
		[Browsable(true),Category("Table"),Description("The name of current table."),DefaultValue("")]
		public string TableName {
			get { try {
				return obj.GetTableName(); }
			catch(StorageException ex) { throw new InAzureTableException(ex); }
			}
			set { try {
				obj.SetTableName(value); }
			catch(StorageException ex) { throw new InAzureTableException(ex); }
			}
		}
		/// <summary>
		/// The getter reads through the ClientBase view. The constructor sets it to 60 to match the
		/// DefaultValue attribute.
		/// </summary>
		[Browsable(true),Category("Table"),Description("A timeout for the component."),DefaultValue(60)]
		public int Timeout {
			get { try {
				return ((ClientBase)obj).GetTimeout(); }
			catch(StorageException ex) { throw new InAzureTableException(ex); }
			}
			set { try {
				obj.SetTimeout(value); }
			catch(StorageException ex) { throw new InAzureTableException(ex); }
			}
		}
		/// <summary>
		/// Reads and writes the client's anonymous flag through IsAnonymous and SetAnonymous.
		/// </summary>
		[Browsable(false),Category("Table"),Description("Use SSL to access Azure Blob."),DefaultValue(false),DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public bool UseSSL {
			get { try {
				return ((SharedKeyRequest)obj).IsAnonymous(); }
			catch(StorageException ex) { throw new InAzureTableException(ex); }
			}
			set { try {
				obj.SetAnonymous(value); }
			catch(StorageException ex) { throw new InAzureTableException(ex); }
			}
		}

		/// <summary>
		/// Every public method follows this pattern: validate the runtime key while rtk_pass is
		/// false, forward to the client, and wrap any StorageException in InAzureTableException.
		/// </summary>
		public void AddEntityProperty(string name, int valueType, string value) {
			if(!rtk_pass) { LicenseStore.ValidateRuntimeKey(13, typeof(Table), rtk); rtk_pass = true; }
			try {
		  	obj.AddProperty(name, valueType, value);
		  }
			catch (StorageException ex) {
				throw new InAzureTableException(ex);
		  }
		}

		/// <summary>
		/// The "NodeID" key is answered locally from NodeInfo without consulting the client. Every
		/// other string goes to the client's ConfigurationProvider view.
		/// </summary>
		public string Config(string configurationString) {
			if(!rtk_pass) { LicenseStore.ValidateRuntimeKey(13, typeof(Table), rtk); rtk_pass = true; }
			if(configurationString == "NodeID") return NodeInfo.GetNodeId();
			try {
				return ((ConfigurationProvider)obj).Config(configurationString);
			}
			catch (StorageException ex) {
				throw new InAzureTableException(ex);
			}
		}

		/// <summary>
		/// The client performs the table operation. CreateTable and DeleteTable take no arguments
		/// and pass nothing in.
		/// </summary>
		public void CreateTable() {
			if(!rtk_pass) { LicenseStore.ValidateRuntimeKey(13, typeof(Table), rtk); rtk_pass = true; }
			try {
		  	obj.CreateTable();
		  }
			catch (StorageException ex) {
				throw new InAzureTableException(ex);
		  }
		}

		/// <summary>
		/// The partition key and row key go straight to the client, which may raise events such as
		/// OnStatus or OnError during the request.
		/// </summary>
		public void DeleteEntity(string partitionKey, string rowKey) {
			if(!rtk_pass) { LicenseStore.ValidateRuntimeKey(13, typeof(Table), rtk); rtk_pass = true; }
			try {
		  	obj.DeleteEntity(partitionKey, rowKey);
		  }
			catch (StorageException ex) {
				throw new InAzureTableException(ex);
		  }
		}

		public void DeleteTable() {
			if(!rtk_pass) { LicenseStore.ValidateRuntimeKey(13, typeof(Table), rtk); rtk_pass = true; }
			try {
		  	obj.DeleteTable();
		  }
			catch (StorageException ex) {
				throw new InAzureTableException(ex);
		  }
		}

		/// <summary>
		/// Runs the client's DoEvents through its ClientBase view, behind the same license check.
		/// </summary>
		public void DoEvents() {
			if(!rtk_pass) { LicenseStore.ValidateRuntimeKey(13, typeof(Table), rtk); rtk_pass = true; }
			try {
		  	((ClientBase)obj).DoEvents();
		  }
			catch (StorageException ex) {
				throw new InAzureTableException(ex);
		  }
		}

		/// <summary>
		/// The partition key and row key go to the client. EntityProperties and the other Entity*
		/// getters read from the client's current entity afterwards.
		/// </summary>
		public void GetEntity(string partitionKey, string rowKey) {
			if(!rtk_pass) { LicenseStore.ValidateRuntimeKey(13, typeof(Table), rtk); rtk_pass = true; }
			try {
		  	obj.GetEntity(partitionKey, rowKey);
		  }
			catch (StorageException ex) {
				throw new InAzureTableException(ex);
		  }
		}

		/// <summary>
		/// The partition key and row key go to the client; InsertEntity has no other parameters.
		/// </summary>
		public void InsertEntity(string partitionKey, string rowKey) {
			if(!rtk_pass) { LicenseStore.ValidateRuntimeKey(13, typeof(Table), rtk); rtk_pass = true; }
			try {
		  	obj.InsertEntity(partitionKey, rowKey);
		  }
			catch (StorageException ex) {
				throw new InAzureTableException(ex);
		  }
		}

		/// <summary>
		/// Forwards to the client's Cancel.
		/// </summary>
		public void Interrupt() {
			if(!rtk_pass) { LicenseStore.ValidateRuntimeKey(13, typeof(Table), rtk); rtk_pass = true; }
			try {
		  	obj.Cancel();
		  }
			catch (StorageException ex) {
				throw new InAzureTableException(ex);
		  }
		}

		/// <summary>
		/// Each entity the client lists comes back through FireEntityList, and EntityCount and
		/// EntityIndex read the client's results afterwards.
		/// </summary>
		public void ListEntities() {
			if(!rtk_pass) { LicenseStore.ValidateRuntimeKey(13, typeof(Table), rtk); rtk_pass = true; }
			try {
		  	obj.ListEntities();
		  }
			catch (StorageException ex) {
				throw new InAzureTableException(ex);
		  }
		}

		/// <summary>
		/// Each table the client lists comes back through FireTableList, and the Tables property
		/// reads the client's collected results.
		/// </summary>
		public void ListTables() {
			if(!rtk_pass) { LicenseStore.ValidateRuntimeKey(13, typeof(Table), rtk); rtk_pass = true; }
			try {
		  	obj.ListTables();
		  }
			catch (StorageException ex) {
				throw new InAzureTableException(ex);
		  }
		}

		/// <summary>
		/// Takes no keys and delegates entirely to the client's MergeEntity.
		/// </summary>
		public void MergeEntity() {
			if(!rtk_pass) { LicenseStore.ValidateRuntimeKey(13, typeof(Table), rtk); rtk_pass = true; }
			try {
		  	obj.MergeEntity();
		  }
			catch (StorageException ex) {
				throw new InAzureTableException(ex);
		  }
		}

		/// <summary>
		/// Delegates entirely to the client's Reset. This component keeps no separate state apart
		/// from licensing and event handlers.
		/// </summary>
		public void Reset() {
			if(!rtk_pass) { LicenseStore.ValidateRuntimeKey(13, typeof(Table), rtk); rtk_pass = true; }
			try {
		  	obj.Reset();
		  }
			catch (StorageException ex) {
				throw new InAzureTableException(ex);
		  }
		}

		/// <summary>
		/// Reaches ResetHeaders through the client's BaseTransport view.
		/// </summary>
		public void ResetHeaders() {
			if(!rtk_pass) { LicenseStore.ValidateRuntimeKey(13, typeof(Table), rtk); rtk_pass = true; }
			try {
		  	((BaseTransport)obj).ResetHeaders();
		  }
			catch (StorageException ex) {
				throw new InAzureTableException(ex);
		  }
		}

		/// <summary>
		/// The public name UpdateEntity maps to the client's ReplaceEntity. MergeEntity above maps
		/// to the client's MergeEntity.
		/// </summary>
		public void UpdateEntity() {
			if(!rtk_pass) { LicenseStore.ValidateRuntimeKey(13, typeof(Table), rtk); rtk_pass = true; }
			try {
		  	obj.ReplaceEntity();
		  }
			catch (StorageException ex) {
				throw new InAzureTableException(ex);
		  }
		}

	}
}
