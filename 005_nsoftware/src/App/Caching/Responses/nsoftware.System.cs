using System;

namespace App.Caching.Responses {
	internal sealed class SoapRequest  : CertificateBase, System.ICloneable {
		int port;
		TextBuilder host;
		TextBuilder userName;
		TextBuilder password;
		TextBuilder domain;
		TextBuilder referer;
		TextBuilder soapAction;

		public SoapRequest() {
			this.host = new TextBuilder();
			this.userName = new TextBuilder();
			this.password = new TextBuilder();
			this.domain = new TextBuilder();
			this.referer = new TextBuilder();
			this.soapAction = new TextBuilder();
		}
		public SoapRequest(string host, string userName, string password, string domain, string referer, int port, string soapAction) {
			this.host = new TextBuilder();
			this.userName = new TextBuilder();
			this.password = new TextBuilder();
			this.domain = new TextBuilder();
			this.referer = new TextBuilder();
			this.soapAction = new TextBuilder();
			this.port = port;
			this.password.eX(password);
			this.host.eX(host);
			this.userName.eX(userName);
			this.domain.eX(domain);
			this.soapAction.eX(soapAction);
			this.referer.eX(referer);
		}

		public string GetHost() {
			return this.host.LT();
		}

		public string GetUserName() {
			return this.userName.LT();
		}

		public string GetPassword() {
			return this.password.LT();
		}

		public string GetDomain() {
			return this.domain.LT();
		}

		public string GetReferer() {
			return this.referer.LT();
		}

		public int GetPortNumber() {
			return this.port;
		}

		public string GetSoapAction() {
			return this.soapAction.LT();
		}

		public void SetHost(string value) {
			this.host.eX(value);
		}

		public void SetUserName(string value) {
			this.userName.eX(value);
		}

		public void SetPassword(string value) {
			this.password.eX(value);
		}

		public void SetDomain(string value) {
			this.domain.eX(value);
		}

		public void SetReferer(string value) {
			this.referer.eX(value);
		}

		public void SetPortNumber(int value) {
			this.port = value;
		}

		public void SetSoapAction(string value) {
			this.soapAction.eX(value);
		}

		/// <summary>
		/// MemberwiseClone is shallow. The clone shares the same TextBuilder instances, so a setter
		/// called on either copy is seen by both; only port is copied by value.
		/// </summary>
		public object Clone() {
			return this.MemberwiseClone();
		}
	}
	internal sealed class KeyValueItem  : CertificateBase, System.ICloneable {
		TextBuilder name;
		TextBuilder value;

		public KeyValueItem() {
			this.name = new TextBuilder();
			this.value = new TextBuilder();
		}
		public KeyValueItem(string name, string value) {
			this.name = new TextBuilder();
			this.value = new TextBuilder();
			this.name.eX(name);
			this.value.eX(value);
		}

		public string GetName() {
			return this.name.LT();
		}

		public string GetValue() {
			return this.value.LT();
		}

		public void SetName(string value) {
			this.name.eX(value);
		}

		public void SetValue(string value) {
			this.value.eX(value);
		}

		/// <summary>
		/// MemberwiseClone is shallow. The clone shares the name and value TextBuilder instances
		/// with the original.
		/// </summary>
		public object Clone() {
			return this.MemberwiseClone();
		}
	}
	internal sealed class HttpHeader  : CertificateBase, System.ICloneable {
		TextBuilder name;
		TextBuilder value;

		public HttpHeader() {
			this.name = new TextBuilder();
			this.value = new TextBuilder();
		}

		public string GetName() {
			return this.name.LT();
		}

		public string GetValue() {
			return this.value.LT();
		}

		public void SetName(string value) {
			this.name.eX(value);
		}

		public void SetValue(string value) {
			this.value.eX(value);
		}

		/// <summary>
		/// MemberwiseClone is shallow. The clone shares the name and value TextBuilder instances
		/// with the original.
		/// </summary>
		public object Clone() {
			return this.MemberwiseClone();
		}
	}
	internal sealed class NameValueEntry  : CertificateBase, System.ICloneable {
		TextBuilder name;
		TextBuilder value;

		public NameValueEntry() {
			this.name = new TextBuilder();
			this.value = new TextBuilder();
		}
		public NameValueEntry(string name, string value) {
			this.name = new TextBuilder();
			this.value = new TextBuilder();
			this.name.eX(name);
			this.value.eX(value);
		}

		public string GetName() {
			return this.name.LT();
		}

		public string GetValue() {
			return this.value.LT();
		}

		public void SetName(string value) {
			this.name.eX(value);
		}

		public void SetValue(string value) {
			this.value.eX(value);
		}

		/// <summary>
		/// MemberwiseClone is shallow. The clone shares the name and value TextBuilder instances
		/// with the original.
		/// </summary>
		public object Clone() {
			return this.MemberwiseClone();
		}
	}
	/// <summary>
	/// Signed REST client for GET and POST. Events reach the owner only when the owner implements
	/// IXmlEvents; otherwise every Forward/Write override below does nothing.
	/// </summary>
	internal sealed class SoapClient : SharedKeyRequest {
		TextBuilder errorCodePath = new TextBuilder();
		TextBuilder errorMessagePath = new TextBuilder();
		ItemList headers = new ItemList();
		//for passing events to another control
		IXmlEvents eventSink = null;

		public SoapClient(object owner, object context) : base (owner, context) {
			if (owner is IXmlEvents) {
				eventSink = (IXmlEvents) owner;
			}
			// Reset may throw StorageException during construction. It is swallowed so the object
			// can still be created, which can leave defaults partly applied.
			this.pf = true;
			try {
				this.Reset();
			} catch (StorageException) {
			}
		}

		/// <summary>
		/// Clears the custom parameters as well as the base state, so parameters added with
		/// AddHeader do not carry over past a Reset.
		/// </summary>
		public override void Reset() {
			this.AuthScheme = 0;
			this.headers.Clear();
			base.Reset();
		}

		public ItemList GetAccountName() {
			return this.headers;
		}
		/// <summary>
		/// Sends a GET. A transport failure is held back until the response body has been
		/// inspected, so an XML error reply in the body is thrown in its place.
		/// </summary>
		public override void ConfigureRequest(string url) {
			this.ResetState();
			// Entries added with AddHeader go out as query parameters, not HTTP headers. They are
			// applied before the URL's own query pairs are parsed.
			this.ApplyHeaders();
			TextBuilder body = new TextBuilder();
			body.es(((BaseTransport)this).ev());
			this.XK("GET");
			TextBuilder target = new TextBuilder();
			target.eX(url);
			this.ParseUrl(target);
			this.SetDateHeader();
			this.SetVersionHeader();
			if (this.GetAuthScheme() == 1) {
				this.SetDataServiceHeaders();
			}
			TextBuilder length;
			StorageException error;

			length = new TextBuilder();
			// Content-Length is taken from the body length before the request goes out.
			length.ee(body.Lc());
			this.SetHeader("Content-Length", length.LT());
			this.RequestUrl.eX(target.LT());
			this.AddTimeoutQuery();
			// The canonical resource is built only after the URL, its query parameters and the
			// timeout query are all in place, so any parameter added later is missing from it.
			this.BuildResourcePath(this.CanonicalResource);
			this.eA(this.CanonicalResource.LT());
			error = null;
			try {
				// StorageException from the send is caught here and rethrown at the end. A
				// CheckError throw (code 601) therefore wins over it.
				this.eI(1);
			} catch (StorageException ex) {
				error = ex;
			}
			TextBuilder contentType;
			bool isXml;

			contentType = new TextBuilder();
			contentType.eX(this.ej());
			// The body counts as XML when it starts with "<?xml", even if the content type does
			// not say so.
			isXml = Base64Helper.ys(((BaseTransport)this).XL()).StartsWith("<?xml");
			if (contentType.eU("xml") >= 0 || isXml) {
				this.CheckError();
			}
			else {
				// A non-XML body is handed to the owner as raw bytes through FireCharacters.
				this.WriteBytes(((BaseTransport)this).XL());
			}
			if (error != null) throw error;
		}

		/// <summary>
		/// Sends a POST-style request. The return value is always 0, and failures are reported only
		/// by exceptions.
		/// </summary>
		public int SetAccessKey(string url) {
			int result = 0;
			this.ResetState();
			this.ApplyHeaders();
			TextBuilder target = new TextBuilder();
			target.eX(url);
			this.ParseUrl(target);
			TextBuilder body = new TextBuilder();
			body.es(((BaseTransport)this).ev());
			if (body.Lc() > 0) {
				this.XR(body.Lf());
			}
			this.SetDateHeader();
			this.SetVersionHeader();
			if (this.GetAuthScheme() == 1) {
				this.SetDataServiceHeaders();
				// With auth scheme 1, the content type falls back to application/atom+xml only
				// when none was set.
				if (ContentType.Lc() == 0) {
					ContentType.eX("application/atom+xml");
				}
			}
			TextBuilder length;
			StorageException error;

			length = new TextBuilder();
			length.ee(body.Lc());
			this.SetHeader("Content-Length", length.LT());
			this.RequestUrl.eX(target.LT());
			this.AddTimeoutQuery();
			this.BuildResourcePath(this.CanonicalResource);
			this.eA(this.CanonicalResource.LT());
			// The method is set to POST only when this check returns 0; otherwise the method
			// already set stays.
			if (this.M(((BaseTransport)this).Xy(), "") == 0) {
				this.XK("POST");
			}
			error = null;
			try {
				this.eI(2);
			} catch (StorageException ex) {
				error = ex;
			}
			string contentType;

			contentType = this.ej();
			// Same XML detection and error precedence as in ConfigureRequest.
			if (contentType.IndexOf("xml") >= 0 || Base64Helper.ys(((BaseTransport)this).XL()).StartsWith("<?xml")) this.CheckError(); else this.WriteBytes(((BaseTransport)this).XL());
			if (error != null) throw error;
			return result;
		}

		private int ApplyHeaders() {
			for (int index = 0; index < this.headers.N(); index++) {
				HttpHeader header = (HttpHeader) this.headers.H(index);
				this.AddQueryParameter(header.GetName(), header.GetValue());
			}
			return 0;
		}
		/// <summary>
		/// Always returns 0. Duplicate names are kept, and each is added as its own query
		/// parameter.
		/// </summary>
		public int AddHeader(string name, string value) {
			HttpHeader header = new HttpHeader();
			header.SetName(name);
			header.SetValue(value);
			this.headers.Add(header);
			return 0;
		}
		/// <summary>
		/// Splits the URL at the first "?". The part after the first "/" that follows "//" becomes
		/// ResourcePath, and "/" is used when the host has no path. The url argument is truncated
		/// in place, so the caller's TextBuilder changes.
		/// </summary>
		private int ParseUrl(TextBuilder url) {
			int result = 0;
			TextBuilder query = new TextBuilder();
			query.eX(url.LT());
			int queryStart = url.eU("?");
			if (queryStart > -1) {
				query.eH(queryStart + 1);
				url.eP(queryStart);
			}
			this.ResourcePath.eX(url.LT());
			int pathStart = url.eU("//");
			// When the URL has no "//", the search starts from the index after -1 + 2, which is
			// index 1.
			pathStart = url.K("/", pathStart + 2);
			if (pathStart > -1) {
				this.ResourcePath.eH(pathStart);
				url.eP(pathStart);
			}
			else {
				this.ResourcePath.eX("/");
			}
			StringSplitter pairs;

			pairs = new StringSplitter();
			pairs.U(query.LT(), "&");
			while (pairs.Lc()) {
				TextBuilder name;
				TextBuilder value;
				int separator = 0;

				name = new TextBuilder();
				value = new TextBuilder();
				name.eX(pairs.Lf());
				// A pair with no '=' keeps the whole text in name and leaves value empty.
				separator = name.eB('=');
				if (separator > -1) {
					value.eX(name.LT());
					name.B(0, separator);
					name.Lz();
					name.ee();
					value.ev(separator + 1);
					value.Lz();
					value.ee();
				}
				// A pair is added only when both name and value pass this check.
				if (this.eO(name.LT()) != 0 && this.eO(value.LT()) != 0) {
					this.AddQueryParameter(name.LT(), value.LT());
				}
			}

			return result;
		}
		/// <summary>
		/// Parses the response body as XML and turns a found error into StorageException 601 with
		/// the text "code:message". It returns 0 when the body is empty or holds no error.
		/// </summary>
		private int CheckError() {
			this.abs = true;
			string response = Base64Helper.yX(((BaseTransport)this).XL());
			if (this.eO(response) == 0) return 0;
			this.cache.Lz();
			this.cache.eG(response);
			TextBuilder message;

			message = new TextBuilder();
			// The configured ErrorCodePath and ErrorMessagePath are tried first. The standard
			// /Error/Code and /Error/Message are read only when the configured paths yield no
			// text.
			if (this.errorCodePath.Lc() > 0 && this.cache.eP(this.errorCodePath.LT())) {
				this.cache.eT(this.errorCodePath.LT());
				message.eX(this.cache.eB());
				// The colon is added only when a code was found, so a message on its own has no
				// leading separator.
				message.eD(':');
			}
			if (this.errorMessagePath.Lc() > 0 && this.cache.eP(this.errorMessagePath.LT())) {
				this.cache.eT(this.errorMessagePath.LT());
				message.eR(this.cache.eB());
			}
			if (message.Lc() > 0) throw new StorageException(601, message.LT());
			if (this.cache.eP("/Error/Code")) {
				this.cache.eT("/Error/Code");
				message.eX(this.cache.eB());
				message.eD(':');
			}
			if (this.cache.eP("/Error/Message")) {
				this.cache.eT("/Error/Message");
				message.eR(this.cache.eB());
			}
			if (message.Lc() > 0) throw new StorageException(601, message.LT());
			return 0;
		}

		/// <summary>
		/// Handles the ErrorCodePath and ErrorMessagePath settings, which change where CheckError
		/// looks for errors. Every other name goes to the base class.
		/// </summary>
		protected internal override string GetProperty(ParameterArgs args) {
			if (args.K("ErrorCodePath")) {
				if (args.G()) return this.errorCodePath.LT(); else {
					this.errorCodePath.eX(args.B());
					return ConfigurationProvider.kj;
				}
			}
			else if (args.K("ErrorMessagePath")) {
				if (args.G()) return this.errorMessagePath.LT(); else {
					this.errorMessagePath.eX(args.B());
					return ConfigurationProvider.kj;
				}
			}
			else return base.GetProperty(args);
		}
		
		public override void ForwardStatus(int code, string description) {
			if (this.eventSink != null) this.eventSink.FireConnected(code, description);
		}
		public override void ForwardEntry(string type, int code, string description, string extra) {
			if (this.eventSink != null) this.eventSink.FireConnectionStatus(type, code, description);
		}
		public override void ForwardFlags(string location, bool[] accept) {
			if (this.eventSink != null) this.eventSink.FireRedirect(location, accept);
		}
		public override void ForwardError(int code, string description) {
			if (this.eventSink != null) this.eventSink.FireDisconnected(code, description);
		}
		public override void ForwardPair(string field, string value) {
			// Header events are passed on only while kv is null.
			if (this.eventSink != null && this.kv == null) this.eventSink.FireHeader(field, value);
		}

		public override void ForwardCode (int code, string description) {
			if (this.eventSink != null) this.eventSink.FireError(code, description);
		}
		public override void ForwardItem (string version, int code, string description) {
			if (this.eventSink != null) this.eventSink.FireStatus(version, code, description);
		}
		public override void WriteBytes(byte[] data) {
			if (this.eventSink != null) this.eventSink.FireCharacters(data);
		}
		public override void WriteText(string text) {
			if (this.eventSink != null) this.eventSink.FireComment(text);
		}
		public override void WriteResource(string namespaceUri, string element, string qualifiedName, bool isEmpty) {
			if (this.eventSink != null) this.eventSink.FireEndElement(namespaceUri, element, qualifiedName, isEmpty);
		}
		public override void WriteLine(string element) {
			// Passes an empty namespace and qualified name, and isEmpty as false.
			if (this.eventSink != null) this.eventSink.FireEndElement("",element,"",false);
		}
		public override void WriteMessage(string prefix) {
			if (this.eventSink != null) this.eventSink.FireEndPrefixMapping(prefix);
		}
		public override void WriteList(string entity, string[] value) {
			if (this.eventSink != null) this.eventSink.FireEvalEntity(entity, value);
		}
		public override void WriteWarning(string text) {
			if (this.eventSink != null) this.eventSink.FireIgnorableWhitespace(text);
		}
		public override void WriteNote(string text) {
			if (this.eventSink != null) this.eventSink.FireMeta(text);
		}
		public override void WriteDebug(string text) {
			if (this.eventSink != null) this.eventSink.FirePI(text);
		}
		public override void WriteKeyValue(string sectionId, string text) {
			if (this.eventSink != null) this.eventSink.FireSpecialSection(sectionId,text);
		}
		public override void WriteRecord(string namespaceUri, string element, string qualifiedName, bool isEmpty) {
			if (this.eventSink != null) this.eventSink.FireStartElement(namespaceUri,element,qualifiedName,isEmpty);
		}
		public override void WriteStatus(string element) {
			// Passes an empty namespace and qualified name, and isEmpty as false.
			if (this.eventSink != null) this.eventSink.FireStartElement("",element,"",false);
		}
		public override void WriteDetail(string prefix, string uri) {
			if (this.eventSink != null) this.eventSink.FireStartPrefixMapping(prefix, uri);
		}
		public override void O(byte[] certEncoded, string certSubject, string certIssuer, string status, bool[] accept) {
			if (this.eventSink != null) this.eventSink.FireSSLServerAuthentication(certEncoded,certSubject,certIssuer,status,accept);
		}
		public override void yy(string message) {
			if (this.eventSink != null) this.eventSink.FireSSLStatus(message);
		}
	}
	internal sealed class ConnectionTarget  : CertificateBase, System.ICloneable {
		TextBuilder address;
		/// <summary>
		/// Port is held as text here, unlike the int port in SoapRequest.
		/// </summary>
		TextBuilder port;
		TextBuilder label;

		public ConnectionTarget() {
			this.address = new TextBuilder();
			this.port = new TextBuilder();
			this.label = new TextBuilder();
		}
		public ConnectionTarget(string address, string port, string label) {
			this.address = new TextBuilder();
			this.port = new TextBuilder();
			this.label = new TextBuilder();
			this.address.eX(address);
			this.port.eX(port);
			this.label.eX(label);
		}

		public string GetAddress() {
			return this.address.LT();
		}

		public string GetPort() {
			return this.port.LT();
		}

		public string GetLabel() {
			return this.label.LT();
		}

		public void SetAddress(string value) {
			this.address.eX(value);
		}

		public void SetPort(string value) {
			this.port.eX(value);
		}

		public void SetLabel(string value) {
			this.label.eX(value);
		}

		/// <summary>
		/// MemberwiseClone is shallow. The clone shares all three TextBuilder instances with the
		/// original.
		/// </summary>
		public object Clone() {
			return this.MemberwiseClone();
		}
	}
}
