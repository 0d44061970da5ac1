namespace App.Caching.Responses {
	using System.Net.Sockets;
	using System.Collections;

	/// <summary>
	/// Sends Azure Queue Storage REST requests using shared-key signing. Each request follows the
	/// same order: set the expected status codes, reset the request state, set the method, check
	/// credentials and the queue name, build the path and query, add the date and version headers,
	/// sign the canonical resource, send, and verify the status.
	/// </summary>
	internal sealed class QueueClient : SharedKeyRequest {

		private TextBuilder marker = new TextBuilder();
		private TextBuilder queueName = new TextBuilder();
		private TextBuilder prefix = new TextBuilder();
		private int visibilityTimeout;
		private int approximateMessageCount;
		private int maxResults;
		private int messageTtl;
		private ItemList messages = new ItemList();
		private ItemList queues = new ItemList();
		private bool includeMetadata;
		private IQueueEvents events = null;

		/// <summary>
		/// If the owner implements IQueueEvents, it receives every notification. Otherwise the
		/// notifications are dropped. A StorageException from Reset is ignored so that construction
		/// cannot fail.
		/// </summary>
		public QueueClient(object owner,object context) : base(owner, context) {
			if (owner is IQueueEvents)
			{
				this.events = ((IQueueEvents)owner);
			}
			this.pf = true;
			this.StorageHost.eX("queue.core.windows.net");
			try {
				this.Reset();
			} catch (StorageException) {
			}
		}

		public string GetAccountName() {
			return this.marker.LT();
		}

		public ItemList GetAccessKey() {
			return this.messages;
		}

		public ItemList IsAnonymous() {
			return this.MetadataItems;
		}

		public ItemList GetApiVersion() {
			return this.queues;
		}

		public string GetAuthScheme() {
			return this.queueName.LT();
		}

		public string GetRawHeaders() {
			return this.prefix.LT();
		}

		public int AddMetadataHeaders() {
			return this.visibilityTimeout;
		}

		public int ResetState() {
			return this.approximateMessageCount;
		}

		public void SetAccessKey(string value) {

			this.marker.eX(value);
		}

		public void SetQueueName(string value) {
			this.queueName.eX(value);
		}

		public void SetAccountName(string value) {
			this.prefix.eX(value);
		}

		public void SetVisibilityTimeout(int value) {
			this.visibilityTimeout = value;
		}

		public override void Reset() {
			this.marker.eX("");
			this.queueName.eX("");
			this.prefix.eX("");
			this.messages.Clear();
			this.MetadataItems.Clear();
			this.queues.Clear();
			this.visibilityTimeout = 0;
			this.approximateMessageCount = 0;
			this.maxResults = 0;
			this.includeMetadata = false;
			base.Reset();
		}

		public int SetDateHeader() {
			int result = 0;
			// Deletes every message in the queue; the service answers 204 on success.
			this.ValidStatusCodes.eX("204");
			base.ResetState();
			this.eI(4);

			this.XK("DELETE");
			base.ValidateCredentials();
            this.ValidateQueueName();
			this.ResourcePath.eX("/");
			this.ResourcePath.eR(this.queueName.LT());
			this.ResourcePath.eR("/");
			this.ResourcePath.eR("messages");


			// The date and version headers must be set before BuildResourcePath, because the
			// signed canonical resource covers them.
			base.SetDateHeader();
			base.SetVersionHeader();
			base.AddTimeoutQuery();

			this.BuildResourcePath(this.CanonicalResource);
			try {
				this.es(this.CanonicalResource.LT());
			} catch (StorageException error) {
				TextBuilder errorText = new TextBuilder();
				// When the service returns an XML error body, its message replaces the transport
				// exception and is raised as code 601. With no body, the original exception is
				// thrown again.
				this.ParseErrorResponse(errorText);
				if (errorText.Lc() == 0) {
					throw error;
				}
				throw new StorageException(601, errorText.LT());
			}
            base.ValidateResponseStatus();
            return result;
        }

		/// <summary>
		/// Creates the queue. A 201 means the queue was created, and a 204 means an identical queue
		/// already existed. Metadata headers are sent with the request, and the body is empty, so
		/// Content-Length is 0.
		/// </summary>
		public int SetVersionHeader() {
			int result = 0;
			this.ValidStatusCodes.eX("201, 204");
			base.ResetState();
			this.eI(4);

			this.XK("PUT");
			base.ValidateCredentials();
            this.ValidateQueueName();

			this.ResourcePath.eX("/");
			this.ResourcePath.eR(this.queueName.LT());
			
			base.SetDateHeader();
			base.SetVersionHeader();
			base.AddMetadataHeaders();
			this.SetHeader("Content-Length", "0");
			base.AddTimeoutQuery();

			this.BuildResourcePath(this.CanonicalResource);
			try {
				this.LT(this.CanonicalResource.LT());
			} catch (StorageException error) {
				TextBuilder errorText = new TextBuilder();
				this.ParseErrorResponse(errorText);
				if (errorText.Lc() == 0) {
					throw error;
				}
				throw new StorageException(601, errorText.LT());
			}
            base.ValidateResponseStatus();
            return result;
        }

		/// <summary>
		/// Deletes one message. The pop receipt must be the one returned by the most recent get of
		/// that message.
		/// </summary>
		public int DeleteMessage(string messageId,string popReceipt) {
			int result = 0;
			this.ValidStatusCodes.eX("204");
			base.ResetState();
			this.eI(4);

			this.XK("DELETE");
			base.ValidateCredentials();
            this.ValidateQueueName();

			this.ResourcePath.eX("/");
			this.ResourcePath.eR(this.queueName.LT());
			this.ResourcePath.eR("/");
			this.ResourcePath.eR("messages");
			this.ResourcePath.eR("/");
			this.ResourcePath.eR(messageId);
			base.AddQueryParameter("popreceipt", popReceipt);
			
			base.SetDateHeader();
			base.SetVersionHeader();
			base.AddTimeoutQuery();

			this.BuildResourcePath(this.CanonicalResource);
			try {
				this.es(this.CanonicalResource.LT());
			} catch (StorageException error) {
				TextBuilder errorText = new TextBuilder();
				this.ParseErrorResponse(errorText);
				if (errorText.Lc() == 0) {
					throw error;
				}
				throw new StorageException(601, errorText.LT());
			}
            base.ValidateResponseStatus();
            return result;
        }

		/// <summary>
		/// Deletes the whole queue.
		/// </summary>
		public int SetDataServiceHeaders() {
			int result = 0;
			this.ValidStatusCodes.eX("204");
			base.ResetState();
			this.eI(4);

			this.XK("DELETE");
			base.ValidateCredentials();
            this.ValidateQueueName();

			this.ResourcePath.eX("/");
			this.ResourcePath.eR(this.queueName.LT());
			
			
			base.SetDateHeader();
			base.SetVersionHeader();
			base.AddTimeoutQuery();

			this.BuildResourcePath(this.CanonicalResource);
			try {
				this.es(this.CanonicalResource.LT());
			} catch (StorageException error) {
				TextBuilder errorText = new TextBuilder();
				this.ParseErrorResponse(errorText);
				if (errorText.Lc() == 0) {
					throw error;
				}
				throw new StorageException(601, errorText.LT());
			}
            base.ValidateResponseStatus();
            return result;
        }

		/// <summary>
		/// Gets messages and hides them for visibilityTimeout seconds. The message list is cleared
		/// first, so it holds only this call's results. A value of 0 leaves numofmessages and
		/// visibilitytimeout to the service defaults.
		/// </summary>
		public int GetResultCount() {
			int result = 0;
			this.ValidStatusCodes.eX("200");
			this.messages.Clear();
			base.ResetState();
			this.eI(4);

			this.XK("GET");
			base.ValidateCredentials();
            this.ValidateQueueName();

			this.ResourcePath.eX("/");
			this.ResourcePath.eR(this.queueName.LT());
			this.ResourcePath.eR("/");
			this.ResourcePath.eR("messages");
			
			if (this.maxResults > 0) {
				TextBuilder number = new TextBuilder();
				number.ee(this.maxResults);
				base.AddQueryParameter("numofmessages", number.LT());
			}
			if (this.visibilityTimeout > 0) {
				TextBuilder number = new TextBuilder();
				number.ee(this.visibilityTimeout);
				base.AddQueryParameter("visibilitytimeout", number.LT());
			}
			
			base.SetDateHeader();
			base.SetVersionHeader();
			base.AddTimeoutQuery();

			this.BuildResourcePath(this.CanonicalResource);
			try {
				this.LP(this.CanonicalResource.LT());
			} catch (StorageException error) {
				TextBuilder errorText = new TextBuilder();
				this.ParseErrorResponse(errorText);
				if (errorText.Lc() == 0) {
					throw error;
				}
				throw new StorageException(601, errorText.LT());
			}
            base.ValidateResponseStatus();
            HttpRequest xml = new HttpRequest(null, this);
			xml.eK(true);
			TextBuilder body = new TextBuilder();
			body.ey(base.XL());
			xml.eG(body.LT());
			XmlValueReader reader = new XmlValueReader();
			xml.eT("/QueueMessagesList");
			int count = xml.eN();
			for (int n = 0; n < count; n++) {
				string messageId = reader.B(xml, "/QueueMessagesList/[%i]/MessageId", n);
				string insertionTime = reader.B(xml, "/QueueMessagesList/[%i]/InsertionTime", n);
				string expirationTime = reader.B(xml, "/QueueMessagesList/[%i]/ExpirationTime", n);
				string dequeueText = reader.B(xml, "/QueueMessagesList/[%i]/DequeueCount", n);
				int dequeueCount = 0;
				// The dequeue count is parsed only when the element is not empty. A missing count
				// stays 0.
				if (this.M("", dequeueText) != 0) {
					dequeueCount = (int)Base64Helper.yL(dequeueText);
				}
				string popReceipt = reader.B(xml, "/QueueMessagesList/[%i]/PopReceipt", n);
				string timeNextVisible = reader.B(xml, "/QueueMessagesList/[%i]/TimeNextVisible", n);
				string messageText = reader.B(xml, "/QueueMessagesList/[%i]/MessageText", n);
				SoapRequest entry = new SoapRequest();
				TextBuilder date = new TextBuilder();
				entry.SetHost(messageId);
				// The service dates are passed through BuildUri before being stored. The date
				// builder is reused for each of the three fields.
				this.BuildUri(date, insertionTime);
				entry.SetUserName(date.LT());
				this.BuildUri(date, expirationTime);
				entry.SetPassword(date.LT());
				entry.SetPortNumber(dequeueCount);
				entry.SetDomain(popReceipt);
				this.BuildUri(date, timeNextVisible);
				entry.SetReferer(date.LT());
				entry.SetSoapAction(messageText);
				this.messages.Add(entry);
				this.NotifyMessage(entry.GetHost(), entry.GetUserName(), entry.GetPassword(), entry.GetDomain(), entry.GetReferer(), entry.GetPortNumber(), entry.GetSoapAction());
			}
			
			return result;
		}

		/// <summary>
		/// Reads the queue metadata and the approximate message count from the response headers,
		/// not from a body.
		/// </summary>
		public int ValidateResponseStatus() {
			int result = 0;
			this.ValidStatusCodes.eX("200");
			this.MetadataItems.Clear();
			base.ResetState();
			this.eI(4);

			this.XK("GET");
			base.ValidateCredentials();
            this.ValidateQueueName();

			this.ResourcePath.eX("/");
			this.ResourcePath.eR(this.queueName.LT());
			base.AddQueryParameter("comp", "metadata");

			
			base.SetDateHeader();
			base.SetVersionHeader();
			base.AddTimeoutQuery();

			this.BuildResourcePath(this.CanonicalResource);
			try {
				this.LP(this.CanonicalResource.LT());
			} catch (StorageException error) {
				TextBuilder errorText = new TextBuilder();
				this.ParseErrorResponse(errorText);
				if (errorText.ew("")) {
					throw error;
				}
				throw new StorageException(601, errorText.LT());
			}
            base.ValidateResponseStatus();
            this.ParseQueueProperties();
            return result;
        }

		/// <summary>
		/// Lists queues, filtered by prefix and continued from marker. The NextMarker from the
		/// response replaces marker, so calling again fetches the next page. An empty NextMarker
		/// means the last page.
		/// </summary>
		public int ValidateCredentials() {
			int result = 0;
			this.ValidStatusCodes.eX("200");
			this.queues.Clear();
			base.ResetState();
			this.eI(4);

			this.XK("GET");
			base.ValidateCredentials();

			this.ResourcePath.eX("/");
			base.AddQueryParameter("comp", "list");

			if (this.prefix.Lc() > 0) {
				base.AddQueryParameter("prefix", this.prefix.LT());
			}
			if (this.marker.Lc() > 0) {
				base.AddQueryParameter("marker", this.marker.LT());
			}
			if (this.maxResults > 0) {
				TextBuilder number = new TextBuilder();
				number.ee(this.maxResults);
				base.AddQueryParameter("maxresults", number.LT());
			}
			if (this.includeMetadata) {
				base.AddQueryParameter("include", "metadata");
			}

			
			base.SetDateHeader();
			base.SetVersionHeader();
			base.AddTimeoutQuery();

			this.BuildResourcePath(this.CanonicalResource);
			try {
				this.LP(this.CanonicalResource.LT());
			} catch (StorageException error) {
				TextBuilder errorText = new TextBuilder();
				this.ParseErrorResponse(errorText);
				if (errorText.ew("")) {
					throw error;
				}
				throw new StorageException(601, errorText.LT());
			}
            base.ValidateResponseStatus();
            HttpRequest xml = new HttpRequest(null, this);
			xml.eK(true);
			TextBuilder body = new TextBuilder();
			body.eL(base.XL());
			xml.eG(body.LT());
			XmlValueReader reader = new XmlValueReader();
			string nextMarker = reader.A(xml, "/EnumerationResults/NextMarker");
			this.marker.eX(nextMarker);
			xml.eT("/EnumerationResults/Queues/");
			int count = xml.eN();
			for (int n = 0; n < count; n++) {
				string name = reader.B(xml, "/EnumerationResults/Queues/[%i]/Name", n);
				string url = reader.B(xml, "/EnumerationResults/Queues/[%i]/Url", n);
				NameValueEntry entry = new NameValueEntry();
				entry.SetName(name);
				entry.SetValue(url);
				this.queues.Add(entry);
				this.NotifyQueue(name, url);
				reader.B(xml, "/EnumerationResults/Queues/[%i]", n);
				int childCount = xml.eN();
				string value = "";
				// Looks among the queue's children for a Metadata element and reports each of its
				// pairs through the metadata event. Only the first Metadata element is read.
				for (int n2 = 0; n2 < childCount; n2++) {
					PageEntry child = xml.eU(n2);
					value = child.Lf();
					if (this.M(value, "Metadata") == 0) {
						reader.B(xml, "/EnumerationResults/Queues/[%i]/Metadata", n);
						for (int n3 = 0; n3 < xml.eN(); n3++) {
							PageEntry item = xml.eU(n3);
							string itemName = item.Lf();
							string itemValue = item.ee();
							this.AddQueryParameter(itemName, itemValue);
						}
						break;
					}
				}
			}
			return result;
		}

		/// <summary>
		/// Replaces the queue metadata with the current metadata headers.
		/// </summary>
		public int AddTimeoutQuery() {
			int result = 0;
			this.ValidStatusCodes.eX("204");
			base.ResetState();
			this.eI(4);

			this.XK("PUT");
			base.ValidateCredentials();
            this.ValidateQueueName();

			this.ResourcePath.eX("/");
			this.ResourcePath.eR(this.queueName.LT());
			base.AddQueryParameter("comp", "metadata");
			
			base.AddMetadataHeaders();
			base.SetDateHeader();
			base.SetVersionHeader();
			this.SetHeader("Content-Length", "0");
			base.AddTimeoutQuery();

			this.BuildResourcePath(this.CanonicalResource);
			try {
				this.LT(this.CanonicalResource.LT());
			} catch (StorageException error) {
				TextBuilder errorText = new TextBuilder();
				this.ParseErrorResponse(errorText);
				if (errorText.ew("")) {
					throw error;
				}
				throw new StorageException(601, errorText.LT());
			}
            base.ValidateResponseStatus();
            return result;
        }

		public int PeekMessages() {
			int result = 0;
			this.ValidStatusCodes.eX("200");
			this.messages.Clear();
			base.ResetState();
			this.eI(4);

			this.XK("GET");
			base.ValidateCredentials();
            this.ValidateQueueName();

			this.ResourcePath.eX("/");
			this.ResourcePath.eR(this.queueName.LT());
			this.ResourcePath.eR("/");
			this.ResourcePath.eR("messages");
			// Peeking neither hides messages nor returns a pop receipt, so the pop receipt and
			// next-visible time are reported as empty.
			base.AddQueryParameter("peekonly", "True");

			if (this.maxResults > 0) {
				TextBuilder number = new TextBuilder();
				// The service returns at most 32 messages per request, so larger values are capped
				// at 32.
				number.ee((this.maxResults > 32) ? 32 : this.maxResults);
				base.AddQueryParameter("numofmessages", number.LT());
			}
			
			base.SetDateHeader();
			base.SetVersionHeader();
			base.AddTimeoutQuery();

			this.BuildResourcePath(this.CanonicalResource);
			try {
				this.LP(this.CanonicalResource.LT());
			} catch (StorageException error) {
				TextBuilder errorText = new TextBuilder();
				this.ParseErrorResponse(errorText);
				if (errorText.Lc() == 0) {
					throw error;
				}
				throw new StorageException(601, errorText.LT());
			}
            base.ValidateResponseStatus();
            HttpRequest xml = new HttpRequest(null, this);
			xml.eK(true);
			TextBuilder body = new TextBuilder();
			body.eO(base.XL());
			xml.eG(body.LT());
			XmlValueReader reader = new XmlValueReader();
			xml.eT("/QueueMessagesList");
			int count = xml.eN();
			for (int n = 0; n < count; n++) {
				string messageId = reader.B(xml, "/QueueMessagesList/[%i]/MessageId", n);
				string insertionTime = reader.B(xml, "/QueueMessagesList/[%i]/InsertionTime", n);
				string expirationTime = reader.B(xml, "/QueueMessagesList/[%i]/ExpirationTime", n);
				int dequeueCount = (int)Base64Helper.yL(reader.B(xml, "/QueueMessagesList/[%i]/DequeueCount", n));
				string messageText = reader.B(xml, "/QueueMessagesList/[%i]/MessageText", n);
				SoapRequest entry = new SoapRequest();
				entry.SetHost(messageId);
				entry.SetUserName(insertionTime);
				entry.SetPassword(expirationTime);
				entry.SetPortNumber(dequeueCount);
				entry.SetDomain("");
				entry.SetSoapAction(messageText);
				this.messages.Add(entry);
				this.NotifyMessage(messageId, insertionTime, expirationTime, "", "", dequeueCount, messageText);
			}
			
			return result;
		}

		/// <summary>
		/// Adds a message to the queue. The message text is inserted into the XML body as given,
		/// without escaping. A messageTtl of 0 leaves the expiry to the service default.
		/// </summary>
		public int PutMessage(string message) {
			int result = 0;
			this.ValidStatusCodes.eX("201");
			base.ResetState();
			this.eI(4);

			this.XK("POST");
			base.ValidateCredentials();
            this.ValidateQueueName();

			this.ResourcePath.eX("/");
			this.ResourcePath.eR(this.queueName.LT());
			this.ResourcePath.eR("/");
			this.ResourcePath.eR("messages");
			
			if (this.messageTtl > 0) {
				TextBuilder number = new TextBuilder();
				number.ee(this.messageTtl);
				base.AddQueryParameter("messagettl", number.LT());
			}
			TextBuilder text = new TextBuilder();
			text.eX(message);

			// The limit is checked in characters before the XML wrapper is added, so it is an
			// 8192-character cap on the text itself.
			if (text.Lc() > 8192)
                throw new StorageException(604, "A message to put may be up to 8 KB in size.");
            base.SetDateHeader();
			base.SetVersionHeader();
			TextBuilder content = new TextBuilder();
			content.eR("<QueueMessage>");
			content.eR("<MessageText>");
			content.eR(message);
			content.eR("</MessageText>");
			content.eR("</QueueMessage>");
			this.XR(content.Lf());
			TextBuilder length = new TextBuilder();
			length.ee(content.Lc());
			this.SetHeader("Content-Length", length.LT());
			base.AddTimeoutQuery();

			this.BuildResourcePath(this.CanonicalResource);
			try {
				this.LH(this.CanonicalResource.LT());
			} catch (StorageException error) {
				TextBuilder errorText = new TextBuilder();
				this.ParseErrorResponse(errorText);
				if (errorText.Lc() == 0) {
					throw error;
				}
				throw new StorageException(601, errorText.LT());
			}
			base.ValidateResponseStatus();
            return result;
        }

		/// <summary>
		/// The header name and value are read through GetHeaderValue and GetHeaderName in that
		/// order. A header starting "x-ms-meta-" has those 10 characters removed, so
		/// "x-ms-meta-color" is reported as "color".
		/// </summary>
		private void ParseQueueProperties() {
			int count = base.GetResultCount();
			TextBuilder header = new TextBuilder();
			for (int n = 0; n < count; n++) {
				string name = this.GetHeaderValue(n);
				string value = this.GetHeaderName(n);
				header.eX(name);
				if (this.q(name, "x-ms-approximate-messages-count") == 0) {
					this.approximateMessageCount = (int)Base64Helper.yL(value);
				} else if (header.eN("x-ms-meta-")) {
					KeyValueItem item = new KeyValueItem();
					header.ev(10);
					item.SetName(header.LT());
					item.SetValue(value);
					this.MetadataItems.Add(item);
					this.AddQueryParameter(item.GetName(), item.GetValue());
				}
			}
		}

		/// <summary>
		/// Enforces the service's queue name rules before any request is sent: 3 to 63 characters,
		/// no leading or trailing dash, and only characters accepted by IsUnreservedChar. Failures
		/// use code 603.
		/// </summary>
		private int ValidateQueueName() {
			int result = 0;
			if (this.queueName.Lc() == 0) {
				throw new StorageException(603, "Queue name is not set.");
			}
			if (this.queueName.Lc() < 3 || this.queueName.Lc() > 63) {
				throw new StorageException(603, "A queue name must be from 3 through 63 characters long.");
			}
			char first = this.queueName.eq(0);
			char last = this.queueName.eq(this.queueName.Lc() - 1);
			if (first == '-' || last == '-') {
				throw new StorageException(603, "The dash (-) character may not be the first or last letter.");
			}
			for (int n = 0; n < this.queueName.Lc(); n++) {
				if (!this.IsUnreservedChar(this.queueName.eq(n))) {
					throw new StorageException(603, "The letters in the queue name must be alphanumeric and all letters in a queue name must be lowercase.");
				}
			}
			return result;
		}

		/// <summary>
		/// Handles the IncludeMetadata, MaxResults and MessageTTL settings. Reading a setting
		/// returns its current value as text. Writing a setting stores the new value. Any other
		/// name is passed to the base class.
		/// </summary>
		protected internal override string GetProperty(ParameterArgs args) {
			if (args.K("IncludeMetadata")) {
				if (!args.G()) {
					return "" + this.includeMetadata;
				}
				this.includeMetadata = args.K();
				return ConfigurationProvider.kj;
			}
			else if (args.K("MaxResults")) {
				if (!args.G()) {
					return "" + this.maxResults;
				}
				this.maxResults = args.M();
				return ConfigurationProvider.kj;
			}
			else if (args.K("MessageTTL")) {
				if (!args.G()) {
					return "" + this.messageTtl;
				}
				this.messageTtl = args.M();
				return ConfigurationProvider.kj;
			}
			return base.GetProperty(args);
		}
		
        private void NotifyQueue(string name,string url) {
            if (this.events != null) this.events.FireQueueList(name, url);
        }

        public void AddQueryParameter(string name, string value) {
            if (this.events != null) this.events.FireMetadata(name, value);
        }

        public void NotifyMessage(string messageId, string insertionTime, string expirationTime, string popReceipt, string timeNextVisible, int dequeueCount, string messageText) {
            if (this.events != null) this.events.FireMessage(messageId, insertionTime, expirationTime, popReceipt, timeNextVisible, dequeueCount, messageText);
        }

        public override void OnConnected(int statusCode,string description) {
			if (this.events != null)
			{
				this.events.FireConnected(statusCode, description);
			}
		}

		public override void OnDisconnected(int statusCode,string description) {
			if (this.events != null)
			{
				this.events.FireDisconnected(statusCode, description);
			}
		}

		public override void OnEndTransfer(int direction) {
			if (this.events != null)
			{
				this.events.FireEndTransfer(direction);
			}
		}

		public override void OnError(int errorCode,string description) {
			if (this.events != null)
			{
				this.events.FireError(errorCode, description);
			}
		}

		public override void OnHeader(string field,string value) {
			if (this.events != null)
			{
				this.events.FireHeader(field, value);
			}
		}

		public override void OnStartTransfer(int direction) {
			base.OnStartTransfer(direction);
			if (this.events != null)
			{
				this.events.FireStartTransfer(direction);
			}
		}

		public override void OnTransfer(int direction,long bytesTransferred,int percentDone,byte[] text) {
			base.OnTransfer(direction, bytesTransferred, percentDone, text);
			if (this.events != null)
			{
				this.events.FireTransfer(direction, bytesTransferred, percentDone, text);
			}
		}

		public override void OnStatus(string httpVersion,int statusCode,string description) {
			base.OnStatus(httpVersion, statusCode, description);
			if (this.events != null)
			{
				this.events.FireStatus(httpVersion, statusCode, description);
			}
		}

		public override void OnSslStatus(string message) {
			base.OnSslStatus(message);
			if (this.events != null)
			{
				this.events.FireSSLStatus(message);
			}
		}

		public override void OnSslServerAuthentication(byte[] certEncoded,string certSubject,string certIssuer,string status,bool[] accept) {
			base.OnSslServerAuthentication(certEncoded, certSubject, certIssuer, status, accept);
			if (this.events != null)
			{
				this.events.FireSSLServerAuthentication(certEncoded, certSubject, certIssuer, status, accept);
			}
		}
	}
}
