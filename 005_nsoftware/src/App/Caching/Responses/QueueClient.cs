/*
 * Sends queue service requests to the queue.core.windows.net host and turns the responses into
 * lists of messages, queues and metadata. Each public operation follows one sequence on shared
 * inherited request state: set the accepted status codes, reset the request state, set the verb,
 * check credentials and the queue name, then build the resource path and query. It then adds the
 * date, version and timeout, builds the URL, sends, checks the status and parses the reply.
 * Settings such as queue name, prefix, marker, maxResults, visibility timeout and messageTtl
 * persist between calls; they are set through setters or GetProperty. Results go into the lists
 * and, when the owner implements IQueueEvents, out through its Fire methods.
 */
namespace App.Caching.Responses {
	using System.Net.Sockets;
	using System.Collections;

	internal sealed class QueueClient : SharedKeyRequest {

		/// <summary>
		/// marker is sent as the marker parameter of ListQueues and is overwritten with NextMarker
		/// from each list response.
		/// </summary>
		private TextBuilder marker = new TextBuilder();
		private TextBuilder queueName = new TextBuilder();
		private TextBuilder prefix = new TextBuilder();
		private int visibilityTimeout;
		private int approximateMessageCount;
		private int maxResults;
		private int messageTtl;
		/// <summary>
		/// messages is cleared at the start of ListMessages and PeekMessages, and queues at the
		/// start of ListQueues.
		/// </summary>
		private ItemList messages = new ItemList();
		private ItemList queues = new ItemList();
		private bool includeMetadata;
		/// <summary>
		/// events stays null unless the owner implements IQueueEvents; every Notify and On method
		/// checks it before firing.
		/// </summary>
		private IQueueEvents events = null;

		/// <summary>
		/// Takes the event sink from owner, targets the queue host and clears settings through
		/// Reset. A StorageException from Reset is dropped, so construction completes.
		/// </summary>
		public QueueClient(object owner,object context) : base(owner, context) {
			if (owner is IQueueEvents)
			{
				this.events = ((IQueueEvents)owner);
			}
			this.pf = true;
			this.StorageHost.Set("queue.core.windows.net");
			try {
				this.Reset();
			} catch (StorageException) {
			}
		}

		public string GetQueueMarker() {
			return this.marker.Text();
		}

		public ItemList GetMessages() {
			return this.messages;
		}

		public ItemList GetMetadata() {
			return this.MetadataItems;
		}

		public ItemList GetQueues() {
			return this.queues;
		}

		public string GetQueueName() {
			return this.queueName.Text();
		}

		public string GetQueuePrefix() {
			return this.prefix.Text();
		}

		public int GetVisibilityTimeout() {
			return this.visibilityTimeout;
		}

		public int GetApproximateMessageCount() {
			return this.approximateMessageCount;
		}

		public void SetQueueMarker(string value) {

			this.marker.Set(value);
		}

		public void SetQueueName(string value) {
			this.queueName.Set(value);
		}

		public void SetQueuePrefix(string value) {
			this.prefix.Set(value);
		}

		public void SetVisibilityTimeout(int value) {
			this.visibilityTimeout = value;
		}

		/// <summary>
		/// Clears the local settings and result lists, then runs the base reset.
		/// </summary>
		public override void Reset() {
			this.marker.Set("");
			this.queueName.Set("");
			this.prefix.Set("");
			this.messages.Clear();
			this.MetadataItems.Clear();
			this.queues.Clear();
			this.visibilityTimeout = 0;
			this.approximateMessageCount = 0;
			this.maxResults = 0;
			this.includeMetadata = false;
			base.Reset();
		}

		/// <summary>
		/// Deletes every message in the queue with a DELETE on /name/messages; only 204 passes
		/// ValidateResponseStatus. The method returns 0.
		/// </summary>
		public int ClearMessages() {
			int result = 0;
			this.ValidStatusCodes.Set("204");
			base.ResetState();
			this.PerformAction(4);

			this.SetVerb("DELETE");
			base.ValidateCredentials();
            this.ValidateQueueName();
			this.ResourcePath.Set("/");
			this.ResourcePath.Append(this.queueName.Text());
			this.ResourcePath.Append("/");
			this.ResourcePath.Append("messages");


			// The date and version headers must be set before BuildRequestUrl, because the
			// signed canonical resource covers them.
			base.SetDateHeader();
			base.SetVersionHeader();
			base.AddTimeoutQuery();

			this.BuildRequestUrl(this.TargetUrl);
			try {
				this.SendDelete(this.TargetUrl.Text());
			} catch (StorageException error) {
				TextBuilder errorText = new TextBuilder();
				this.ParseErrorResponse(errorText);
				if (errorText.Length() == 0) {
					throw error;
				}
				throw new StorageException(601, errorText.Text());
			}
            base.ValidateResponseStatus();
            return result;
        }

		/// <summary>
		/// Creates the queue named by queueName, counting both 201 and 204 as success. Metadata
		/// items become headers on the PUT, and the empty body is declared with Content-Length 0.
		/// </summary>
		public int CreateQueue() {
			int result = 0;
			this.ValidStatusCodes.Set("201, 204");
			base.ResetState();
			this.PerformAction(4);

			this.SetVerb("PUT");
			base.ValidateCredentials();
            this.ValidateQueueName();

			this.ResourcePath.Set("/");
			this.ResourcePath.Append(this.queueName.Text());
			
			base.SetDateHeader();
			base.SetVersionHeader();
			base.AddMetadataHeaders();
			this.SetHeader("Content-Length", "0");
			base.AddTimeoutQuery();

			this.BuildRequestUrl(this.TargetUrl);
			try {
				this.SendPut(this.TargetUrl.Text());
			} catch (StorageException error) {
				TextBuilder errorText = new TextBuilder();
				this.ParseErrorResponse(errorText);
				if (errorText.Length() == 0) {
					throw error;
				}
				throw new StorageException(601, errorText.Text());
			}
            base.ValidateResponseStatus();
            return result;
        }

		/// <summary>
		/// Deletes one message: its id is appended to the path, and popReceipt goes in the
		/// popreceipt query parameter.
		/// </summary>
		public int DeleteMessage(string messageId,string popReceipt) {
			int result = 0;
			this.ValidStatusCodes.Set("204");
			base.ResetState();
			this.PerformAction(4);

			this.SetVerb("DELETE");
			base.ValidateCredentials();
            this.ValidateQueueName();

			this.ResourcePath.Set("/");
			this.ResourcePath.Append(this.queueName.Text());
			this.ResourcePath.Append("/");
			this.ResourcePath.Append("messages");
			this.ResourcePath.Append("/");
			this.ResourcePath.Append(messageId);
			base.AddQueryParameter("popreceipt", popReceipt);
			
			base.SetDateHeader();
			base.SetVersionHeader();
			base.AddTimeoutQuery();

			this.BuildRequestUrl(this.TargetUrl);
			try {
				this.SendDelete(this.TargetUrl.Text());
			} catch (StorageException error) {
				TextBuilder errorText = new TextBuilder();
				this.ParseErrorResponse(errorText);
				if (errorText.Length() == 0) {
					throw error;
				}
				throw new StorageException(601, errorText.Text());
			}
            base.ValidateResponseStatus();
            return result;
        }

		/// <summary>
		/// Deletes the queue itself, on path /name with no further segment.
		/// </summary>
		public int DeleteQueue() {
			int result = 0;
			this.ValidStatusCodes.Set("204");
			base.ResetState();
			this.PerformAction(4);

			this.SetVerb("DELETE");
			base.ValidateCredentials();
            this.ValidateQueueName();

			this.ResourcePath.Set("/");
			this.ResourcePath.Append(this.queueName.Text());
			
			
			base.SetDateHeader();
			base.SetVersionHeader();
			base.AddTimeoutQuery();

			this.BuildRequestUrl(this.TargetUrl);
			try {
				this.SendDelete(this.TargetUrl.Text());
			} catch (StorageException error) {
				TextBuilder errorText = new TextBuilder();
				this.ParseErrorResponse(errorText);
				if (errorText.Length() == 0) {
					throw error;
				}
				throw new StorageException(601, errorText.Text());
			}
            base.ValidateResponseStatus();
            return result;
        }

		/// <summary>
		/// Retrieves messages with a GET on /name/messages, sending numofmessages and
		/// visibilitytimeout only when they are above 0. Each message in the QueueMessagesList
		/// reply is stored in messages and reported through NotifyMessage.
		/// </summary>
		public int ListMessages() {
			int result = 0;
			this.ValidStatusCodes.Set("200");
			this.messages.Clear();
			base.ResetState();
			this.PerformAction(4);

			this.SetVerb("GET");
			base.ValidateCredentials();
            this.ValidateQueueName();

			this.ResourcePath.Set("/");
			this.ResourcePath.Append(this.queueName.Text());
			this.ResourcePath.Append("/");
			this.ResourcePath.Append("messages");
			
			if (this.maxResults > 0) {
				TextBuilder number = new TextBuilder();
				number.Append(this.maxResults);
				base.AddQueryParameter("numofmessages", number.Text());
			}
			if (this.visibilityTimeout > 0) {
				TextBuilder number = new TextBuilder();
				number.Append(this.visibilityTimeout);
				base.AddQueryParameter("visibilitytimeout", number.Text());
			}
			
			base.SetDateHeader();
			base.SetVersionHeader();
			base.AddTimeoutQuery();

			this.BuildRequestUrl(this.TargetUrl);
			try {
				this.SendGet(this.TargetUrl.Text());
			} catch (StorageException error) {
				TextBuilder errorText = new TextBuilder();
				this.ParseErrorResponse(errorText);
				if (errorText.Length() == 0) {
					throw error;
				}
				throw new StorageException(601, errorText.Text());
			}
            base.ValidateResponseStatus();
            XmlDocumentReader xml = new XmlDocumentReader(null, this);
			xml.eK(true);
			TextBuilder body = new TextBuilder();
			body.AppendBytes(base.GetResponseBody());
			xml.Parse(body.Text());
			XmlValueReader reader = new XmlValueReader();
			xml.SelectPath("/QueueMessagesList");
			int count = xml.GetChildCount();
			// Children of QueueMessagesList are read by position: n = 0 addresses
			// "/QueueMessagesList/[0]/MessageId" and so on.
			for (int n = 0; n < count; n++) {
				string messageId = reader.ReadIndexedText(xml, "/QueueMessagesList/[%i]/MessageId", n);
				string insertionTime = reader.ReadIndexedText(xml, "/QueueMessagesList/[%i]/InsertionTime", n);
				string expirationTime = reader.ReadIndexedText(xml, "/QueueMessagesList/[%i]/ExpirationTime", n);
				string dequeueText = reader.ReadIndexedText(xml, "/QueueMessagesList/[%i]/DequeueCount", n);
				int dequeueCount = 0;
				// An empty DequeueCount leaves the count at 0 instead of being parsed.
				if (this.CompareIgnoreCase("", dequeueText) != 0) {
					dequeueCount = (int)Base64Helper.ParseLong(dequeueText);
				}
				string popReceipt = reader.ReadIndexedText(xml, "/QueueMessagesList/[%i]/PopReceipt", n);
				string timeNextVisible = reader.ReadIndexedText(xml, "/QueueMessagesList/[%i]/TimeNextVisible", n);
				string messageText = reader.ReadIndexedText(xml, "/QueueMessagesList/[%i]/MessageText", n);
				QueueMessage entry = new QueueMessage();
				TextBuilder date = new TextBuilder();
				entry.SetMessageId(messageId);
				// The service dates are passed through FormatHttpDate before being stored. The date
				// builder is reused for each of the three fields.
				this.FormatHttpDate(date, insertionTime);
				entry.SetInsertionTime(date.Text());
				this.FormatHttpDate(date, expirationTime);
				entry.SetExpirationTime(date.Text());
				entry.SetDequeueCount(dequeueCount);
				entry.SetPopReceipt(popReceipt);
				this.FormatHttpDate(date, timeNextVisible);
				entry.SetTimeNextVisible(date.Text());
				entry.SetMessageText(messageText);
				this.messages.Add(entry);
				this.NotifyMessage(entry.GetMessageId(), entry.GetInsertionTime(), entry.GetExpirationTime(), entry.GetPopReceipt(), entry.GetTimeNextVisible(), entry.GetDequeueCount(), entry.GetMessageText());
			}
			
			return result;
		}

		/// <summary>
		/// Reads queue metadata with comp=metadata. MetadataItems is cleared first and refilled
		/// from the response headers by ParseQueueProperties, which also sets the approximate
		/// message count.
		/// </summary>
		public int GetQueueMetadata() {
			int result = 0;
			this.ValidStatusCodes.Set("200");
			this.MetadataItems.Clear();
			base.ResetState();
			this.PerformAction(4);

			this.SetVerb("GET");
			base.ValidateCredentials();
            this.ValidateQueueName();

			this.ResourcePath.Set("/");
			this.ResourcePath.Append(this.queueName.Text());
			base.AddQueryParameter("comp", "metadata");

			
			base.SetDateHeader();
			base.SetVersionHeader();
			base.AddTimeoutQuery();

			this.BuildRequestUrl(this.TargetUrl);
			try {
				this.SendGet(this.TargetUrl.Text());
			} catch (StorageException error) {
				TextBuilder errorText = new TextBuilder();
				this.ParseErrorResponse(errorText);
				if (errorText.EqualsIgnoreCase("")) {
					throw error;
				}
				throw new StorageException(601, errorText.Text());
			}
            base.ValidateResponseStatus();
            this.ParseQueueProperties();
            return result;
        }

		/// <summary>
		/// Lists queues under the account root with comp=list, adding prefix, marker, maxresults
		/// and include=metadata only when each is set. Each queue element yields a name and URL
		/// entry in queues plus a NotifyQueue event.
		/// </summary>
		public int ListQueues() {
			int result = 0;
			this.ValidStatusCodes.Set("200");
			this.queues.Clear();
			base.ResetState();
			this.PerformAction(4);

			this.SetVerb("GET");
			base.ValidateCredentials();

			this.ResourcePath.Set("/");
			base.AddQueryParameter("comp", "list");

			if (this.prefix.Length() > 0) {
				base.AddQueryParameter("prefix", this.prefix.Text());
			}
			if (this.marker.Length() > 0) {
				base.AddQueryParameter("marker", this.marker.Text());
			}
			if (this.maxResults > 0) {
				TextBuilder number = new TextBuilder();
				number.Append(this.maxResults);
				base.AddQueryParameter("maxresults", number.Text());
			}
			if (this.includeMetadata) {
				base.AddQueryParameter("include", "metadata");
			}

			
			base.SetDateHeader();
			base.SetVersionHeader();
			base.AddTimeoutQuery();

			this.BuildRequestUrl(this.TargetUrl);
			try {
				this.SendGet(this.TargetUrl.Text());
			} catch (StorageException error) {
				TextBuilder errorText = new TextBuilder();
				this.ParseErrorResponse(errorText);
				if (errorText.EqualsIgnoreCase("")) {
					throw error;
				}
				throw new StorageException(601, errorText.Text());
			}
            base.ValidateResponseStatus();
            XmlDocumentReader xml = new XmlDocumentReader(null, this);
			xml.eK(true);
			TextBuilder body = new TextBuilder();
			body.SetFromUtf8(base.GetResponseBody());
			xml.Parse(body.Text());
			XmlValueReader reader = new XmlValueReader();
			// Storing NextMarker lets the next ListQueues call send it and continue from where
			// this page ended.
			string nextMarker = reader.ReadText(xml, "/EnumerationResults/NextMarker");
			this.marker.Set(nextMarker);
			xml.SelectPath("/EnumerationResults/Queues/");
			int count = xml.GetChildCount();
			for (int n = 0; n < count; n++) {
				string name = reader.ReadIndexedText(xml, "/EnumerationResults/Queues/[%i]/Name", n);
				string url = reader.ReadIndexedText(xml, "/EnumerationResults/Queues/[%i]/Url", n);
				NameValueEntry entry = new NameValueEntry();
				entry.SetName(name);
				entry.SetValue(url);
				this.queues.Add(entry);
				this.NotifyQueue(name, url);
				// The text read here is discarded; the GetChildCount and GetChild calls below then
				// work on this queue's children.
				reader.ReadIndexedText(xml, "/EnumerationResults/Queues/[%i]", n);
				int childCount = xml.GetChildCount();
				string value = "";
				for (int n2 = 0; n2 < childCount; n2++) {
					XmlElementEntry child = xml.GetChild(n2);
					value = child.GetName();
					// Only the first child named Metadata is searched. Its children are fired as
					// name and value pairs through NotifyMetadata but are not added to
					// MetadataItems.
					if (this.CompareIgnoreCase(value, "Metadata") == 0) {
						reader.ReadIndexedText(xml, "/EnumerationResults/Queues/[%i]/Metadata", n);
						for (int n3 = 0; n3 < xml.GetChildCount(); n3++) {
							XmlElementEntry item = xml.GetChild(n3);
							string itemName = item.GetName();
							string itemValue = item.GetText();
							this.NotifyMetadata(itemName, itemValue);
						}
						break;
					}
				}
			}
			return result;
		}

		/// <summary>
		/// Replaces queue metadata with comp=metadata, sending MetadataItems as headers on an empty
		/// PUT; success is 204.
		/// </summary>
		public int SetQueueMetadata() {
			int result = 0;
			this.ValidStatusCodes.Set("204");
			base.ResetState();
			this.PerformAction(4);

			this.SetVerb("PUT");
			base.ValidateCredentials();
            this.ValidateQueueName();

			this.ResourcePath.Set("/");
			this.ResourcePath.Append(this.queueName.Text());
			base.AddQueryParameter("comp", "metadata");
			
			base.AddMetadataHeaders();
			base.SetDateHeader();
			base.SetVersionHeader();
			this.SetHeader("Content-Length", "0");
			base.AddTimeoutQuery();

			this.BuildRequestUrl(this.TargetUrl);
			try {
				this.SendPut(this.TargetUrl.Text());
			} catch (StorageException error) {
				TextBuilder errorText = new TextBuilder();
				this.ParseErrorResponse(errorText);
				if (errorText.EqualsIgnoreCase("")) {
					throw error;
				}
				throw new StorageException(601, errorText.Text());
			}
            base.ValidateResponseStatus();
            return result;
        }

		/// <summary>
		/// Reads messages without hiding them by adding peekonly=True. numofmessages is capped at
		/// 32, so a maxResults of 50 sends 32 and 10 sends 10.
		/// </summary>
		public int PeekMessages() {
			int result = 0;
			this.ValidStatusCodes.Set("200");
			this.messages.Clear();
			base.ResetState();
			this.PerformAction(4);

			this.SetVerb("GET");
			base.ValidateCredentials();
            this.ValidateQueueName();

			this.ResourcePath.Set("/");
			this.ResourcePath.Append(this.queueName.Text());
			this.ResourcePath.Append("/");
			this.ResourcePath.Append("messages");
			base.AddQueryParameter("peekonly", "True");

			if (this.maxResults > 0) {
				TextBuilder number = new TextBuilder();
				number.Append((this.maxResults > 32) ? 32 : this.maxResults);
				base.AddQueryParameter("numofmessages", number.Text());
			}
			
			base.SetDateHeader();
			base.SetVersionHeader();
			base.AddTimeoutQuery();

			this.BuildRequestUrl(this.TargetUrl);
			try {
				this.SendGet(this.TargetUrl.Text());
			} catch (StorageException error) {
				TextBuilder errorText = new TextBuilder();
				this.ParseErrorResponse(errorText);
				if (errorText.Length() == 0) {
					throw error;
				}
				throw new StorageException(601, errorText.Text());
			}
            base.ValidateResponseStatus();
            XmlDocumentReader xml = new XmlDocumentReader(null, this);
			xml.eK(true);
			TextBuilder body = new TextBuilder();
			body.SetUtf8(base.GetResponseBody());
			xml.Parse(body.Text());
			XmlValueReader reader = new XmlValueReader();
			xml.SelectPath("/QueueMessagesList");
			int count = xml.GetChildCount();
			for (int n = 0; n < count; n++) {
				string messageId = reader.ReadIndexedText(xml, "/QueueMessagesList/[%i]/MessageId", n);
				string insertionTime = reader.ReadIndexedText(xml, "/QueueMessagesList/[%i]/InsertionTime", n);
				string expirationTime = reader.ReadIndexedText(xml, "/QueueMessagesList/[%i]/ExpirationTime", n);
				int dequeueCount = (int)Base64Helper.ParseLong(reader.ReadIndexedText(xml, "/QueueMessagesList/[%i]/DequeueCount", n));
				string messageText = reader.ReadIndexedText(xml, "/QueueMessagesList/[%i]/MessageText", n);
				QueueMessage entry = new QueueMessage();
				entry.SetMessageId(messageId);
				// Peeked dates are stored as returned rather than passed through FormatHttpDate,
				// and the pop receipt is set empty.
				entry.SetInsertionTime(insertionTime);
				entry.SetExpirationTime(expirationTime);
				entry.SetDequeueCount(dequeueCount);
				entry.SetPopReceipt("");
				entry.SetMessageText(messageText);
				this.messages.Add(entry);
				// The pop receipt and next-visible time are reported as empty strings.
				this.NotifyMessage(messageId, insertionTime, expirationTime, "", "", dequeueCount, messageText);
			}
			
			return result;
		}

		/// <summary>
		/// Posts text as a new message on /name/messages, adding messagettl when it is above 0.
		/// Text over 8192 characters is refused with code 604 before the date header is set or the
		/// request sent.
		/// </summary>
		public int PutMessage(string message) {
			int result = 0;
			this.ValidStatusCodes.Set("201");
			base.ResetState();
			this.PerformAction(4);

			this.SetVerb("POST");
			base.ValidateCredentials();
            this.ValidateQueueName();

			this.ResourcePath.Set("/");
			this.ResourcePath.Append(this.queueName.Text());
			this.ResourcePath.Append("/");
			this.ResourcePath.Append("messages");
			
			if (this.messageTtl > 0) {
				TextBuilder number = new TextBuilder();
				number.Append(this.messageTtl);
				base.AddQueryParameter("messagettl", number.Text());
			}
			TextBuilder text = new TextBuilder();
			text.Set(message);

			if (text.Length() > 8192)
                throw new StorageException(604, "A message to put may be up to 8 KB in size.");
            base.SetDateHeader();
			base.SetVersionHeader();
			TextBuilder content = new TextBuilder();
			// The body wraps the text as is in QueueMessage and MessageText elements, and
			// Content-Length is set from this body's length.
			content.Append("<QueueMessage>");
			content.Append("<MessageText>");
			content.Append(message);
			content.Append("</MessageText>");
			content.Append("</QueueMessage>");
			this.SetRequestBody(content.ToBytes());
			TextBuilder length = new TextBuilder();
			length.Append(content.Length());
			this.SetHeader("Content-Length", length.Text());
			base.AddTimeoutQuery();

			this.BuildRequestUrl(this.TargetUrl);
			try {
				this.SendPost(this.TargetUrl.Text());
			} catch (StorageException error) {
				TextBuilder errorText = new TextBuilder();
				this.ParseErrorResponse(errorText);
				if (errorText.Length() == 0) {
					throw error;
				}
				throw new StorageException(601, errorText.Text());
			}
			base.ValidateResponseStatus();
            return result;
        }

		/// <summary>
		/// A header starting "x-ms-meta-" has those 10 characters removed, so
		/// "x-ms-meta-color" is reported as "color".
		/// </summary>
		private void ParseQueueProperties() {
			// Walks every response header. The approximate messages count header, matched through
			// CompareNoCase, sets approximateMessageCount.
			int count = base.GetResponseHeaderCount();
			TextBuilder header = new TextBuilder();
			for (int n = 0; n < count; n++) {
				string name = this.GetResponseHeaderName(n);
				string value = this.GetResponseHeaderValue(n);
				header.Set(name);
				if (this.CompareNoCase(name, "x-ms-approximate-messages-count") == 0) {
					this.approximateMessageCount = (int)Base64Helper.ParseLong(value);
				} else if (header.StartsWith("x-ms-meta-")) {
					KeyValueItem item = new KeyValueItem();
					header.RemoveFirst(10);
					item.SetName(header.Text());
					item.SetValue(value);
					this.MetadataItems.Add(item);
					this.NotifyMetadata(item.GetName(), item.GetValue());
				}
			}
		}

		/// <summary>
		/// Enforces the service's queue name rules before any request is sent: 3 to 63 characters,
		/// no leading or trailing dash, and only characters accepted by IsLowercaseAlphanumericOrDash. Failures
		/// use code 603.
		/// </summary>
		private int ValidateQueueName() {
			int result = 0;
			if (this.queueName.Length() == 0) {
				throw new StorageException(603, "Queue name is not set.");
			}
			if (this.queueName.Length() < 3 || this.queueName.Length() > 63) {
				throw new StorageException(603, "A queue name must be from 3 through 63 characters long.");
			}
			char first = this.queueName.CharAt(0);
			char last = this.queueName.CharAt(this.queueName.Length() - 1);
			if (first == '-' || last == '-') {
				throw new StorageException(603, "The dash (-) character may not be the first or last letter.");
			}
			// "my-queue" passes these checks, while "ab" fails on length and "-abc" on the leading
			// dash.
			for (int n = 0; n < this.queueName.Length(); n++) {
				if (!this.IsLowercaseAlphanumericOrDash(this.queueName.CharAt(n))) {
					throw new StorageException(603, "The letters in the queue name must be alphanumeric and all letters in a queue name must be lowercase.");
				}
			}
			return result;
		}

		/// <summary>
		/// Handles IncludeMetadata, MaxResults and MessageTTL. When args.IsQuery() is false, the
		/// current value is returned as text, such as "False" or "0"; when it is true, the value
		/// from args is stored and EmptyResult returned. Other names go to the base class.
		/// </summary>
		protected internal override string GetProperty(ParameterArgs args) {
			if (args.IsNamed("IncludeMetadata")) {
				if (!args.IsQuery()) {
					return "" + this.includeMetadata;
				}
				this.includeMetadata = args.GetBoolValue();
				return ConfigurationProvider.EmptyResult;
			}
			else if (args.IsNamed("MaxResults")) {
				if (!args.IsQuery()) {
					return "" + this.maxResults;
				}
				this.maxResults = args.GetIntValue();
				return ConfigurationProvider.EmptyResult;
			}
			else if (args.IsNamed("MessageTTL")) {
				if (!args.IsQuery()) {
					return "" + this.messageTtl;
				}
				this.messageTtl = args.GetIntValue();
				return ConfigurationProvider.EmptyResult;
			}
			return base.GetProperty(args);
		}
		
        private void NotifyQueue(string name,string url) {
            if (this.events != null) this.events.FireQueueList(name, url);
        }

        /// <summary>
        /// Fires only when the constructor found an event sink. Metadata reaches this method both
        /// from GetQueueMetadata headers and from ListQueues metadata elements.
        /// </summary>
        public void NotifyMetadata(string name, string value) {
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

		/// <summary>
		/// The start transfer, transfer, status and SSL callbacks call the base first and then
		/// forward. The connected, disconnected, end transfer, error and header callbacks only
		/// forward.
		/// </summary>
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

		/// <summary>
		/// accept is an array, so a handler that writes to it changes the array the caller passed
		/// in.
		/// </summary>
		public override void OnSslServerAuthentication(byte[] certEncoded,string certSubject,string certIssuer,string status,bool[] accept) {
			base.OnSslServerAuthentication(certEncoded, certSubject, certIssuer, status, accept);
			if (this.events != null)
			{
				this.events.FireSSLServerAuthentication(certEncoded, certSubject, certIssuer, status, accept);
			}
		}
	}
}
