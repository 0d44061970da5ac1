/*
 * Defines small cloneable holders for queue messages, name/value pairs, query parameters and table
 * entries, plus a REST client built on a shared-key request base. Each holder keeps every text
 * field in its own TextBuilder, so setters change that builder in place. The client splits a URL
 * into host, resource path and query pairs, adds date, version and (for AuthScheme 1) data-service
 * headers, and sends a GET or POST. It then either reads an XML body for an error or passes the
 * raw body on as characters. Parameters added with AddParameter stay until Reset clears them, and
 * transport and parser events reach the owner only when it implements IXmlEvents.
 */
using System;

namespace App.Caching.Responses {
	/// <summary>
	/// Holds the fields of one queue message. The dequeue count is a plain int; every other field
	/// is text.
	/// </summary>
	internal sealed class QueueMessage  : DescriptiveObjectBase, System.ICloneable {
		int dequeueCount;
		TextBuilder messageId;
		TextBuilder insertionTime;
		TextBuilder expirationTime;
		TextBuilder popReceipt;
		TextBuilder timeNextVisible;
		TextBuilder messageText;

		public QueueMessage() {
			this.messageId = new TextBuilder();
			this.insertionTime = new TextBuilder();
			this.expirationTime = new TextBuilder();
			this.popReceipt = new TextBuilder();
			this.timeNextVisible = new TextBuilder();
			this.messageText = new TextBuilder();
		}
		/// <summary>
		/// Builds every TextBuilder before setting it, so no field is left null even when an
		/// argument is empty.
		/// </summary>
		public QueueMessage(string messageId, string insertionTime, string expirationTime, string popReceipt, string timeNextVisible, int dequeueCount, string messageText) {
			this.messageId = new TextBuilder();
			this.insertionTime = new TextBuilder();
			this.expirationTime = new TextBuilder();
			this.popReceipt = new TextBuilder();
			this.timeNextVisible = new TextBuilder();
			this.messageText = new TextBuilder();
			this.dequeueCount = dequeueCount;
			this.expirationTime.Set(expirationTime);
			this.messageId.Set(messageId);
			this.insertionTime.Set(insertionTime);
			this.popReceipt.Set(popReceipt);
			this.messageText.Set(messageText);
			this.timeNextVisible.Set(timeNextVisible);
		}

		public string GetMessageId() {
			return this.messageId.Text();
		}

		public string GetInsertionTime() {
			return this.insertionTime.Text();
		}

		public string GetExpirationTime() {
			return this.expirationTime.Text();
		}

		public string GetPopReceipt() {
			return this.popReceipt.Text();
		}

		public string GetTimeNextVisible() {
			return this.timeNextVisible.Text();
		}

		public int GetDequeueCount() {
			return this.dequeueCount;
		}

		public string GetMessageText() {
			return this.messageText.Text();
		}

		public void SetMessageId(string value) {
			this.messageId.Set(value);
		}

		public void SetInsertionTime(string value) {
			this.insertionTime.Set(value);
		}

		public void SetExpirationTime(string value) {
			this.expirationTime.Set(value);
		}

		public void SetPopReceipt(string value) {
			this.popReceipt.Set(value);
		}

		public void SetTimeNextVisible(string value) {
			this.timeNextVisible.Set(value);
		}

		public void SetDequeueCount(int value) {
			this.dequeueCount = value;
		}

		public void SetMessageText(string value) {
			this.messageText.Set(value);
		}

		/// <summary>
		/// The clone has its own text, so a setter called on one copy is not seen by the other.
		/// </summary>
		public object Clone() {
			return new QueueMessage(this.GetMessageId(), this.GetInsertionTime(), this.GetExpirationTime(), this.GetPopReceipt(), this.GetTimeNextVisible(), this.dequeueCount, this.GetMessageText());
		}
	}
	/// <summary>
	/// Name/value holder; NameValueEntry below has the same shape and copy behaviour.
	/// </summary>
	internal sealed class KeyValueItem  : DescriptiveObjectBase, System.ICloneable {
		TextBuilder name;
		TextBuilder value;

		public KeyValueItem() {
			this.name = new TextBuilder();
			this.value = new TextBuilder();
		}
		public KeyValueItem(string name, string value) {
			this.name = new TextBuilder();
			this.value = new TextBuilder();
			this.name.Set(name);
			this.value.Set(value);
		}

		public string GetName() {
			return this.name.Text();
		}

		public string GetValue() {
			return this.value.Text();
		}

		public void SetName(string value) {
			this.name.Set(value);
		}

		public void SetValue(string value) {
			this.value.Set(value);
		}

		/// <summary>
		/// The clone has its own name and value, so a setter called on one copy is not seen by the
		/// other.
		/// </summary>
		public object Clone() {
			return new KeyValueItem(this.GetName(), this.GetValue());
		}
	}
	/// <summary>
	/// Name/value pair that ApplyParameters sends as a query parameter; created by AddParameter.
	/// </summary>
	internal sealed class QueryParameter  : DescriptiveObjectBase, System.ICloneable {
		TextBuilder name;
		TextBuilder value;

		public QueryParameter() {
			this.name = new TextBuilder();
			this.value = new TextBuilder();
		}

		public string GetName() {
			return this.name.Text();
		}

		public string GetValue() {
			return this.value.Text();
		}

		public void SetName(string value) {
			this.name.Set(value);
		}

		public void SetValue(string value) {
			this.value.Set(value);
		}

		/// <summary>
		/// The clone has its own name and value, so a setter called on one copy is not seen by the
		/// other.
		/// </summary>
		public object Clone() {
			// QueryParameter has no two-argument constructor, so the copy starts empty and is
			// filled through its setters.
			QueryParameter copy = new QueryParameter();
			copy.SetName(this.GetName());
			copy.SetValue(this.GetValue());
			return copy;
		}
	}
	internal sealed class NameValueEntry  : DescriptiveObjectBase, System.ICloneable {
		TextBuilder name;
		TextBuilder value;

		public NameValueEntry() {
			this.name = new TextBuilder();
			this.value = new TextBuilder();
		}
		public NameValueEntry(string name, string value) {
			this.name = new TextBuilder();
			this.value = new TextBuilder();
			this.name.Set(name);
			this.value.Set(value);
		}

		public string GetName() {
			return this.name.Text();
		}

		public string GetValue() {
			return this.value.Text();
		}

		public void SetName(string value) {
			this.name.Set(value);
		}

		public void SetValue(string value) {
			this.value.Set(value);
		}

		/// <summary>
		/// The clone has its own name and value, so a setter called on one copy is not seen by the
		/// other.
		/// </summary>
		public object Clone() {
			return new NameValueEntry(this.GetName(), this.GetValue());
		}
	}
	internal sealed class RestClient : SharedKeyRequest {
		/// <summary>
		/// XPath-style locations of an error code and error message in an XML response, set through
		/// GetProperty. While they are empty, CheckError falls back to /Error/Code and
		/// /Error/Message.
		/// </summary>
		TextBuilder errorCodePath = new TextBuilder();
		TextBuilder errorMessagePath = new TextBuilder();
		/// <summary>
		/// QueryParameter items from AddParameter, applied to every Get and Post until Reset clears
		/// them.
		/// </summary>
		ItemList parameters = new ItemList();
		//for passing events to another control
		IXmlEvents eventSink = null;

		/// <summary>
		/// Events are forwarded only if the owner implements IXmlEvents; otherwise eventSink stays
		/// null and every Raise override does nothing.
		/// </summary>
		public RestClient(object owner, object context) : base (owner, context) {
			if (owner is IXmlEvents) {
				eventSink = (IXmlEvents) owner;
			}
			this.pf = true;
			// A StorageException from the initial Reset is swallowed, so construction does not
			// fail on it.
			try {
				this.Reset();
			} catch (StorageException) {
			}
		}

		/// <summary>
		/// Clears the custom parameters as well as the base state, so parameters added with
		/// AddParameter do not carry over past a Reset.
		/// </summary>
		public override void Reset() {
			// AuthScheme 1 makes Get and Post add data-service headers; 0 turns that off.
			this.AuthScheme = 0;
			this.parameters.Clear();
			base.Reset();
		}

		/// <summary>
		/// Returns the live list, so items a caller adds or removes here affect the next request.
		/// </summary>
		public ItemList GetParameters() {
			return this.parameters;
		}
		public override void Get(string url) {
			this.ResetState();
			// Entries added with AddParameter go out as query parameters, not HTTP headers. They are
			// applied before the URL's own query pairs are parsed.
			this.ApplyParameters();
			TextBuilder body = new TextBuilder();
			// In a GET the request body is used only to compute the Content-Length header.
			body.SetBytes(((BaseTransport)this).GetRequestBody());
			this.SetVerb("GET");
			TextBuilder target = new TextBuilder();
			target.Set(url);
			this.ParseUrl(target);
			this.SetDateHeader();
			this.SetVersionHeader();
			if (this.GetAuthScheme() == 1) {
				this.SetDataServiceHeaders();
			}
			TextBuilder length;
			StorageException error;

			length = new TextBuilder();
			// The header value is the body length in decimal; with an empty body the header is
			// "0".
			length.Append(body.Length());
			this.SetHeader("Content-Length", length.Text());
			this.RequestUrl.Set(target.Text());
			this.AddTimeoutQuery();
			this.BuildRequestUrl(this.TargetUrl);
			this.SetUrl(this.TargetUrl.Text());
			// A transport failure is held back so the response body is still examined before the
			// failure is rethrown.
			error = null;
			try {
				this.PerformAction(1);
			} catch (StorageException ex) {
				error = ex;
			}
			TextBuilder contentType;
			bool isXml;

			contentType = new TextBuilder();
			contentType.Set(this.GetResponseContentType());
			// The body counts as XML when the response content type contains "xml" or the body
			// text begins with "<?xml".
			isXml = Base64Helper.GetString(((BaseTransport)this).GetResponseBody()).StartsWith("<?xml");
			if (contentType.IndexOf("xml") >= 0 || isXml) {
				// If CheckError throws, its StorageException leaves the method before a held-back
				// transport error is rethrown, so the error read from the XML wins.
				this.CheckError();
			}
			else {
				// A non-XML body is passed whole to the event sink as one block of bytes.
				this.RaiseCharacters(((BaseTransport)this).GetResponseBody());
			}
			if (error != null) throw error;
		}

		public int Post(string url) {
			// Nothing changes result, so Post returns 0 whenever it does not throw.
			int result = 0;
			this.ResetState();
			this.ApplyParameters();
			TextBuilder target = new TextBuilder();
			target.Set(url);
			this.ParseUrl(target);
			TextBuilder body = new TextBuilder();
			body.SetBytes(((BaseTransport)this).GetRequestBody());
			// An empty request body is not passed to SetRequestBody.
			if (body.Length() > 0) {
				this.SetRequestBody(body.ToBytes());
			}
			this.SetDateHeader();
			this.SetVersionHeader();
			if (this.GetAuthScheme() == 1) {
				this.SetDataServiceHeaders();
				// With AuthScheme 1 and no content type set, the request defaults to an Atom XML
				// body.
				if (ContentType.Length() == 0) {
					ContentType.Set("application/atom+xml");
				}
			}
			TextBuilder length;
			StorageException error;

			length = new TextBuilder();
			length.Append(body.Length());
			this.SetHeader("Content-Length", length.Text());
			this.RequestUrl.Set(target.Text());
			this.AddTimeoutQuery();
			this.BuildRequestUrl(this.TargetUrl);
			this.SetUrl(this.TargetUrl.Text());
			// POST is set only when no request method is set yet, so a method chosen by the caller
			// is kept.
			if (this.CompareIgnoreCase(((BaseTransport)this).GetRequestMethod(), "") == 0) {
				this.SetVerb("POST");
			}
			error = null;
			try {
				this.PerformAction(2);
			} catch (StorageException ex) {
				error = ex;
			}
			string contentType;

			contentType = this.GetResponseContentType();
			// Same XML detection and error precedence as in Get.
			if (contentType.IndexOf("xml") >= 0 || Base64Helper.GetString(((BaseTransport)this).GetResponseBody()).StartsWith("<?xml")) this.CheckError(); else this.RaiseCharacters(((BaseTransport)this).GetResponseBody());
			if (error != null) throw error;
			return result;
		}

		/// <summary>
		/// Adds the stored parameters in insertion order. Duplicate names are all added, and the
		/// method always returns 0.
		/// </summary>
		private int ApplyParameters() {
			for (int index = 0; index < this.parameters.Size(); index++) {
				QueryParameter header = (QueryParameter) this.parameters.ItemAt(index);
				this.AddQueryParameter(header.GetName(), header.GetValue());
			}
			return 0;
		}
		/// <summary>
		/// Appends without checking for an existing name, so adding one name twice sends it twice.
		/// </summary>
		public int AddParameter(string name, string value) {
			QueryParameter header = new QueryParameter();
			header.SetName(name);
			header.SetValue(value);
			this.parameters.Add(header);
			return 0;
		}
		/// <summary>
		/// Splits url in place: the query is removed, ResourcePath gets the path, and url is cut to
		/// scheme and host. Each query pair is then added as a query parameter. When no '/' follows
		/// the host, ResourcePath becomes "/".
		/// </summary>
		private int ParseUrl(TextBuilder url) {
			int result = 0;
			TextBuilder query = new TextBuilder();
			query.Set(url.Text());
			int queryStart = url.IndexOf("?");
			if (queryStart > -1) {
				query.KeepFrom(queryStart + 1);
				url.Truncate(queryStart);
			}
			this.ResourcePath.Set(url.Text());
			int pathStart = url.IndexOf("//");
			// The search for the path's '/' starts two characters past "//", which skips the
			// scheme separator. If there is no "//", IndexOf gives -1 and the search starts at
			// index 1.
			pathStart = url.IndexOf("/", pathStart + 2);
			if (pathStart > -1) {
				this.ResourcePath.KeepFrom(pathStart);
				url.Truncate(pathStart);
			}
			else {
				this.ResourcePath.Set("/");
			}
			StringSplitter pairs;

			pairs = new StringSplitter();
			pairs.Split(query.Text(), "&");
			while (pairs.HasNext()) {
				TextBuilder name;
				TextBuilder value;
				int separator = 0;

				name = new TextBuilder();
				value = new TextBuilder();
				name.Set(pairs.Next());
				// Name and value are trimmed before they are URL-decoded. For "a = b%20c" this
				// gives name "a" and value "b c".
				separator = name.IndexOf('=');
				if (separator > -1) {
					value.Set(name.Text());
					name.KeepRange(0, separator);
					name.TrimSpaces();
					name.UrlDecode();
					// Removes the name and the '=' together. With separator 1 in "a=1", the first
					// two characters go and "1" is left.
					value.RemoveFirst(separator + 1);
					value.TrimSpaces();
					value.UrlDecode();
				}
				// Pairs whose name or value ends up empty are dropped, so "y=" and a bare "flag"
				// add nothing.
				if (this.LengthOf(name.Text()) != 0 && this.LengthOf(value.Text()) != 0) {
					this.AddQueryParameter(name.Text(), value.Text());
				}
			}

			return result;
		}
		private int CheckError() {
			this.abs = true;
			string response = Base64Helper.BytesToString(((BaseTransport)this).GetResponseBody());
			// An empty response body returns 0 without raising an error.
			if (this.LengthOf(response) == 0) return 0;
			this.xmlReader.Clear();
			this.xmlReader.Parse(response);
			TextBuilder message;

			message = new TextBuilder();
			// The code is followed by ':' and then the message. For code "E1" and message "bad"
			// the error text is "E1:bad". With only a code it is "E1:", and with only a message it
			// is the message alone.
			if (this.errorCodePath.Length() > 0 && this.xmlReader.HasPath(this.errorCodePath.Text())) {
				this.xmlReader.SelectPath(this.errorCodePath.Text());
				message.Set(this.xmlReader.GetText());
				message.Append(':');
			}
			if (this.errorMessagePath.Length() > 0 && this.xmlReader.HasPath(this.errorMessagePath.Text())) {
				this.xmlReader.SelectPath(this.errorMessagePath.Text());
				message.Append(this.xmlReader.GetText());
			}
			// The configured paths take precedence; the default /Error paths are tried only when
			// the configured ones yield no text. The message builder is still empty at this point
			// because nothing has been thrown.
			if (message.Length() > 0) throw new StorageException(601, message.Text());
			if (this.xmlReader.HasPath("/Error/Code")) {
				this.xmlReader.SelectPath("/Error/Code");
				message.Set(this.xmlReader.GetText());
				message.Append(':');
			}
			if (this.xmlReader.HasPath("/Error/Message")) {
				this.xmlReader.SelectPath("/Error/Message");
				message.Append(this.xmlReader.GetText());
			}
			// Both the configured and the default lookups report failure as a StorageException
			// with code 601.
			if (message.Length() > 0) throw new StorageException(601, message.Text());
			return 0;
		}

		/// <summary>
		/// For ErrorCodePath and ErrorMessagePath, a query returns the stored path and an
		/// assignment stores the new one and returns EmptyResult. Every other name is handled by
		/// the base class.
		/// </summary>
		protected internal override string GetProperty(ParameterArgs args) {
			if (args.IsNamed("ErrorCodePath")) {
				if (args.IsQuery()) return this.errorCodePath.Text(); else {
					this.errorCodePath.Set(args.GetValue());
					return ConfigurationProvider.EmptyResult;
				}
			}
			else if (args.IsNamed("ErrorMessagePath")) {
				if (args.IsQuery()) return this.errorMessagePath.Text(); else {
					this.errorMessagePath.Set(args.GetValue());
					return ConfigurationProvider.EmptyResult;
				}
			}
			else return base.GetProperty(args);
		}
		
		/// <summary>
		/// Each Raise override below passes its arguments to the matching Fire method on the sink,
		/// and does nothing when there is no sink.
		/// </summary>
		public override void RaiseConnected(int code, string description) {
			if (this.eventSink != null) this.eventSink.FireConnected(code, description);
		}
		public override void RaiseConnectionStatus(string type, int code, string description, string extra) {
			// The extra argument is not passed on to the sink.
			if (this.eventSink != null) this.eventSink.FireConnectionStatus(type, code, description);
		}
		public override void RaiseRedirect(string location, bool[] accept) {
			if (this.eventSink != null) this.eventSink.FireRedirect(location, accept);
		}
		public override void RaiseDisconnected(int code, string description) {
			if (this.eventSink != null) this.eventSink.FireDisconnected(code, description);
		}
		public override void RaiseHeader(string field, string value) {
			// Unlike the other events, headers are forwarded only while kv is null.
			if (this.eventSink != null && this.kv == null) this.eventSink.FireHeader(field, value);
		}

		public override void RaiseError (int code, string description) {
			if (this.eventSink != null) this.eventSink.FireError(code, description);
		}
		public override void RaiseStatus (string version, int code, string description) {
			if (this.eventSink != null) this.eventSink.FireStatus(version, code, description);
		}
		public override void RaiseCharacters(byte[] data) {
			if (this.eventSink != null) this.eventSink.FireCharacters(data);
		}
		public override void RaiseComment(string text) {
			if (this.eventSink != null) this.eventSink.FireComment(text);
		}
		public override void RaiseEndElement(string namespaceUri, string element, string qualifiedName, bool isEmpty) {
			if (this.eventSink != null) this.eventSink.FireEndElement(namespaceUri, element, qualifiedName, isEmpty);
		}
		public override void RaiseEndElement(string element) {
			// The single-name overload sends empty namespace and qualified names, with isEmpty set
			// to false.
			if (this.eventSink != null) this.eventSink.FireEndElement("",element,"",false);
		}
		public override void RaiseEndPrefixMapping(string prefix) {
			if (this.eventSink != null) this.eventSink.FireEndPrefixMapping(prefix);
		}
		public override void RaiseEvalEntity(string entity, string[] value) {
			if (this.eventSink != null) this.eventSink.FireEvalEntity(entity, value);
		}
		public override void RaiseIgnorableWhitespace(string text) {
			if (this.eventSink != null) this.eventSink.FireIgnorableWhitespace(text);
		}
		public override void RaiseMeta(string text) {
			if (this.eventSink != null) this.eventSink.FireMeta(text);
		}
		public override void RaisePI(string text) {
			if (this.eventSink != null) this.eventSink.FirePI(text);
		}
		public override void RaiseSpecialSection(string sectionId, string text) {
			if (this.eventSink != null) this.eventSink.FireSpecialSection(sectionId,text);
		}
		public override void RaiseStartElement(string namespaceUri, string element, string qualifiedName, bool isEmpty) {
			if (this.eventSink != null) this.eventSink.FireStartElement(namespaceUri,element,qualifiedName,isEmpty);
		}
		public override void RaiseStartElement(string element) {
			// As with RaiseEndElement(string), the namespace and qualified names are sent empty
			// and isEmpty is false.
			if (this.eventSink != null) this.eventSink.FireStartElement("",element,"",false);
		}
		public override void RaiseStartPrefixMapping(string prefix, string uri) {
			if (this.eventSink != null) this.eventSink.FireStartPrefixMapping(prefix, uri);
		}
		public override void RaiseSslServerAuthentication(byte[] certEncoded, string certSubject, string certIssuer, string status, bool[] accept) {
			if (this.eventSink != null) this.eventSink.FireSSLServerAuthentication(certEncoded,certSubject,certIssuer,status,accept);
		}
		public override void RaiseSslStatus(string message) {
			if (this.eventSink != null) this.eventSink.FireSSLStatus(message);
		}
	}
	/// <summary>
	/// Holds a table's name, URL and last-modified time, all as text.
	/// </summary>
	internal sealed class TableEntry  : DescriptiveObjectBase, System.ICloneable {
		TextBuilder name;
		TextBuilder url;
		TextBuilder lastModified;

		public TableEntry() {
			this.name = new TextBuilder();
			this.url = new TextBuilder();
			this.lastModified = new TextBuilder();
		}
		public TableEntry(string name, string url, string lastModified) {
			this.name = new TextBuilder();
			this.url = new TextBuilder();
			this.lastModified = new TextBuilder();
			this.name.Set(name);
			this.url.Set(url);
			this.lastModified.Set(lastModified);
		}

		public string GetName() {
			return this.name.Text();
		}

		public string GetUrl() {
			return this.url.Text();
		}

		public string GetLastModified() {
			return this.lastModified.Text();
		}

		public void SetName(string value) {
			this.name.Set(value);
		}

		public void SetUrl(string value) {
			this.url.Set(value);
		}

		public void SetLastModified(string value) {
			this.lastModified.Set(value);
		}

		/// <summary>
		/// The clone has its own name, URL and date, so a setter called on one copy is not seen by
		/// the other.
		/// </summary>
		public object Clone() {
			return new TableEntry(this.GetName(), this.GetUrl(), this.GetLastModified());
		}
	}
}
