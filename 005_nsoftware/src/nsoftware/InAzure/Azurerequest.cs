/*
 * Exposes a REST client for Azure storage requests as a Windows Forms designer component whose
 * responses are parsed as XML. The constructor builds a RestClient, hands it this component and a
 * shared lock object, loads default settings and then runs a license check. Nearly every property
 * and method forwards to a getter, setter or call on that client and rethrows its StorageException
 * as an InAzureAzurerequestException, or as an InAzureException for the list properties. The
 * client raises events by calling the public Fire methods; each one packs its arguments into event
 * args and runs the handlers, either directly or through the InvokeThrough control. A handler
 * exception is reported through OnError and stored as the client's last error. Before doing any
 * work, the public methods repeat the runtime license check unless the rtk_pass flag shows a check
 * already succeeded.
 */
using System;
using System.ComponentModel;
using System.Drawing.Design;
using System.Runtime.CompilerServices;
using App.Caching.Responses;

namespace nsoftware.InAzure {
	/// <summary>
	/// LicenseProvider sets which provider LicenseManager.Validate uses for this type in the
	/// constructor. DefaultEvent makes OnStatus the event a designer opens by default.
	/// </summary>
	[LicenseProvider(typeof(AzurerequestExtraValues))]
	[DefaultEvent("OnStatus")]
	public class Azurerequest : System.ComponentModel.Component, IXmlEvents {
	
		// * Constructors
		// *************************************************
		private RestClient obj;
		/// <summary>
		/// This lock object is shared with the RestClient. Event dispatch through InvokeThrough
		/// holds it while waiting for the UI thread.
		/// </summary>
		private Object syncObj;
		/// <summary>
		/// The control that InvokeThrough sets. When it is null, or when the Fire method already
		/// runs on the control's thread, handlers run on the thread that raised the event.
		/// </summary>
		private System.Windows.Forms.Control invoker;

		/// <summary>
		/// Returns null as written. GetHttpContext passes that value on, and the constructor treats
		/// only a non-null result as a hosted web context.
		/// </summary>
		private static object GetHttpContextBase() {
			return null;
		}

		/// <summary>
		/// Any exception is turned into null, so this lookup can never make the constructor throw.
		/// A null result sends the constructor to the plain LicenseManager.Validate path.
		/// </summary>
		private static object GetHttpContext() {
			try {
				return GetHttpContextBase();
			} catch {
				return null;
			}
		}

		/// <summary>
		/// Passes no container and no runtime key, so licensing falls to the machine license or
		/// LicenseManager validation.
		/// </summary>
		public Azurerequest() : this(null, null) {	
		}
		/// <summary>
		/// Passes an explicit runtime key, which the constructor stores in rtk and checks at once
		/// with LicenseStore.
		/// </summary>
		public Azurerequest(string rtk) : this(null, rtk) {
		}
		/// <summary>
		/// Passes a designer container so the component is disposed along with that container.
		/// </summary>
		public Azurerequest(IContainer container) : this(container, null) {
		}
		
		/// <summary>
		/// Becomes true once a license check has passed. Each public method tests this flag before
		/// its work and runs LicenseStore.CheckRuntimeLicense only while it is false. The
		/// LicenseManager.Validate paths never set it, so after those paths the first method call
		/// still checks rtk.
		/// </summary>
		bool rtk_pass = false;
		/// <summary>
		/// Does its steps in this order: join the container, build and configure the client, then
		/// license. The client exists before the license check, so Dispose can release it even if
		/// licensing throws later in this constructor.
		/// </summary>
		public Azurerequest(IContainer container, string rtk) {	
			if (container!=null){
				// Once added, the container disposes this component when the container itself is
				// disposed.
				container.Add(this);
			}

			try {
				// The lock object must exist before the RestClient is built, because the client
				// receives it. The Fire methods lock the same object while they wait on the UI
				// thread.
				syncObj = new Object();
				// The client gets this component as its first argument, which lets it call back
				// into the Fire methods below.
				this.obj = new RestClient(this, syncObj);
				((SharedKeyRequest) obj).SetAccessKey("");
				// These defaults match the DefaultValue attributes on the properties that read
				// them back: empty strings, BuildDOM and Validate true, Timeout 60 and
				// TransferredDataLimit 0. A designer compares a property against its DefaultValue
				// to decide whether to serialize it.
				obj.SetAccountName("");
				obj.SetApiVersion("");
				obj.SetBuildDom(true);
				obj.SetFollowRedirects(0);
				((ILocalFileSettings) obj).SetLocalFile("");
				obj.SetAuthScheme(0);
				obj.SetTimeout(60);
				obj.SetTransferredDataLimit(0L);
				obj.SetValidate(true);
				obj.SetXErrorPath("");
				// If any setter above throws a StorageException, the catch that follows skips the
				// remaining defaults without stopping construction.
				obj.SetXPath("");
			} catch(StorageException) {
			}
			// A machine-wide license makes the rtk_pass check in every method pass at once,
			// without storing a key.
			if (ConfigurationProvider.IsLicensed()) rtk_pass = true; 			
			else if (rtk != null) {
				// The key is stored first so the RuntimeLicense getter returns it and later checks
				// can reuse it.
				this.rtk = rtk;
				LicenseStore.CheckRuntimeLicense(14, typeof(Azurerequest), rtk);
				// This runs only if CheckRuntimeLicense returned without throwing.
				rtk_pass = true;
			}
			else {
				// A non-null context together with runtime usage mode selects the branch that
				// swaps the license context below. Otherwise the else branch validates in the
				// current context.
				object hc = GetHttpContext();
				if (hc != null && LicenseManager.CurrentContext.UsageMode == LicenseUsageMode.Runtime)
				{
					// Locking typeof(LicenseManager) makes concurrent constructors take turns.
					// Each one changes the process-wide CurrentContext and must restore it before
					// another reads it.
					lock(typeof(LicenseManager))
					{
						// Saves the caller's context so the finally block can put it back whether
						// validation passes or throws.
						LicenseContext currentContext = LicenseManager.CurrentContext;
						try
						{
							// A RuntimeLicenseContext is installed so validation runs with runtime
							// rules rather than design-time rules. This must happen before
							// LockContext, because a locked context cannot be replaced.
							LicenseManager.CurrentContext = new RuntimeLicenseContext();
							// Locks the context under the static licenseManagerLock key.
							// UnlockContext needs that same key, which is why the key is a shared
							// static rather than per instance.
							LicenseManager.LockContext(licenseManagerLock);
							// The License returned here is not kept, so lob stays null on this
							// path. Any exception, including a failed validation, is swallowed by
							// the catch that follows.
							LicenseManager.Validate(typeof(Azurerequest), this);							
						}
						catch (Exception) {

						}
						finally
						{
							// Unlock comes before restoring CurrentContext, because the restore
							// would fail while the context is still locked.
							LicenseManager.UnlockContext(licenseManagerLock);
							LicenseManager.CurrentContext = currentContext;
						}
					}
				}
				else {	
					// LicenseManager.Validate throws a LicenseException when no valid license is
					// found, so an unlicensed construction fails here. The returned License is
					// kept in lob so MyDispose can release it.
					lob = LicenseManager.Validate(typeof(Azurerequest), this);
				}
			}
		}

		/// <summary>
		/// Releases the license before the client. lob is set to null so a second call does not
		/// dispose it again.
		/// </summary>
		void MyDispose() {
			if(lob != null) { 
				lob.Dispose();
				lob = null;
			}
			// Disposing the client ends its connection work. Calls made after this, including Fire
			// callbacks that read obj.GetCharset, reach a disposed client.
			if(obj != null) obj.Dispose();
		}

		/// <summary>
		/// Holds the runtime key set through the constructor, the RuntimeLicense setter or the
		/// getter's lazy lookup. The rtk_pass checks pass it to LicenseStore, even when it is null.
		/// </summary>
		private string rtk;

		[Description("Runtime license key (derived automatically from the development license).")]
		[DefaultValue(""), Category("AzureRequest"), Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
		public string RuntimeLicense {
			// A null or empty key triggers a lookup through LicenseStore, and a found key is
			// cached in rtk. A lookup that throws is ignored, and the getter then returns an empty
			// string instead of null.
			get { 
				if (rtk == null || rtk.Length <= 0) {
					try{
						int ret_code = 0;
						// ret_code receives a status from the lookup that this getter does not
						// examine.
						rtk = LicenseStore.GetRuntimeLicense(14, typeof(Azurerequest), ref ret_code);
					} catch(Exception) {
					}
				}
				
				return rtk == null ? "" : rtk;
			}
			// A null or empty value is ignored and keeps the current key. The value "-" clears it:
			// the first check stores "-" because its length is 1, then the second check replaces
			// it with null. The next get then runs the lookup again.
			set { 
				if (value != null && value.Length > 0) rtk = value;
				if (value == "-") rtk = null;
			}
		}

		/// <summary>
		/// The finally block makes sure base Component disposal, which also removes the component
		/// from its container site, happens even when MyDispose throws.
		/// </summary>
		protected override void Dispose(bool disposing) {
			try {
				MyDispose();
			} finally {
				base.Dispose(disposing);
			}
		}

		/// <summary>
		/// The License returned by LicenseManager.Validate in the constructor. It is null on the
		/// context-swap path and when the machine-wide or explicit-key checks succeed.
		/// </summary>
		private System.ComponentModel.License lob;

		// a shared object to lock on for ASP contexts (determining license's validity)
		private static readonly object licenseManagerLock = new object();

		// * Properties (Design)
		// ***************************************************

		[DefaultValue("Azure Integrator V2 - www.componentvendor.example")]
		[ParenthesizePropertyName(true)]
		[Description("Information about the component. Click to visit the product web page.")]
		[Editor(typeof(AboutAzurerequestTypeEditor), typeof(UITypeEditor))]
		public string About {
			// Always returns the fixed text. The empty setter lets the designer show the property
			// as editable without storing anything.
			get { return "Azure Integrator V2 [Build 5050]";}
			set { }
		}

		// * Events
		// *************************************************

		// OnCharacters event.
		[Description("Fired for plain text segments of the input stream.")]
		public event OnCharactersHandler OnCharacters {
			// With MethodImplOptions.Synchronized, each add and remove locks this instance, so
			// subscriptions from different threads cannot lose each other's changes to the backing
			// delegate. The same attribute guards every event below.
			[MethodImpl(MethodImplOptions.Synchronized)]
			add { _OnCharacters += value; }
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove { _OnCharacters -= value; }
		}
		/// <summary>
		/// The backing delegate is null while nobody is subscribed. FireCharacters checks that
		/// first and returns without building event args.
		/// </summary>
		private OnCharactersHandler _OnCharacters;
		
		// OnComment event.
		[Description("Fired when a comment section is encountered.")]
		public event OnCommentHandler OnComment {
			[MethodImpl(MethodImplOptions.Synchronized)]
			add { _OnComment += value; }
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove { _OnComment -= value; }
		}
		/// <summary>
		/// As with every backing field here, its Fire method reads this field directly and never
		/// copies it into a local first.
		/// </summary>
		private OnCommentHandler _OnComment;
		
		// OnConnected event.
		[Description("Fired immediately after a connection completes (or fails).")]
		public event OnConnectedHandler OnConnected {
			[MethodImpl(MethodImplOptions.Synchronized)]
			add { _OnConnected += value; }
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove { _OnConnected -= value; }
		}
		/// <summary>
		/// FireConnected reads this field and receives the status code and description from the
		/// client.
		/// </summary>
		private OnConnectedHandler _OnConnected;
		
		// OnConnectionStatus event.
		[Description("Fired to indicate changes in connection state.")]
		public event OnConnectionStatusHandler OnConnectionStatus {
			[MethodImpl(MethodImplOptions.Synchronized)]
			add { _OnConnectionStatus += value; }
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove { _OnConnectionStatus -= value; }
		}
		/// <summary>
		/// FireConnectionStatus also carries a connectionEvent string alongside the status code and
		/// description.
		/// </summary>
		private OnConnectionStatusHandler _OnConnectionStatus;
		
		// OnDisconnected event.
		[Description("Fired when a connection is closed.")]
		public event OnDisconnectedHandler OnDisconnected {
			[MethodImpl(MethodImplOptions.Synchronized)]
			add { _OnDisconnected += value; }
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove { _OnDisconnected -= value; }
		}
		/// <summary>
		/// FireDisconnected receives the same pair of values as FireConnected.
		/// </summary>
		private OnDisconnectedHandler _OnDisconnected;
		
		// OnEndElement event.
		[Description("Fired when an end-element tag is encountered.")]
		public event OnEndElementHandler OnEndElement {
			[MethodImpl(MethodImplOptions.Synchronized)]
			add { _OnEndElement += value; }
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove { _OnEndElement -= value; }
		}
		/// <summary>
		/// FireEndElement and FireStartElement both fill namespace, local name, qualified name and
		/// an isEmpty flag.
		/// </summary>
		private OnEndElementHandler _OnEndElement;
		
		// OnEndPrefixMapping event.
		[Description("Fired when leaving the scope of a namespace declaration.")]
		public event OnEndPrefixMappingHandler OnEndPrefixMapping {
			[MethodImpl(MethodImplOptions.Synchronized)]
			add { _OnEndPrefixMapping += value; }
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove { _OnEndPrefixMapping -= value; }
		}
		/// <summary>
		/// FireEndPrefixMapping receives only the prefix whose scope is closing.
		/// </summary>
		private OnEndPrefixMappingHandler _OnEndPrefixMapping;
		
		// OnError event.
		[Description("Information about errors during data delivery.")]
		public event OnErrorHandler OnError {
			[MethodImpl(MethodImplOptions.Synchronized)]
			add { _OnError += value; }
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove { _OnError -= value; }
		}
		/// <summary>
		/// Besides FireError, every other Fire method invokes this field directly when its own
		/// handler throws.
		/// </summary>
		private OnErrorHandler _OnError;
		
		// OnEvalEntity event.
		[Description("Fired every time an entity needs to be evaluated.")]
		public event OnEvalEntityHandler OnEvalEntity {
			[MethodImpl(MethodImplOptions.Synchronized)]
			add { _OnEvalEntity += value; }
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove { _OnEvalEntity -= value; }
		}
		/// <summary>
		/// FireEvalEntity uses this event for two-way exchange: the handler can replace the entity
		/// value, and the new value goes back to the caller.
		/// </summary>
		private OnEvalEntityHandler _OnEvalEntity;
		
		// OnHeader event.
		[Description("Fired every time a header line comes in.")]
		public event OnHeaderHandler OnHeader {
			[MethodImpl(MethodImplOptions.Synchronized)]
			add { _OnHeader += value; }
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove { _OnHeader -= value; }
		}
		/// <summary>
		/// FireHeader raises this once for each field and value it receives from the client.
		/// </summary>
		private OnHeaderHandler _OnHeader;
		
		// OnIgnorableWhitespace event.
		[Description("Fired when a section of ignorable whitespace is encountered.")]
		public event OnIgnorableWhitespaceHandler OnIgnorableWhitespace {
			[MethodImpl(MethodImplOptions.Synchronized)]
			add { _OnIgnorableWhitespace += value; }
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove { _OnIgnorableWhitespace -= value; }
		}
		/// <summary>
		/// FireIgnorableWhitespace forwards its whitespace text unchanged.
		/// </summary>
		private OnIgnorableWhitespaceHandler _OnIgnorableWhitespace;
		
		// OnMeta event.
		[Description("Fired when a meta section is encountered.")]
		public event OnMetaHandler OnMeta {
			[MethodImpl(MethodImplOptions.Synchronized)]
			add { _OnMeta += value; }
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove { _OnMeta -= value; }
		}
		/// <summary>
		/// FireMeta forwards the text of a meta section.
		/// </summary>
		private OnMetaHandler _OnMeta;
		
		// OnPI event.
		[Description("Fired when a processing instruction section is encountered.")]
		public event OnPIHandler OnPI {
			[MethodImpl(MethodImplOptions.Synchronized)]
			add { _OnPI += value; }
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove { _OnPI -= value; }
		}
		/// <summary>
		/// FirePI forwards the text of a processing instruction.
		/// </summary>
		private OnPIHandler _OnPI;
		
		// OnRedirect event.
		[Description("Fired when a redirection is received from the server.")]
		public event OnRedirectHandler OnRedirect {
			[MethodImpl(MethodImplOptions.Synchronized)]
			add { _OnRedirect += value; }
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove { _OnRedirect -= value; }
		}
		/// <summary>
		/// FireRedirect uses this event for two-way exchange: the handler's accept decision is
		/// copied back into the caller's array.
		/// </summary>
		private OnRedirectHandler _OnRedirect;
		
		// OnSpecialSection event.
		[Description("Fired when a special section is encountered.")]
		public event OnSpecialSectionHandler OnSpecialSection {
			[MethodImpl(MethodImplOptions.Synchronized)]
			add { _OnSpecialSection += value; }
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove { _OnSpecialSection -= value; }
		}
		/// <summary>
		/// FireSpecialSection receives a section id and its text.
		/// </summary>
		private OnSpecialSectionHandler _OnSpecialSection;
		
		// OnSSLServerAuthentication event.
		[Description("Fired after the server presents its certificate to the client.")]
		public event OnSSLServerAuthenticationHandler OnSSLServerAuthentication {
			[MethodImpl(MethodImplOptions.Synchronized)]
			add { _OnSSLServerAuthentication += value; }
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove { _OnSSLServerAuthentication -= value; }
		}
		/// <summary>
		/// FireSSLServerAuthentication uses this event for two-way exchange: the handler's accept
		/// decision is returned to the client.
		/// </summary>
		private OnSSLServerAuthenticationHandler _OnSSLServerAuthentication;
		
		// OnSSLStatus event.
		[Description("Shows the progress of the secure connection.")]
		public event OnSSLStatusHandler OnSSLStatus {
			[MethodImpl(MethodImplOptions.Synchronized)]
			add { _OnSSLStatus += value; }
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove { _OnSSLStatus -= value; }
		}
		/// <summary>
		/// FireSSLStatus forwards a single progress message.
		/// </summary>
		private OnSSLStatusHandler _OnSSLStatus;
		
		// OnStartElement event.
		[Description("Fired when a begin-element tag is encountered in the document.")]
		public event OnStartElementHandler OnStartElement {
			[MethodImpl(MethodImplOptions.Synchronized)]
			add { _OnStartElement += value; }
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove { _OnStartElement -= value; }
		}
		/// <summary>
		/// Paired with OnEndElement, and filled with the same four values.
		/// </summary>
		private OnStartElementHandler _OnStartElement;
		
		// OnStartPrefixMapping event.
		[Description("Fired when entering the scope of a namespace declaration.")]
		public event OnStartPrefixMappingHandler OnStartPrefixMapping {
			[MethodImpl(MethodImplOptions.Synchronized)]
			add { _OnStartPrefixMapping += value; }
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove { _OnStartPrefixMapping -= value; }
		}
		/// <summary>
		/// FireStartPrefixMapping receives the prefix and the URI it is bound to.
		/// </summary>
		private OnStartPrefixMappingHandler _OnStartPrefixMapping;
		
		// OnStatus event.
		[Description("Fired when the HTTP status line is received from the server.")]
		public event OnStatusHandler OnStatus {
			[MethodImpl(MethodImplOptions.Synchronized)]
			add { _OnStatus += value; }
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove { _OnStatus -= value; }
		}
		/// <summary>
		/// Matches the DefaultEvent attribute on the class.
		/// </summary>
		private OnStatusHandler _OnStatus;

		[Description("If set to a valid Control, all event calls are synchronized through it.")]
		[DefaultValue((string)null)]
		[Browsable(true)]
		public System.Windows.Forms.Control InvokeThrough {
			// Only this field is stored. Whether marshalling is needed is decided per event by
			// InvokeRequired.
			get { return invoker; }
			// Setting null, or a control on the raising thread, makes handlers run inline.
			set { invoker = value; }
		}

		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[Description("Gets or sets an object that can be used to synchronize access to this component.")]
		[Browsable(false)]
		public object SyncRoot {
			// Both the getter and the setter go straight to the client. This object is separate
			// from the private syncObj field that the Fire methods lock.
			get { return obj.GetSyncRoot(); }
			set { obj.SetSyncRoot(value); }
		}
		
		// fire event internals --------------
		
		// OnCharacters event fire...
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void FireCharacters(byte[] text) {
			// Shows the pattern every Fire method follows. It builds event args only when a
			// handler exists, adds the client's current charset, runs the handlers inline or
			// through the control, and turns any handler exception into an OnError report plus the
			// client's last error. Nothing propagates back to the client.
			if(_OnCharacters != null) {
				AzurerequestCharactersEventArgs e = new AzurerequestCharactersEventArgs();
				// The charset is read from the client on every event, so a charset change takes
				// effect from the next event.
				e.Charset = (string) obj.GetCharset();
				e._TextB = text;
				try {
					// InvokeRequired is true when this thread is not the one that created the
					// control. In that case the handlers must be marshalled to the control's
					// thread.
					if (invoker != null && invoker.InvokeRequired) {
						// The shared lock is held from BeginInvoke until EndInvoke, so the client
						// cannot run other code that locks syncObj while the UI thread runs the
						// handler.
						lock(syncObj) { 
							// BeginInvoke queues the delegate with sender and args on the
							// control's thread and returns at once, so the loop below does the
							// waiting.
							IAsyncResult ar = invoker.BeginInvoke(_OnCharacters, new object[]{this, e});
							// Checks completion, then waits between checks by calling
							// ThreadPacer.Wait with syncObj and 10. A handler that never returns
							// keeps this loop, and the lock, busy.
							while(!ar.IsCompleted) { 
								ThreadPacer.Wait(syncObj, 10); 
							} 
							// Control.EndInvoke rethrows any exception the handler threw on the UI
							// thread. That lets the catch below handle marshalled and inline
							// failures the same way.
							invoker.EndInvoke(ar);
						}
					} else {
						_OnCharacters(this, e);
					}
				} catch(Exception ex) {
					// Error code -1 marks a failure in application handler code rather than in the
					// request. The message keeps the original text after a fixed prefix.
					StorageException iex = new StorageException(ex, -1, "External application error: " + ex.Message);
					// OnError is called directly on the current thread, never through
					// InvokeThrough. An exception from an OnError handler here leaves this method
					// before SetLastError runs.
					if(_OnError != null) {
						AzurerequestErrorEventArgs ee = new AzurerequestErrorEventArgs();
						ee._ErrorCode = iex.GetCode();
						ee._Description = iex.GetMessage();
						_OnError(this, ee);
					}
					// Records the handler failure on the client so later client logic can see it.
					// This step runs only when OnError is absent or returns normally.
					obj.SetLastError(iex);
				}
			}
		}
		
		// OnComment event fire...
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void FireComment(string text) {
			// Same flow as FireCharacters, but the payload is a string in _Text instead of raw
			// bytes.
			if(_OnComment != null) {
				AzurerequestCommentEventArgs e = new AzurerequestCommentEventArgs();
				e.Charset = (string) obj.GetCharset();
				e._Text = text;
				try {
					if (invoker != null && invoker.InvokeRequired) {
						lock(syncObj) { 
							IAsyncResult ar = invoker.BeginInvoke(_OnComment, new object[]{this, e});
							while(!ar.IsCompleted) { 
								ThreadPacer.Wait(syncObj, 10); 
							} 
							invoker.EndInvoke(ar);
						}
					} else {
						_OnComment(this, e);
					}
				} catch(Exception ex) {
					StorageException iex = new StorageException(ex, -1, "External application error: " + ex.Message);
					if(_OnError != null) {
						AzurerequestErrorEventArgs ee = new AzurerequestErrorEventArgs();
						ee._ErrorCode = iex.GetCode();
						ee._Description = iex.GetMessage();
						_OnError(this, ee);
					}
					obj.SetLastError(iex);
				}
			}
		}
		
		// OnConnected event fire...
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void FireConnected(int statusCode, string description) {
			// Same flow as FireCharacters, with a numeric status code and a description.
			if(_OnConnected != null) {
				AzurerequestConnectedEventArgs e = new AzurerequestConnectedEventArgs();
				e.Charset = (string) obj.GetCharset();
				e._StatusCode = statusCode;

				// The description is assigned through a temporary without any conversion, so
				// e._Description holds the same string as the parameter.
				string temp_description = description;
				e._Description = temp_description;

				try {
					if (invoker != null && invoker.InvokeRequired) {
						lock(syncObj) { 
							IAsyncResult ar = invoker.BeginInvoke(_OnConnected, new object[]{this, e});
							while(!ar.IsCompleted) { 
								ThreadPacer.Wait(syncObj, 10); 
							} 
							invoker.EndInvoke(ar);
						}
					} else {
						_OnConnected(this, e);
					}
				} catch(Exception ex) {
					StorageException iex = new StorageException(ex, -1, "External application error: " + ex.Message);
					if(_OnError != null) {
						AzurerequestErrorEventArgs ee = new AzurerequestErrorEventArgs();
						ee._ErrorCode = iex.GetCode();
						ee._Description = iex.GetMessage();
						_OnError(this, ee);
					}
					obj.SetLastError(iex);
				}
			}
		}
		
		// OnConnectionStatus event fire...
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void FireConnectionStatus(string connectionEvent, int statusCode, string description) {
			// Carries three values: the connection event name, a status code and a description.
			if(_OnConnectionStatus != null) {
				AzurerequestConnectionStatusEventArgs e = new AzurerequestConnectionStatusEventArgs();
				e.Charset = (string) obj.GetCharset();
				e._ConnectionEvent = connectionEvent;
				e._StatusCode = statusCode;

				string temp_description = description;
				e._Description = temp_description;

				try {
					if (invoker != null && invoker.InvokeRequired) {
						lock(syncObj) { 
							IAsyncResult ar = invoker.BeginInvoke(_OnConnectionStatus, new object[]{this, e});
							while(!ar.IsCompleted) { 
								ThreadPacer.Wait(syncObj, 10); 
							} 
							invoker.EndInvoke(ar);
						}
					} else {
						_OnConnectionStatus(this, e);
					}
				} catch(Exception ex) {
					StorageException iex = new StorageException(ex, -1, "External application error: " + ex.Message);
					if(_OnError != null) {
						AzurerequestErrorEventArgs ee = new AzurerequestErrorEventArgs();
						ee._ErrorCode = iex.GetCode();
						ee._Description = iex.GetMessage();
						_OnError(this, ee);
					}
					obj.SetLastError(iex);
				}
			}
		}
		
		// OnDisconnected event fire...
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void FireDisconnected(int statusCode, string description) {
			// Same shape as FireConnected, but it raises OnDisconnected.
			if(_OnDisconnected != null) {
				AzurerequestDisconnectedEventArgs e = new AzurerequestDisconnectedEventArgs();
				e.Charset = (string) obj.GetCharset();
				e._StatusCode = statusCode;

				string temp_description = description;
				e._Description = temp_description;

				try {
					if (invoker != null && invoker.InvokeRequired) {
						lock(syncObj) { 
							IAsyncResult ar = invoker.BeginInvoke(_OnDisconnected, new object[]{this, e});
							while(!ar.IsCompleted) { 
								ThreadPacer.Wait(syncObj, 10); 
							} 
							invoker.EndInvoke(ar);
						}
					} else {
						_OnDisconnected(this, e);
					}
				} catch(Exception ex) {
					StorageException iex = new StorageException(ex, -1, "External application error: " + ex.Message);
					if(_OnError != null) {
						AzurerequestErrorEventArgs ee = new AzurerequestErrorEventArgs();
						ee._ErrorCode = iex.GetCode();
						ee._Description = iex.GetMessage();
						_OnError(this, ee);
					}
					obj.SetLastError(iex);
				}
			}
		}
		
		// OnEndElement event fire...
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void FireEndElement(string nameSpace, string element, string QName, bool isEmpty) {
			// Copies all four values into the args before any handler runs. For isEmpty, a handler
			// sees exactly what the client passed.
			if(_OnEndElement != null) {
				AzurerequestEndElementEventArgs e = new AzurerequestEndElementEventArgs();
				e.Charset = (string) obj.GetCharset();
				e._Namespace = nameSpace;
				e._Element = element;
				e._QName = QName;
				e._IsEmpty = isEmpty;
				try {
					if (invoker != null && invoker.InvokeRequired) {
						lock(syncObj) { 
							IAsyncResult ar = invoker.BeginInvoke(_OnEndElement, new object[]{this, e});
							while(!ar.IsCompleted) { 
								ThreadPacer.Wait(syncObj, 10); 
							} 
							invoker.EndInvoke(ar);
						}
					} else {
						_OnEndElement(this, e);
					}
				} catch(Exception ex) {
					StorageException iex = new StorageException(ex, -1, "External application error: " + ex.Message);
					if(_OnError != null) {
						AzurerequestErrorEventArgs ee = new AzurerequestErrorEventArgs();
						ee._ErrorCode = iex.GetCode();
						ee._Description = iex.GetMessage();
						_OnError(this, ee);
					}
					obj.SetLastError(iex);
				}
			}
		}
		
		// OnEndPrefixMapping event fire...
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void FireEndPrefixMapping(string prefix) {
			// Only the prefix is passed, and the args get the same charset as every other event.
			if(_OnEndPrefixMapping != null) {
				AzurerequestEndPrefixMappingEventArgs e = new AzurerequestEndPrefixMappingEventArgs();
				e.Charset = (string) obj.GetCharset();
				e._Prefix = prefix;
				try {
					if (invoker != null && invoker.InvokeRequired) {
						lock(syncObj) { 
							IAsyncResult ar = invoker.BeginInvoke(_OnEndPrefixMapping, new object[]{this, e});
							while(!ar.IsCompleted) { 
								ThreadPacer.Wait(syncObj, 10); 
							} 
							invoker.EndInvoke(ar);
						}
					} else {
						_OnEndPrefixMapping(this, e);
					}
				} catch(Exception ex) {
					StorageException iex = new StorageException(ex, -1, "External application error: " + ex.Message);
					if(_OnError != null) {
						AzurerequestErrorEventArgs ee = new AzurerequestErrorEventArgs();
						ee._ErrorCode = iex.GetCode();
						ee._Description = iex.GetMessage();
						_OnError(this, ee);
					}
					obj.SetLastError(iex);
				}
			}
		}
		
		// OnError event fire...
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void FireError(int errorCode, string description) {
			// Raises OnError with the caller's code and description. Unlike the other Fire
			// methods, a failing OnError handler is not reported through OnError again; only the
			// client's last error records it.
			if(_OnError != null) {
				AzurerequestErrorEventArgs e = new AzurerequestErrorEventArgs();
				e.Charset = (string) obj.GetCharset();
				e._ErrorCode = errorCode;

				string temp_description = description;
				e._Description = temp_description;

				try {
					if (invoker != null && invoker.InvokeRequired) {
						lock(syncObj) { 
							IAsyncResult ar = invoker.BeginInvoke(_OnError, new object[]{this, e});
							while(!ar.IsCompleted) { 
								ThreadPacer.Wait(syncObj, 10); 
							} 
							invoker.EndInvoke(ar);
						}
					} else {
						_OnError(this, e);
					}
				} catch(Exception ex) {
					StorageException iex = new StorageException(ex, -1, "External application error: " + ex.Message);
					// Only the last error is set here, so an exception from an OnError handler
					// never reaches this method's caller.
					obj.SetLastError(iex);
				}
			}
		}
		
		// OnEvalEntity event fire...
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void FireEvalEntity(string entity, string[] value) {
			// value is a one-element array used as an in and out parameter. value[0] seeds the
			// args and gets the possibly changed result afterwards. The array must have at least
			// one element, or the index throws before the try block. With no handler, value[0] is
			// left untouched.
			if(_OnEvalEntity != null) {
				AzurerequestEvalEntityEventArgs e = new AzurerequestEvalEntityEventArgs();
				e.Charset = (string) obj.GetCharset();
				e._Entity = entity;				e._Value = value[0];
				try {
					if (invoker != null && invoker.InvokeRequired) {
						lock(syncObj) { 
							IAsyncResult ar = invoker.BeginInvoke(_OnEvalEntity, new object[]{this, e});
							while(!ar.IsCompleted) { 
								ThreadPacer.Wait(syncObj, 10); 
							} 
							invoker.EndInvoke(ar);
						}
					} else {
						_OnEvalEntity(this, e);
					}
				} catch(Exception ex) {
					StorageException iex = new StorageException(ex, -1, "External application error: " + ex.Message);
					if(_OnError != null) {
						AzurerequestErrorEventArgs ee = new AzurerequestErrorEventArgs();
						ee._ErrorCode = iex.GetCode();
						ee._Description = iex.GetMessage();
						_OnError(this, ee);
					}
					obj.SetLastError(iex);
				}
				// Runs after the try and catch, so even after a handler failure value[0] gets
				// whatever e._Value holds at that point.
				value[0] = e._Value;
			}
		}
		
		// OnHeader event fire...
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void FireHeader(string field, string value) {
			// Called with one header field and its value; the value goes through a temporary
			// before it is stored.
			if(_OnHeader != null) {
				AzurerequestHeaderEventArgs e = new AzurerequestHeaderEventArgs();
				e.Charset = (string) obj.GetCharset();
				e._Field = field;

				string temp_value = value;
				e._Value = temp_value;

				try {
					if (invoker != null && invoker.InvokeRequired) {
						lock(syncObj) { 
							IAsyncResult ar = invoker.BeginInvoke(_OnHeader, new object[]{this, e});
							while(!ar.IsCompleted) { 
								ThreadPacer.Wait(syncObj, 10); 
							} 
							invoker.EndInvoke(ar);
						}
					} else {
						_OnHeader(this, e);
					}
				} catch(Exception ex) {
					StorageException iex = new StorageException(ex, -1, "External application error: " + ex.Message);
					if(_OnError != null) {
						AzurerequestErrorEventArgs ee = new AzurerequestErrorEventArgs();
						ee._ErrorCode = iex.GetCode();
						ee._Description = iex.GetMessage();
						_OnError(this, ee);
					}
					obj.SetLastError(iex);
				}
			}
		}
		
		// OnIgnorableWhitespace event fire...
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void FireIgnorableWhitespace(string text) {
			// Carries only the whitespace text.
			if(_OnIgnorableWhitespace != null) {
				AzurerequestIgnorableWhitespaceEventArgs e = new AzurerequestIgnorableWhitespaceEventArgs();
				e.Charset = (string) obj.GetCharset();
				e._Text = text;
				try {
					if (invoker != null && invoker.InvokeRequired) {
						lock(syncObj) { 
							IAsyncResult ar = invoker.BeginInvoke(_OnIgnorableWhitespace, new object[]{this, e});
							while(!ar.IsCompleted) { 
								ThreadPacer.Wait(syncObj, 10); 
							} 
							invoker.EndInvoke(ar);
						}
					} else {
						_OnIgnorableWhitespace(this, e);
					}
				} catch(Exception ex) {
					StorageException iex = new StorageException(ex, -1, "External application error: " + ex.Message);
					if(_OnError != null) {
						AzurerequestErrorEventArgs ee = new AzurerequestErrorEventArgs();
						ee._ErrorCode = iex.GetCode();
						ee._Description = iex.GetMessage();
						_OnError(this, ee);
					}
					obj.SetLastError(iex);
				}
			}
		}
		
		// OnMeta event fire...
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void FireMeta(string text) {
			// Carries only the meta text.
			if(_OnMeta != null) {
				AzurerequestMetaEventArgs e = new AzurerequestMetaEventArgs();
				e.Charset = (string) obj.GetCharset();
				e._Text = text;
				try {
					if (invoker != null && invoker.InvokeRequired) {
						lock(syncObj) { 
							IAsyncResult ar = invoker.BeginInvoke(_OnMeta, new object[]{this, e});
							while(!ar.IsCompleted) { 
								ThreadPacer.Wait(syncObj, 10); 
							} 
							invoker.EndInvoke(ar);
						}
					} else {
						_OnMeta(this, e);
					}
				} catch(Exception ex) {
					StorageException iex = new StorageException(ex, -1, "External application error: " + ex.Message);
					if(_OnError != null) {
						AzurerequestErrorEventArgs ee = new AzurerequestErrorEventArgs();
						ee._ErrorCode = iex.GetCode();
						ee._Description = iex.GetMessage();
						_OnError(this, ee);
					}
					obj.SetLastError(iex);
				}
			}
		}
		
		// OnPI event fire...
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void FirePI(string text) {
			// Carries only the processing instruction text.
			if(_OnPI != null) {
				AzurerequestPIEventArgs e = new AzurerequestPIEventArgs();
				e.Charset = (string) obj.GetCharset();
				e._Text = text;
				try {
					if (invoker != null && invoker.InvokeRequired) {
						lock(syncObj) { 
							IAsyncResult ar = invoker.BeginInvoke(_OnPI, new object[]{this, e});
							while(!ar.IsCompleted) { 
								ThreadPacer.Wait(syncObj, 10); 
							} 
							invoker.EndInvoke(ar);
						}
					} else {
						_OnPI(this, e);
					}
				} catch(Exception ex) {
					StorageException iex = new StorageException(ex, -1, "External application error: " + ex.Message);
					if(_OnError != null) {
						AzurerequestErrorEventArgs ee = new AzurerequestErrorEventArgs();
						ee._ErrorCode = iex.GetCode();
						ee._Description = iex.GetMessage();
						_OnError(this, ee);
					}
					obj.SetLastError(iex);
				}
			}
		}
		
		// OnRedirect event fire...
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void FireRedirect(string location, bool[] accept) {
			// accept[0] gives the starting decision for the redirect to location, and after the
			// handlers it receives their decision. For example, if accept[0] is false and a
			// handler sets e._Accept to true, accept[0] becomes true. The array must not be empty.
			if(_OnRedirect != null) {
				AzurerequestRedirectEventArgs e = new AzurerequestRedirectEventArgs();
				e.Charset = (string) obj.GetCharset();
				e._Location = location;				e._Accept = accept[0];
				try {
					if (invoker != null && invoker.InvokeRequired) {
						lock(syncObj) { 
							IAsyncResult ar = invoker.BeginInvoke(_OnRedirect, new object[]{this, e});
							while(!ar.IsCompleted) { 
								ThreadPacer.Wait(syncObj, 10); 
							} 
							invoker.EndInvoke(ar);
						}
					} else {
						_OnRedirect(this, e);
					}
				} catch(Exception ex) {
					StorageException iex = new StorageException(ex, -1, "External application error: " + ex.Message);
					if(_OnError != null) {
						AzurerequestErrorEventArgs ee = new AzurerequestErrorEventArgs();
						ee._ErrorCode = iex.GetCode();
						ee._Description = iex.GetMessage();
						_OnError(this, ee);
					}
					obj.SetLastError(iex);
				}
				// The copy-back also runs after a handler exception, so a decision made before the
				// throw is kept.
				accept[0] = e._Accept;
			}
		}
		
		// OnSpecialSection event fire...
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void FireSpecialSection(string sectionId, string text) {
			// Carries the section id and text, the text passed through a temporary.
			if(_OnSpecialSection != null) {
				AzurerequestSpecialSectionEventArgs e = new AzurerequestSpecialSectionEventArgs();
				e.Charset = (string) obj.GetCharset();
				e._SectionId = sectionId;

				string temp_text = text;
				e._Text = temp_text;

				try {
					if (invoker != null && invoker.InvokeRequired) {
						lock(syncObj) { 
							IAsyncResult ar = invoker.BeginInvoke(_OnSpecialSection, new object[]{this, e});
							while(!ar.IsCompleted) { 
								ThreadPacer.Wait(syncObj, 10); 
							} 
							invoker.EndInvoke(ar);
						}
					} else {
						_OnSpecialSection(this, e);
					}
				} catch(Exception ex) {
					StorageException iex = new StorageException(ex, -1, "External application error: " + ex.Message);
					if(_OnError != null) {
						AzurerequestErrorEventArgs ee = new AzurerequestErrorEventArgs();
						ee._ErrorCode = iex.GetCode();
						ee._Description = iex.GetMessage();
						_OnError(this, ee);
					}
					obj.SetLastError(iex);
				}
			}
		}
		
		// OnSSLServerAuthentication event fire...
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void FireSSLServerAuthentication(byte[] certEncoded, string certSubject, string certIssuer, string status, bool[] accept) {
			// Passes the encoded certificate, subject, issuer and status to the handlers.
			// accept[0] gives the starting decision and receives the handlers' decision at the
			// end. The certificate array is assigned as given.
			if(_OnSSLServerAuthentication != null) {
				AzurerequestSSLServerAuthenticationEventArgs e = new AzurerequestSSLServerAuthenticationEventArgs();
				e.Charset = (string) obj.GetCharset();
				e._CertEncodedB = certEncoded;
				e._CertSubject = certSubject;
				e._CertIssuer = certIssuer;
				e._Status = status;				e._Accept = accept[0];
				try {
					if (invoker != null && invoker.InvokeRequired) {
						lock(syncObj) { 
							IAsyncResult ar = invoker.BeginInvoke(_OnSSLServerAuthentication, new object[]{this, e});
							while(!ar.IsCompleted) { 
								ThreadPacer.Wait(syncObj, 10); 
							} 
							invoker.EndInvoke(ar);
						}
					} else {
						_OnSSLServerAuthentication(this, e);
					}
				} catch(Exception ex) {
					StorageException iex = new StorageException(ex, -1, "External application error: " + ex.Message);
					if(_OnError != null) {
						AzurerequestErrorEventArgs ee = new AzurerequestErrorEventArgs();
						ee._ErrorCode = iex.GetCode();
						ee._Description = iex.GetMessage();
						_OnError(this, ee);
					}
					obj.SetLastError(iex);
				}
				// The client reads accept[0] after this returns to learn whether the handlers
				// accepted the certificate.
				accept[0] = e._Accept;
			}
		}
		
		// OnSSLStatus event fire...
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void FireSSLStatus(string message) {
			// Carries one progress message.
			if(_OnSSLStatus != null) {
				AzurerequestSSLStatusEventArgs e = new AzurerequestSSLStatusEventArgs();
				e.Charset = (string) obj.GetCharset();
				e._Message = message;
				try {
					if (invoker != null && invoker.InvokeRequired) {
						lock(syncObj) { 
							IAsyncResult ar = invoker.BeginInvoke(_OnSSLStatus, new object[]{this, e});
							while(!ar.IsCompleted) { 
								ThreadPacer.Wait(syncObj, 10); 
							} 
							invoker.EndInvoke(ar);
						}
					} else {
						_OnSSLStatus(this, e);
					}
				} catch(Exception ex) {
					StorageException iex = new StorageException(ex, -1, "External application error: " + ex.Message);
					if(_OnError != null) {
						AzurerequestErrorEventArgs ee = new AzurerequestErrorEventArgs();
						ee._ErrorCode = iex.GetCode();
						ee._Description = iex.GetMessage();
						_OnError(this, ee);
					}
					obj.SetLastError(iex);
				}
			}
		}
		
		// OnStartElement event fire...
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void FireStartElement(string nameSpace, string element, string QName, bool isEmpty) {
			// Same four values as FireEndElement, filled in the same order.
			if(_OnStartElement != null) {
				AzurerequestStartElementEventArgs e = new AzurerequestStartElementEventArgs();
				e.Charset = (string) obj.GetCharset();
				e._Namespace = nameSpace;
				e._Element = element;
				e._QName = QName;
				e._IsEmpty = isEmpty;
				try {
					if (invoker != null && invoker.InvokeRequired) {
						lock(syncObj) { 
							IAsyncResult ar = invoker.BeginInvoke(_OnStartElement, new object[]{this, e});
							while(!ar.IsCompleted) { 
								ThreadPacer.Wait(syncObj, 10); 
							} 
							invoker.EndInvoke(ar);
						}
					} else {
						_OnStartElement(this, e);
					}
				} catch(Exception ex) {
					StorageException iex = new StorageException(ex, -1, "External application error: " + ex.Message);
					if(_OnError != null) {
						AzurerequestErrorEventArgs ee = new AzurerequestErrorEventArgs();
						ee._ErrorCode = iex.GetCode();
						ee._Description = iex.GetMessage();
						_OnError(this, ee);
					}
					obj.SetLastError(iex);
				}
			}
		}
		
		// OnStartPrefixMapping event fire...
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void FireStartPrefixMapping(string prefix, string URI) {
			// Carries the prefix and its URI.
			if(_OnStartPrefixMapping != null) {
				AzurerequestStartPrefixMappingEventArgs e = new AzurerequestStartPrefixMappingEventArgs();
				e.Charset = (string) obj.GetCharset();
				e._Prefix = prefix;
				e._URI = URI;
				try {
					if (invoker != null && invoker.InvokeRequired) {
						lock(syncObj) { 
							IAsyncResult ar = invoker.BeginInvoke(_OnStartPrefixMapping, new object[]{this, e});
							while(!ar.IsCompleted) { 
								ThreadPacer.Wait(syncObj, 10); 
							} 
							invoker.EndInvoke(ar);
						}
					} else {
						_OnStartPrefixMapping(this, e);
					}
				} catch(Exception ex) {
					StorageException iex = new StorageException(ex, -1, "External application error: " + ex.Message);
					if(_OnError != null) {
						AzurerequestErrorEventArgs ee = new AzurerequestErrorEventArgs();
						ee._ErrorCode = iex.GetCode();
						ee._Description = iex.GetMessage();
						_OnError(this, ee);
					}
					obj.SetLastError(iex);
				}
			}
		}
		
		// OnStatus event fire...
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void FireStatus(string HTTPVersion, int statusCode, string description) {
			// Carries the HTTP version, the status code and the description from the status line.
			if(_OnStatus != null) {
				AzurerequestStatusEventArgs e = new AzurerequestStatusEventArgs();
				e.Charset = (string) obj.GetCharset();
				e._HTTPVersion = HTTPVersion;
				e._StatusCode = statusCode;

				string temp_description = description;
				e._Description = temp_description;

				try {
					if (invoker != null && invoker.InvokeRequired) {
						lock(syncObj) { 
							IAsyncResult ar = invoker.BeginInvoke(_OnStatus, new object[]{this, e});
							while(!ar.IsCompleted) { 
								ThreadPacer.Wait(syncObj, 10); 
							} 
							invoker.EndInvoke(ar);
						}
					} else {
						_OnStatus(this, e);
					}
				} catch(Exception ex) {
					StorageException iex = new StorageException(ex, -1, "External application error: " + ex.Message);
					if(_OnError != null) {
						AzurerequestErrorEventArgs ee = new AzurerequestErrorEventArgs();
						ee._ErrorCode = iex.GetCode();
						ee._Description = iex.GetMessage();
						_OnError(this, ee);
					}
					obj.SetLastError(iex);
				}
			}
		}

		// Events Definitions -------------

		// OnCharacters
		public delegate void OnCharactersHandler(object sender, AzurerequestCharactersEventArgs e);

		// OnComment
		public delegate void OnCommentHandler(object sender, AzurerequestCommentEventArgs e);

		// OnConnected
		public delegate void OnConnectedHandler(object sender, AzurerequestConnectedEventArgs e);

		// OnConnectionStatus
		public delegate void OnConnectionStatusHandler(object sender, AzurerequestConnectionStatusEventArgs e);

		// OnDisconnected
		public delegate void OnDisconnectedHandler(object sender, AzurerequestDisconnectedEventArgs e);

		// OnEndElement
		public delegate void OnEndElementHandler(object sender, AzurerequestEndElementEventArgs e);

		// OnEndPrefixMapping
		public delegate void OnEndPrefixMappingHandler(object sender, AzurerequestEndPrefixMappingEventArgs e);

		// OnError
		public delegate void OnErrorHandler(object sender, AzurerequestErrorEventArgs e);

		// OnEvalEntity
		public delegate void OnEvalEntityHandler(object sender, AzurerequestEvalEntityEventArgs e);

		// OnHeader
		public delegate void OnHeaderHandler(object sender, AzurerequestHeaderEventArgs e);

		// OnIgnorableWhitespace
		public delegate void OnIgnorableWhitespaceHandler(object sender, AzurerequestIgnorableWhitespaceEventArgs e);

		// OnMeta
		public delegate void OnMetaHandler(object sender, AzurerequestMetaEventArgs e);

		// OnPI
		public delegate void OnPIHandler(object sender, AzurerequestPIEventArgs e);

		// OnRedirect
		public delegate void OnRedirectHandler(object sender, AzurerequestRedirectEventArgs e);

		// OnSSLServerAuthentication
		public delegate void OnSSLServerAuthenticationHandler(object sender, AzurerequestSSLServerAuthenticationEventArgs e);

		// OnSSLStatus
		public delegate void OnSSLStatusHandler(object sender, AzurerequestSSLStatusEventArgs e);

		// OnSpecialSection
		public delegate void OnSpecialSectionHandler(object sender, AzurerequestSpecialSectionEventArgs e);

		// OnStartElement
		public delegate void OnStartElementHandler(object sender, AzurerequestStartElementEventArgs e);

		// OnStartPrefixMapping
		public delegate void OnStartPrefixMappingHandler(object sender, AzurerequestStartPrefixMappingEventArgs e);

		// OnStatus
		public delegate void OnStatusHandler(object sender, AzurerequestStatusEventArgs e);

		
		// * Properties (Runtime and Design)
		// ****************************************************

		[Description("A set of properties related to firewall access.")]
		[Category("AzureRequest")]
		[Browsable(true), DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
		public Firewall Firewall
        {
			// Builds a new Firewall wrapper around the client's settings on each read, so two
			// reads return different objects. A null setting stays null.
			get {
				try { 
					FirewallSettings ret = obj.GetFirewall(); 
					return ret == null ? null : new Firewall(ret);
				} catch(StorageException tie) {
					throw new InAzureAzurerequestException(tie);
				}
			}
			set {
				try {
					// A null value clears the client's firewall settings. Otherwise the unwrapped
					// settings object goes to the client.
					obj.SetFirewall(value == null ? null : value.Unwrap()); 
				} catch(StorageException tie) {
					throw new InAzureAzurerequestException(tie);
				}
			}
		}

		/// <summary>
		/// The designer calls ShouldSerialize methods by naming convention, and writes Firewall
		/// only when it is non-null. Reading Firewall here can throw like any other read.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		private bool ShouldSerializeFirewall() { return Firewall != null; }

		[Description("A collection of namespaces in the current stack.")]
		[Category("AzureRequest")]
		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
		public XMLNamespaceList Namespaces
        {
			get {
				try { 
					// Each read wraps the client's namespace data in a new XMLNamespaceList. These
					// list properties rethrow as InAzureException, not
					// InAzureAzurerequestException.
					return new XMLNamespaceList(obj.GetNamespaces(), true);
				} catch(StorageException tie) {
					throw new InAzureException(tie);
				}
			}
		}

		[Description("Parameters to be sent in the request.")]
		[Category("AzureRequest")]
		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
		public AzureParamList Parameters
        {
			get {
				try { 
					// Builds a new AzureParamList over the client's parameters on each read.
					// AddParameter is another way to add entries.
					return new AzureParamList(obj.GetParameters(), false);
				} catch(StorageException tie) {
					throw new InAzureException(tie);
				}
			}
		}

		[Description("Collection of headers returned from the last request.")]
		[Category("AzureRequest")]
		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
		public HeaderList ParsedHeaders
        {
			get {
				try { 
					// The headers come through the client's BaseTransport view and are wrapped in
					// a new HeaderList on each read.
					return new HeaderList(((BaseTransport)obj).GetParsedHeaders(), true);
				} catch(StorageException tie) {
					throw new InAzureException(tie);
				}
			}
		}

		[Description("A set of properties related to proxy access.")]
		[Category("AzureRequest")]
		[Browsable(true), DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
		public Proxy Proxy
        {
			get {
				try { 
					// Reads the proxy settings through BaseTransport but writes them straight
					// through the client. A null proxy comes back as null.
					ProxySettings ret = ((BaseTransport)obj).GetProxy(); 
					return ret == null ? null : new Proxy(ret);
				} catch(StorageException tie) {
					throw new InAzureAzurerequestException(tie);
				}
			}
			set {
				try {
					obj.SetProxy(value == null ? null : value.Unwrap()); 
				} catch(StorageException tie) {
					throw new InAzureAzurerequestException(tie);
				}
			}
		}

		/// <summary>
		/// Proxy is serialized only when the client reports settings.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		private bool ShouldSerializeProxy() { return Proxy != null; }

		[Description("Instructs the component to unconditionally accept the server certificate that matches the supplied certificate.")]
		[Category("AzureRequest")]
		[Editor(typeof(CertificateUITypeEditor), typeof(UITypeEditor))]
		[Browsable(true), DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
		public Certificate SSLAcceptServerCert
        {
			get {
				try { 
					// Wraps the client's Certificate2 in a new Certificate on each read.
					Certificate2 ret = obj.GetSSLAcceptServerCert(); 
					return ret == null ? null : new Certificate(ret);
				} catch(StorageException tie) {
					throw new InAzureAzurerequestException(tie);
				}
			}
			set {
				try {
					obj.SetSSLAcceptServerCert(value == null ? null : value.Unwrap()); 
				} catch(StorageException tie) {
					throw new InAzureAzurerequestException(tie);
				}
			}
		}

		/// <summary>
		/// Serialized only while a certificate is set.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		private bool ShouldSerializeSSLAcceptServerCert() { return SSLAcceptServerCert != null; }

		[Description("The certificate to be used during SSL negotiation.")]
		[Category("AzureRequest")]
		[Editor(typeof(CertificateUITypeEditor), typeof(UITypeEditor))]
		[Browsable(true), DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
		public Certificate SSLCert
        {
			get {
				try { 
					// Read and write use the same null-to-null mapping as the accepted server
					// certificate.
					Certificate2 ret = obj.GetSSLCert(); 
					return ret == null ? null : new Certificate(ret);
				} catch(StorageException tie) {
					throw new InAzureAzurerequestException(tie);
				}
			}
			set {
				try {
					obj.SetSSLCert(value == null ? null : value.Unwrap()); 
				} catch(StorageException tie) {
					throw new InAzureAzurerequestException(tie);
				}
			}
		}

		/// <summary>
		/// Serialized only while a client certificate is set.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		private bool ShouldSerializeSSLCert() { return SSLCert != null; }

		[Description("The server certificate for the last established connection.")]
		[Category("AzureRequest")]
		[Browsable(true), DesignerSerializationVisibility(DesignerSerializationVisibility.Content), ReadOnly(true)]
		public Certificate SSLServerCert
        {
			get {
				try { 
					// Reports the certificate from the last connection, wrapped in a new object.
					// The property is read-only, so there is no setter.
					Certificate2 ret = obj.GetSSLServerCert(); 
					return ret == null ? null : new Certificate(ret);
				} catch(StorageException tie) {
					throw new InAzureAzurerequestException(tie);
				}
			}
		}

		/// <summary>
		/// Always false, so the designer never writes this run-time-only certificate.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		private bool ShouldSerializeSSLServerCert() { return false; }

		[Description("A collection of attributes of the current element.")]
		[Category("AzureRequest")]
		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
		public XMLAttributeList XAttributes
        {
			get {
				try { 
					// Gives a new wrapper over the client's attributes for its current element on
					// each read.
					return new XMLAttributeList(obj.GetXAttributes(), true);
				} catch(StorageException tie) {
					throw new InAzureException(tie);
				}
			}
		}

		[Description("Collection of child elements of the current element.")]
		[Category("AzureRequest")]
		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
		public XMLElementList XChildren
        {
			get {
				try { 
					// Gives a new wrapper over the child elements of the client's current element.
					return new XMLElementList(obj.GetXChildren(), true);
				} catch(StorageException tie) {
					throw new InAzureException(tie);
				}
			}
		}
		
		[Description("The Windows Azure access key.")]
		[Category("AzureRequest")]
		[Browsable(true)]
		[DefaultValue("")]
		public string AccessKey
        {
			get {
				try {
					// The key is read and written through the client's SharedKeyRequest view, the
					// same cast the constructor used for the empty default.
					return (string)((SharedKeyRequest)obj).GetAccessKey();
				}catch(StorageException tie) {
					throw new InAzureAzurerequestException(tie);
				}
			}
			set {
				try {
					((SharedKeyRequest)obj).SetAccessKey((string)value);
				}catch(StorageException tie) {
					throw new InAzureAzurerequestException(tie);
				}
			}
		}

		[Description("The Windows Azure storage account name.")]
		[Category("AzureRequest")]
		[Browsable(true)]
		[DefaultValue("")]
		public string Account
        {
			get {
				try {
					// The getter goes through the SharedKeyRequest cast while the setter calls the
					// client directly.
					return (string)((SharedKeyRequest)obj).GetAccountName();
				}catch(StorageException tie) {
					throw new InAzureAzurerequestException(tie);
				}
			}
			set {
				try {
					obj.SetAccountName((string)value);
				}catch(StorageException tie) {
					throw new InAzureAzurerequestException(tie);
				}
			}
		}

		[Description("Version of the API you're using to submit a transaction.")]
		[Category("AzureRequest")]
		[Browsable(true)]
		[DefaultValue("")]
		public string APIVersion
        {
			get {
				try {
					// Holds the API version string passed to the client, empty by default.
					return (string)obj.GetApiVersion();
				}catch(StorageException tie) {
					throw new InAzureAzurerequestException(tie);
				}
			}
			set {
				try {
					obj.SetApiVersion((string)value);
				}catch(StorageException tie) {
					throw new InAzureAzurerequestException(tie);
				}
			}
		}

		[Description("When True, an internal object model of the XML document is created.")]
		[Category("AzureRequest")]
		[Browsable(true)]
		[DefaultValue(true)]
		public bool BuildDOM
        {
			get {
				try {
					// Pass-through to the client's setting. Its constructor default, true, matches
					// the attribute.
					return (bool)obj.GetBuildDom();
				}catch(StorageException tie) {
					throw new InAzureAzurerequestException(tie);
				}
			}
			set {
				try {
					obj.SetBuildDom((bool)value);
				}catch(StorageException tie) {
					throw new InAzureAzurerequestException(tie);
				}
			}
		}

		[Description("Shows whether the component is connected.")]
		[Category("AzureRequest")]
		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[DefaultValue(false)]
		public bool Connected
        {
			get {
				try {
					// A runtime-only property hidden from the designer. Writing it forwards the
					// requested state to the client's SetConnected.
					return (bool)obj.GetConnected();
				}catch(StorageException tie) {
					throw new InAzureAzurerequestException(tie);
				}
			}
			set {
				try {
					obj.SetConnected((bool)value);
				}catch(StorageException tie) {
					throw new InAzureAzurerequestException(tie);
				}
			}
		}

		[Description("Content type for posts and puts.")]
		[Category("AzureRequest")]
		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[DefaultValue("")]
		public string ContentType
        {
			get {
				try {
					// Reads and writes the content type through the BaseTransport view.
					return (string)((BaseTransport)obj).GetContentType();
				}catch(StorageException tie) {
					throw new InAzureAzurerequestException(tie);
				}
			}
			set {
				try {
					((BaseTransport)obj).SetContentType((string)value);
				}catch(StorageException tie) {
					throw new InAzureAzurerequestException(tie);
				}
			}
		}

		[Description("Determines what happens when the server issues a redirect.")]
		[Category("AzureRequest")]
		[Browsable(true)]
		[DefaultValue(AzurerequestFollowRedirects.frNever)]
		public AzurerequestFollowRedirects FollowRedirects
        {
			get {
				try {
					// The client's int is cast to the enum without a range check, and the setter
					// casts the enum back to int. The constructor stored 0.
					return (AzurerequestFollowRedirects)((BaseTransport)obj).GetFollowRedirects();
				}catch(StorageException tie) {
					throw new InAzureAzurerequestException(tie);
				}
			}
			set {
				try {
					obj.SetFollowRedirects((int)value);
				}catch(StorageException tie) {
					throw new InAzureAzurerequestException(tie);
				}
			}
		}

		[Description("The HTTP method used for the request.")]
		[Category("AzureRequest")]
		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[DefaultValue("")]
		public string HTTPMethod
        {
			get {
				try {
					// The getter casts to BaseTransport while the setter calls the client
					// directly.
					return (string)((BaseTransport)obj).GetHttpMethod();
				}catch(StorageException tie) {
					throw new InAzureAzurerequestException(tie);
				}
			}
			set {
				try {
					obj.SetHttpMethod((string)value);
				}catch(StorageException tie) {
					throw new InAzureAzurerequestException(tie);
				}
			}
		}

		[Description("The current status of the component.")]
		[Category("AzureRequest")]
		[Browsable(true)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[DefaultValue(true)]
		[ReadOnly(true)]
		public bool Idle
        {
			get {
				try {
					// Read-only and hidden from serialization; the value comes straight from the
					// client.
					return (bool)((BaseTransport)obj).GetIdle();
				}catch(StorageException tie) {
					throw new InAzureAzurerequestException(tie);
				}
			}
		}

		[Description("The path to a local file for downloading.  If the file exists, it is overwritten.")]
		[Category("AzureRequest")]
		[Browsable(true)]
		[DefaultValue("")]
		public string LocalFile
        {
			get {
				try {
					// The path is read and written through the client's ILocalFileSettings view.
					return (string)((ILocalFileSettings)obj).GetLocalFile();
				}catch(StorageException tie) {
					throw new InAzureAzurerequestException(tie);
				}
			}
			set {
				try {
					((ILocalFileSettings)obj).SetLocalFile((string)value);
				}catch(StorageException tie) {
					throw new InAzureAzurerequestException(tie);
				}
			}
		}

		[Description("The name of the local host or user-assigned IP interface through which connections are initiated or accepted.")]
		[Category("AzureRequest")]
		[Browsable(true)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[DefaultValue("")]
		public string LocalHost
        {
			get {
				try {
					// Forwards the interface name or address to the client.
					return (string)obj.GetLocalHost();
				}catch(StorageException tie) {
					throw new InAzureAzurerequestException(tie);
				}
			}
			set {
				try {
					obj.SetLocalHost((string)value);
				}catch(StorageException tie) {
					throw new InAzureAzurerequestException(tie);
				}
			}
		}

		[Description("Other headers as determined by the user (optional).")]
		[Category("AzureRequest")]
		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[DefaultValue("")]
		public string OtherHeaders
        {
			get {
				try {
					// The raw header string is kept by the client as given.
					return (string)obj.GetRawHeaders();
				}catch(StorageException tie) {
					throw new InAzureAzurerequestException(tie);
				}
			}
			set {
				try {
					obj.SetRawHeaders((string)value);
				}catch(StorageException tie) {
					throw new InAzureAzurerequestException(tie);
				}
			}
		}

		[Description("The data to post with the URL if the POST method is used.")]
		[Category("AzureRequest")]
		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public byte[] PostDataB
        {
			get {
				try {
					// Gives the client's post data as bytes; this class makes no copy.
					return (byte[])((BaseTransport)obj).GetPostData();
				}catch(StorageException tie) {
					throw new InAzureAzurerequestException(tie);
				}
			}
			set {
				try {
					// The setter clones a non-null array, so later changes to the caller's array
					// do not change the post data. A null array clears the post data.
					obj.SetPostData((byte[])value==null ? null : (byte[])((byte[])value).Clone());
				}catch(StorageException tie) {
					throw new InAzureAzurerequestException(tie);
				}
			}
		}

		[Description("The data to post with the URL if the POST method is used.")]
		[Category("AzureRequest")]
		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[DefaultValue("")]
		public string PostData
        {
			get {
				try {
					// Decodes the post bytes with the client's current charset. Changing the
					// charset between a write and a read can change the text that comes back.
					return (string)TextCodec.Decode(((BaseTransport)obj).GetPostData(), obj.GetCharset());
				}catch(StorageException tie) {
					throw new InAzureAzurerequestException(tie);
				}
			}
			set {
				try {
					// Encodes the text with the client's current charset before storing it, so
					// PostDataB then returns the encoded bytes.
					obj.SetPostData(TextCodec.Encode(value, obj.GetCharset()));
				}catch(StorageException tie) {
					throw new InAzureAzurerequestException(tie);
				}
			}
		}
		/// <summary>
		/// Passes value, offset and length to Base64Helper.Slice and stores that result as the post
		/// data, replacing any earlier data. Range errors come from that helper, not from this
		/// method.
		/// </summary>
		public void SetPostData(byte[] value, int offset, int length) {
			try {
				obj.SetPostData(Base64Helper.Slice(value, offset, length));
			}catch(StorageException tie) {
				throw new InAzureAzurerequestException(tie);
			}
		}

		[Description("The first line of the last server response.")]
		[Category("AzureRequest")]
		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[DefaultValue("")]
		[ReadOnly(true)]
		public string StatusLine
        {
			get {
				try {
					// Holds the first response line as the client recorded it.
					return (string)((BaseTransport)obj).GetStatusLine();
				}catch(StorageException tie) {
					throw new InAzureAzurerequestException(tie);
				}
			}
		}

		[Description("The type of store the for which the request is being built.")]
		[Category("AzureRequest")]
		[Browsable(true)]
		[DefaultValue(AzurerequestStoreTypes.stBlobQueue)]
		public AzurerequestStoreTypes StoreType
        {
			get {
				try {
					// The store type is kept as the client's auth scheme number. Reads cast it to
					// the enum and writes cast the enum to int, and the constructor stores 0.
					return (AzurerequestStoreTypes)obj.GetAuthScheme();
				}catch(StorageException tie) {
					throw new InAzureAzurerequestException(tie);
				}
			}
			set {
				try {
					obj.SetAuthScheme((int)value);
				}catch(StorageException tie) {
					throw new InAzureAzurerequestException(tie);
				}
			}
		}

		[Description("A timeout for the component.")]
		[Category("AzureRequest")]
		[Browsable(true)]
		[DefaultValue(60)]
		public int Timeout
        {
			get {
				try {
					// The getter reads through the ClientBase view while the setter calls the
					// client directly. The constructor default is 60.
					return (int)((ClientBase)obj).GetTimeout();
				}catch(StorageException tie) {
					throw new InAzureAzurerequestException(tie);
				}
			}
			set {
				try {
					obj.SetTimeout((int)value);
				}catch(StorageException tie) {
					throw new InAzureAzurerequestException(tie);
				}
			}
		}

		[Description("The contents of the last response from the server.")]
		[Category("AzureRequest")]
		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[ReadOnly(true)]
		public byte[] TransferredDataB
        {
			get {
				try {
					// The raw response bytes as the client returns them.
					return (byte[])((BaseTransport)obj).GetTransferredData();
				}catch(StorageException tie) {
					throw new InAzureAzurerequestException(tie);
				}
			}
		}

		[Description("The contents of the last response from the server.")]
		[Category("AzureRequest")]
		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[DefaultValue("")]
		public string TransferredData
        {
			get {
				try {
					// Decodes the response with the client's charset at the time of the read.
					return (string)TextCodec.Decode(((BaseTransport)obj).GetTransferredData(), obj.GetCharset());
				}catch(StorageException tie) {
					throw new InAzureAzurerequestException(tie);
				}
			}
		}

		[Description("The maximum of bytes of data to be transferred.")]
		[Category("AzureRequest")]
		[Browsable(true)]
		[DefaultValue(0L)]
		public long TransferredDataLimit
        {
			get {
				try {
					// The constructor sets 0L, which matches the attribute default.
					return (long)((BaseTransport)obj).GetTransferredDataLimit();
				}catch(StorageException tie) {
					throw new InAzureAzurerequestException(tie);
				}
			}
			set {
				try {
					obj.SetTransferredDataLimit((long)value);
				}catch(StorageException tie) {
					throw new InAzureAzurerequestException(tie);
				}
			}
		}

		[Description("The full set of headers as received from the server.")]
		[Category("AzureRequest")]
		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[DefaultValue("")]
		[ReadOnly(true)]
		public string TransferredHeaders
        {
			get {
				try {
					// The complete header block from the client, where ParsedHeaders gives the
					// parsed list.
					return (string)((BaseTransport)obj).GetTransferredHeaders();
				}catch(StorageException tie) {
					throw new InAzureAzurerequestException(tie);
				}
			}
		}

		[Description("When True, the parser checks that the document consists of well-formed XML.")]
		[Category("AzureRequest")]
		[Browsable(true)]
		[DefaultValue(true)]
		public bool Validate
        {
			get {
				try {
					// Pass-through to the client. The constructor sets it true.
					return (bool)obj.GetValidate();
				}catch(StorageException tie) {
					throw new InAzureAzurerequestException(tie);
				}
			}
			set {
				try {
					obj.SetValidate((bool)value);
				}catch(StorageException tie) {
					throw new InAzureAzurerequestException(tie);
				}
			}
		}

		[Description("The name of the current element.")]
		[Category("XPath")]
		[Browsable(true)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[DefaultValue("")]
		[ReadOnly(true)]
		public string XElement
        {
			get {
				try {
					// Like the other XPath-category reads, this reports on the client's current
					// element, which the XPath property selects.
					return (string)obj.GetXElement();
				}catch(StorageException tie) {
					throw new InAzureAzurerequestException(tie);
				}
			}
		}

		[Description("An XPath to check the server response for errors.")]
		[Category("AzureRequest")]
		[Browsable(true)]
		[DefaultValue("")]
		public string XErrorPath
        {
			get {
				try {
					// The constructor sets it empty. The client uses this value, not this class.
					return (string)obj.GetXErrorPath();
				}catch(StorageException tie) {
					throw new InAzureAzurerequestException(tie);
				}
			}
			set {
				try {
					obj.SetXErrorPath((string)value);
				}catch(StorageException tie) {
					throw new InAzureAzurerequestException(tie);
				}
			}
		}

		[Description("The namespace of the current element.")]
		[Category("XPath")]
		[Browsable(true)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[DefaultValue("")]
		[ReadOnly(true)]
		public string XNamespace
        {
			get {
				try {
					// Read-only and not serialized.
					return (string)obj.GetXNamespace();
				}catch(StorageException tie) {
					throw new InAzureAzurerequestException(tie);
				}
			}
		}

		[Description("The parent of the current element.")]
		[Category("XPath")]
		[Browsable(true)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[DefaultValue("")]
		[ReadOnly(true)]
		public string XParent
        {
			get {
				try {
					// Read-only and not serialized.
					return (string)obj.GetXParent();
				}catch(StorageException tie) {
					throw new InAzureAzurerequestException(tie);
				}
			}
		}

		[Description("Provides a way to point to a specific element in the response.")]
		[Category("XPath")]
		[Browsable(true)]
		[DefaultValue("")]
		public string XPath
        {
			get {
				try {
					// Setting this moves the client's current element, which changes what
					// XElement, XText and the other XPath reads return.
					return (string)obj.GetXPath();
				}catch(StorageException tie) {
					throw new InAzureAzurerequestException(tie);
				}
			}
			set {
				try {
					obj.SetXPath((string)value);
				}catch(StorageException tie) {
					throw new InAzureAzurerequestException(tie);
				}
			}
		}

		[Description("The prefix of the current element.")]
		[Category("XPath")]
		[Browsable(true)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[DefaultValue("")]
		[ReadOnly(true)]
		public string XPrefix
        {
			get {
				try {
					// Read-only and not serialized.
					return (string)obj.GetXPrefix();
				}catch(StorageException tie) {
					throw new InAzureAzurerequestException(tie);
				}
			}
		}

		[Description("A snapshot of the current element in the document.")]
		[Category("XPath")]
		[Browsable(true)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[DefaultValue("")]
		[ReadOnly(true)]
		public string XSubTree
        {
			get {
				try {
					// Read-only and not serialized.
					return (string)obj.GetXSubTree();
				}catch(StorageException tie) {
					throw new InAzureAzurerequestException(tie);
				}
			}
		}

		[Description("The text of the current element.")]
		[Category("XPath")]
		[Browsable(true)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[DefaultValue("")]
		[ReadOnly(true)]
		public string XText
        {
			get {
				try {
					// Read-only and not serialized.
					return (string)obj.GetXText();
				}catch(StorageException tie) {
					throw new InAzureAzurerequestException(tie);
				}
			}
		}

		// * Methods
		// **************************************************
		public void AddParameter(string paramName, string paramValue) {
			
			// The license check shared by every method. It runs only while rtk_pass is false and
			// uses the stored rtk, which can be null. The flag is set only if the check returns,
			// so a failed check is tried again on the next call.
			if (!rtk_pass) {
				LicenseStore.CheckRuntimeLicense(14, typeof(Azurerequest), rtk);
				rtk_pass = true;
			}

			try {
				// Names and values go to the client unchanged.
				obj.AddParameter(paramName, paramValue);
			}catch(StorageException tie) {
				throw new InAzureAzurerequestException(tie);
			}
		}

		public string Attr(string attrName) {
			
			if (!rtk_pass) {
				LicenseStore.CheckRuntimeLicense(14, typeof(Azurerequest), rtk);
				rtk_pass = true;
			}

			try {
				// Looks up attrName through the client's GetAttribute and returns the value as a
				// string.
				return (string)obj.GetAttribute(attrName);
			}catch(StorageException tie) {
				throw new InAzureAzurerequestException(tie);
			}
		}

		public string Config(string configurationString) {
			
			// The license check runs before the NodeID shortcut, so even that query needs a
			// passing check.
			if (!rtk_pass) {
				LicenseStore.CheckRuntimeLicense(14, typeof(Azurerequest), rtk);
				rtk_pass = true;
			}

			// An exact, case-sensitive match on NodeID is answered locally by NodeInfo and never
			// reaches the client. Every other string goes to the client's Config.
			if ("NodeID" == configurationString) {
				return NodeInfo.GetNodeId();
			}
			try {
				// The client is used through its ConfigurationProvider view, and the result is
				// cast to string.
				return (string)((ConfigurationProvider)obj).Config(configurationString);
			}catch(StorageException tie) {
				throw new InAzureAzurerequestException(tie);
			}
		}
		
		public void DoEvents() {
			
			if (!rtk_pass) {
				LicenseStore.CheckRuntimeLicense(14, typeof(Azurerequest), rtk);
				rtk_pass = true;
			}

			try {
				((ClientBase)obj).DoEvents();
			}catch(StorageException tie) {
				throw new InAzureAzurerequestException(tie);
			}
		}

		public void Get(string URL) {
			
			if (!rtk_pass) {
				LicenseStore.CheckRuntimeLicense(14, typeof(Azurerequest), rtk);
				rtk_pass = true;
			}

			try {
				// Starts a request to URL through the client's Get. The Fire methods report
				// progress while this runs.
				obj.Get(URL);
			}catch(StorageException tie) {
				throw new InAzureAzurerequestException(tie);
			}
		}

		public void Interrupt() {
			
			if (!rtk_pass) {
				LicenseStore.CheckRuntimeLicense(14, typeof(Azurerequest), rtk);
				rtk_pass = true;
			}

			try {
				// Maps to the client's Cancel.
				obj.Cancel();
			}catch(StorageException tie) {
				throw new InAzureAzurerequestException(tie);
			}
		}

		public void Reset() {
			
			if (!rtk_pass) {
				LicenseStore.CheckRuntimeLicense(14, typeof(Azurerequest), rtk);
				rtk_pass = true;
			}

			try {
				// Maps to the client's Reset. This class keeps no request state of its own to
				// clear.
				obj.Reset();
			}catch(StorageException tie) {
				throw new InAzureAzurerequestException(tie);
			}
		}

		public void SubmitTo(string URL) {
			
			if (!rtk_pass) {
				LicenseStore.CheckRuntimeLicense(14, typeof(Azurerequest), rtk);
				rtk_pass = true;
			}

			try {
				// Sends the request through the client's Post, which uses the configured post data
				// and parameters.
				obj.Post(URL);
			}catch(StorageException tie) {
				throw new InAzureAzurerequestException(tie);
			}
		}
	}
}
