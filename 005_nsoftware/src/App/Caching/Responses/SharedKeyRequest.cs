/*
 * Builds and signs HTTP requests for a storage service that uses a SharedKey authorization header,
 * and defines small holders for blob, block, container and table-entity data. SharedKeyRequest
 * keeps the standard headers in their own fields, other headers in parallel name/value tables and
 * query parameters in a list. WriteHeaders then builds a canonical string from that same state,
 * signs it with HMAC-SHA256 using the Base64-decoded access key, and writes the Authorization line
 * before every other header. All headers and query values must therefore be set before
 * WriteHeaders runs. ResetState clears them between requests and then re-applies RawHeaders. The
 * other classes only store text and numbers, and most of them copy themselves field by field.
 */
using System;
using System.Text;
using System.Security.Cryptography;

namespace App.Caching.Responses
{
    /// <summary>
    /// Per-request state for a SharedKey-signed call. Credentials, path and URL survive ResetState
    /// but not Reset. Header fields, header tables and query parameters are cleared by ResetState.
    /// The constructor runs Reset, so a new instance starts with the fixed API version, an empty
    /// request method and no headers.
    /// </summary>
    internal class SharedKeyRequest : StorageRequestBase
    {
        /// <summary>
        /// Read by WriteAuthorizationHeader. 0, the value the constructor sets, selects
        /// BuildCanonicalString. Any other value selects BuildCanonicalStringLite.
        /// </summary>
        protected internal int AuthScheme;
        /// <summary>
        /// AddTimeoutQuery turns this into a timeout query parameter only when it is above 0. Reset
        /// sets it to 0, which adds nothing.
        /// </summary>
        protected internal int TimeoutSeconds;
        /// <summary>
        /// Set by Cancel and cleared by ResetState. ValidateResponseStatus throws error 301 while
        /// it is set, even when the status code is acceptable.
        /// </summary>
        bool cancelled;
        /// <summary>
        /// Read only by IsAnonymous and by BuildRequestUrl when no explicit RequestUrl is given.
        /// </summary>
        bool anonymous;
        /// <summary>
        /// When true, ComputeSignature logs the exact string being signed before hashing it.
        /// </summary>
        protected internal bool DebugTrace;
        /// <summary>
        /// Parallel tables: entry i of msHeaderNames pairs with entry i of msHeaderValues. These
        /// are the headers that AppendCanonicalHeaders folds into the full and legacy strings to
        /// sign. Duplicate names are kept and are signed as one comma-joined line.
        /// </summary>
        NameTable msHeaderNames = new NameTable();
        NameTable msHeaderValues = new NameTable();
        /// <summary>
        /// Parallel tables written by WriteHeaders but never read by any canonical-string builder.
        /// </summary>
        NameTable otherHeaderNames = new NameTable();
        NameTable otherHeaderValues = new NameTable();
        /// <summary>
        /// One field for each standard header that SetHeader recognizes. WriteHeaders skips a field
        /// whose value is empty. BuildFullCanonicalString still emits a line for an empty field, so
        /// every value keeps its fixed position in the signed text.
        /// </summary>
        TextBuilder contentEncoding = new TextBuilder();
        TextBuilder contentLanguage = new TextBuilder();
        TextBuilder contentLength = new TextBuilder();
        TextBuilder contentMd5 = new TextBuilder();
        TextBuilder date = new TextBuilder();
        TextBuilder ifModifiedSince = new TextBuilder();
        TextBuilder ifNoneMatch = new TextBuilder();
        TextBuilder ifUnmodifiedSince = new TextBuilder();
        TextBuilder range = new TextBuilder();
        TextBuilder accountName = new TextBuilder();
        TextBuilder accessKey = new TextBuilder();
        /// <summary>
        /// Output pattern for FormatDate. It is set only through the DateFormat property and is not
        /// cleared by Reset.
        /// </summary>
        TextBuilder dateFormat = new TextBuilder();
        DateTimeFormatter dateFormatter = new DateTimeFormatter();
        protected internal TextBuilder RequestUrl = new TextBuilder();
        protected internal TextBuilder ETag = new TextBuilder();
        protected internal TextBuilder ContentType = new TextBuilder();
        protected internal TextBuilder IfMatch = new TextBuilder();
        protected internal TextBuilder ResourcePath = new TextBuilder();
        protected internal TextBuilder TargetUrl = new TextBuilder();
        protected internal TextBuilder ApiVersion = new TextBuilder();
        protected internal TextBuilder RawHeaders = new TextBuilder();
        protected internal TextBuilder LastModified = new TextBuilder();
        protected internal TextBuilder StorageHost = new TextBuilder();
        /// <summary>
        /// ValidateResponseStatus tests the status code with IndexOf on this text, so it is a
        /// substring search. For example, "200 201 202" accepts "200", "201" and "202".
        /// </summary>
        protected internal TextBuilder ValidStatusCodes = new TextBuilder();
        /// <summary>
        /// KeyValueItem entries that AddMetadataHeaders turns into x-ms-meta- headers. Reset clears
        /// them; ResetState does not.
        /// </summary>
        protected internal ItemList MetadataItems = new ItemList();
        /// <summary>
        /// QueryParameter entries in the order they were added. A name may repeat; BuildRequestUrl
        /// and AppendCanonicalResource collect its values into one entry.
        /// </summary>
        ItemList queryParameters = new ItemList();
        /// <summary>
        /// Assigned only when the owner passed to the constructor is an OwnerContext; otherwise it
        /// stays null.
        /// </summary>
        OwnerContext ownerContext;

        /// <summary>
        /// Sets auth scheme 0 and prepares the shared date formatter before Reset runs. Reset ends
        /// in ResetState and ApplyRawHeaders.
        /// </summary>
        public SharedKeyRequest(object owner, object context)
            : base(owner, context)
        {
            SetAuthScheme(0);
            dateFormatter.InitializeNames();
            if ((owner is OwnerContext)) {
                ownerContext = (OwnerContext)owner;
            }
            // A StorageException thrown during this first Reset is ignored, so it does not stop
            // construction.
            try {
                Reset();
            }
            catch (StorageException) {
            }
        }

        public string GetAccountName()
        {
            return accountName.Text();
        }

        public string GetAccessKey()
        {
            return accessKey.Text();
        }

        public bool IsAnonymous()
        {
            return anonymous;
        }

        public string GetApiVersion()
        {
            return ApiVersion.Text();
        }

        public int GetAuthScheme()
        {
            return AuthScheme;
        }

        public string GetRawHeaders()
        {
            return RawHeaders.Text();
        }

        /// <summary>
        /// Trimmed on entry. ComputeSignature later Base64-decodes this text to get the HMAC key,
        /// so it has to hold the Base64 form of the key.
        /// </summary>
        public int SetAccessKey(string value)
        {
            accessKey.Set(value);
            accessKey.Trim();
            return 0;
        }

        public int SetAnonymous(bool value)
        {
            anonymous = value;
            return 0;
        }

        /// <summary>
        /// Trimmed because the name goes into the Authorization header, the default host name and
        /// the canonical resource "/account…". Stray whitespace in any of these would change the
        /// URL or the signature.
        /// </summary>
        public int SetAccountName(string value)
        {
            accountName.Set(value);
            accountName.Trim();
            return 0;
        }

        /// <summary>
        /// Stored as given, without trimming. IsCurrentVersion compares this text, so only an
        /// exact, case-insensitive match with the fixed version string selects the full and lite
        /// canonical forms.
        /// </summary>
        public int SetApiVersion(string value)
        {
            ApiVersion.Set(value);
            return 0;
        }

        public int SetAuthScheme(int value)
        {
            AuthScheme = value;
            return 0;
        }

        /// <summary>
        /// Takes effect only the next time ResetState runs ApplyRawHeaders. Headers that are
        /// already set are not changed by this call.
        /// </summary>
        public void SetRawHeaders(string value)
        {
            RawHeaders.Set(value);
        }

        /// <summary>
        /// Writes the Authorization line, then each non-empty standard header in a fixed order,
        /// then the headers in the unsigned tables, then the headers in the signed tables, each
        /// ended by CRLF. The signature is computed here from the current fields, so every
        /// SetHeader, AddQueryParameter and ResourcePath change must come before this call.
        /// </summary>
        protected internal override void WriteHeaders(HeaderWriter writer)
        {
            int i;
            WriteAuthorizationHeader(writer);
            if (contentEncoding.EqualsIgnoreCase("")==false) {
                writer.Append("Content-Encoding: ");
                writer.Append(contentEncoding.Text());
                writer.Append("\r\n");
            }
            if (contentLanguage.EqualsIgnoreCase("") == false) {
                writer.Append("Content-Language: ");
                writer.Append(contentLanguage.Text());
                writer.Append("\r\n");
            }
            if (contentMd5.EqualsIgnoreCase("") == false) {
                writer.Append("Content-MD5: ");
                writer.Append(contentMd5.Text());
                writer.Append("\r\n");
            }
            if (contentLength.EqualsIgnoreCase("") == false) {
                writer.Append("Content-Length: ");
                writer.Append(contentLength.Text());
                writer.Append("\r\n");
            }
            if (ContentType.EqualsIgnoreCase("") == false) {
                writer.Append("Content-Type: ");
                writer.Append(ContentType.Text());
                writer.Append("\r\n");
            }
            if (date.EqualsIgnoreCase("") == false) {
                writer.Append("Date: ");
                writer.Append(date.Text());
                writer.Append("\r\n");
            }
            if (ifModifiedSince.EqualsIgnoreCase("") == false) {
                writer.Append("If-Modified-Since: ");
                writer.Append(ifModifiedSince.Text());
                writer.Append("\r\n");
            }
            if (IfMatch.EqualsIgnoreCase("") == false) {
                writer.Append("If-Match: ");
                writer.Append(IfMatch.Text());
                writer.Append("\r\n");
            }
            if (ifNoneMatch.EqualsIgnoreCase("") == false) {
                writer.Append("If-None-Match: ");
                writer.Append(ifNoneMatch.Text());
                writer.Append("\r\n");
            }
            if (ifUnmodifiedSince.EqualsIgnoreCase("") == false) {
                writer.Append("If-Unmodified-Since: ");
                writer.Append(ifUnmodifiedSince.Text());
                writer.Append("\r\n");
            }
            if (range.EqualsIgnoreCase("") == false) {
                writer.Append("Range: ");
                writer.Append(range.Text());
                writer.Append("\r\n");
            }
            // Duplicate names are written as separate header lines, in the order they were added.
            for (i = 0; i < otherHeaderNames.Count(); i++) {
                writer.Append(otherHeaderNames.Get(i));
                writer.Append(": ");
                writer.Append(otherHeaderValues.Get(i));
                writer.Append("\r\n");
            }
            for (i = 0; i < msHeaderNames.Count(); i++) {
                writer.Append(msHeaderNames.Get(i));
                writer.Append(": ");
                writer.Append(msHeaderValues.Get(i));
                writer.Append("\r\n");
            }
        }

        /// <summary>
        /// Builds the string to sign for the selected scheme, signs it and writes "SharedKey
        /// account:signature". For example, account "acct" and signature "abc=" produce
        /// "Authorization: SharedKey acct:abc=".
        /// </summary>
        void WriteAuthorizationHeader(HeaderWriter writer)
        {
            TextBuilder stringToSign = new TextBuilder();
            TextBuilder signature = new TextBuilder();
            if (GetAuthScheme() == 0) BuildCanonicalString(stringToSign); else BuildCanonicalStringLite(stringToSign);
            ComputeSignature(stringToSign, signature);
            writer.Append("Authorization: SharedKey ");
            writer.Append(GetAccountName());
            writer.Append(":");
            writer.Append(signature.Text());
            writer.Append("\r\n");
        }

        /// <summary>
        /// Chooses the full form when the API version is current and the legacy form otherwise. The
        /// legacy form leaves out eight of the eleven standard-header lines and most query
        /// parameters.
        /// </summary>
        protected internal void BuildCanonicalString(TextBuilder target)
        {
            if (IsCurrentVersion()) {
                BuildFullCanonicalString(target);
            }
            else {
                BuildLegacyCanonicalString(target);
            }
        }

        /// <summary>
        /// Chooses the lite form when the API version is current. For any other version only the
        /// x-ms-date value and the legacy resource are signed, with no method line.
        /// </summary>
        protected internal void BuildCanonicalStringLite(TextBuilder target)
        {
            if (IsCurrentVersion()) {
                BuildLiteCanonicalString(target);
            }
            else {
                BuildDateOnlyCanonicalString(target);
            }
        }

        /// <summary>
        /// When RequestUrl is set, it is used minus one trailing slash; otherwise the account name,
        /// a dot and StorageHost are used. The percent-encoded ResourcePath and the query string
        /// follow. Each collected name appears once, with its values URI-escaped and joined by %2c
        /// (an escaped comma). Names keep their first-seen order, while signing sorts them.
        /// Example: timeout=30 and then comp=list and comp=meta give
        /// "?timeout=30&amp;comp=list%2cmeta".
        /// </summary>
        protected internal int BuildRequestUrl(TextBuilder uri)
        {
            int i;
            int j;
            uri.Clear();
            if (this.RequestUrl.Length() > 0) {
                uri.Append(this.RequestUrl.Text());
                // Only one trailing slash is removed, so the resource path appended next does not
                // follow a slash from RequestUrl.
                if (uri.EndsWith("/")) {
                    uri.KeepRange(0, uri.Length() - 1);
                }
            }
            else {
                if (anonymous) {
                    uri.Append("");
                }
                else {
                    uri.Append("");
                }
                uri.Append(GetAccountName());
                uri.Append(".");
                uri.Append(this.StorageHost.Text());
            }
            TextBuilder path = new TextBuilder();
            EncodeResourcePath(path);
            uri.Append(path.Text());
            TextBuilder separator = new TextBuilder();
            separator.Set("?");
            NameTable names = new NameTable();
            NameTable values = new NameTable();
            CollectQueryNames(names);
            for (i = 0; i < names.Count(); i++) {
                String name = names.Get(i);
                TextBuilder joined = new TextBuilder();
                TextBuilder delimiter = new TextBuilder();
                GetQueryValues(name, values);
                // delimiter is empty for the first value and "%2c" for every later one, so the
                // joined text never starts with a separator.
                for (j = 0; j < values.Count(); j++) {
                    joined.Append(delimiter.Text());
                    joined.AppendUriEscaped(values.Get(j));
                    delimiter.Set("%2c");
                }
                uri.Append(separator.Text());
                uri.AppendUriEscaped(name);
                uri.Append("=");
                uri.Append(joined.Text());
                // The first pair is preceded by "?" and every later pair by "&".
                separator.Set("&");
            }
            return 0;
        }

        /// <summary>
        /// Converts local time to UTC before formatting because .NET's "R" pattern formats the
        /// value as given and labels it GMT without converting it. The return value is whatever
        /// TextBuilder.Set returns.
        /// </summary>
        protected internal int SetRfc1123Date(TextBuilder target)
        {
            target.Clear();
            TextBuilder result = target;
            DateTime now = DateTime.Now;
            now = now.ToUniversalTime();
            return result.Set(now.ToString("R"));
        }

        /// <summary>
        /// UTC time with five fractional-second digits. The T and Z are literal characters in the
        /// pattern.
        /// </summary>
        protected internal void SetIsoTimestamp(TextBuilder target)
        {
            DateTime now = DateTime.UtcNow;
            target.Set(now.ToString("yyyy-MM-ddTHH:mm:ss.fffffZ"));
        }

        /// <summary>
        /// Current UTC time moved by seconds, which may be negative, formatted without fractional
        /// seconds.
        /// </summary>
        protected internal void SetTimestampWithOffset(TextBuilder target, long seconds)
        {
            DateTime now = DateTime.UtcNow;
            now = now.AddSeconds(seconds);
            target.Set(now.ToString("yyyy-MM-ddTHH:mm:ssZ"));
        }

        /// <summary>
        /// Clears credentials, path, URL, ETag, trace, timeout, query parameters and metadata, then
        /// runs ResetState and then the base reset. RawHeaders is emptied before ResetState, so
        /// ApplyRawHeaders adds no headers during a full Reset.
        /// </summary>
        public override void Reset()
        {
            DebugTrace = false;
            anonymous = false;
            TimeoutSeconds = 0;
            queryParameters.Clear();
            MetadataItems.Clear();
            accountName.Set("");
            ResourcePath.Set("");
            RequestUrl.Set("");
            accessKey.Set("");
            ETag.Set("");
            RawHeaders.Set("");
            LastModified.Set("");
            ResetState();
            base.Reset();
        }

        /// <summary>
        /// Sends each metadata item through SetHeader and adds the x-ms-meta- prefix when the name
        /// lacks it. For example, "color" becomes "x-ms-meta-color" and "x-ms-meta-color" is kept
        /// as it is. Call this before WriteHeaders so the headers are included when the request is
        /// signed and written.
        /// </summary>
        protected internal void AddMetadataHeaders()
        {
            for (int i = 0; i < MetadataItems.Size(); i++) {
                KeyValueItem item = (KeyValueItem)MetadataItems.ItemAt(i);
                TextBuilder name = new TextBuilder();
                name.Set(item.GetName());
                if (name.StartsWith("x-ms-meta-") == false) {
                    name.Set("x-ms-meta-");
                    name.Append(item.GetName());
                }
                SetHeader(name.Text(), item.GetValue());
            }
        }

        /// <summary>
        /// Only sets the flag here and passes on to the base. The flag takes effect when
        /// ValidateResponseStatus runs after the response.
        /// </summary>
        public override void Cancel()
        {
            cancelled = true;
            base.Cancel();
        }

        /// <summary>
        /// Clears the target URL, every header field and table, and the query parameters. Restores
        /// the fixed API version and an empty request method, and clears the cancel flag.
        /// Credentials, ResourcePath and metadata items are kept, so one instance can send several
        /// requests.
        /// </summary>
        protected internal virtual void ResetState()
        {
            TargetUrl.Clear();
            msHeaderNames.Clear();
            msHeaderValues.Clear();
            otherHeaderNames.Clear();
            otherHeaderValues.Clear();
            contentEncoding.Clear();
            contentLanguage.Clear();
            contentLength.Clear();
            contentMd5.Clear();
            ContentType.Clear();
            date.Clear();
            ifModifiedSince.Clear();
            IfMatch.Clear();
            ifNoneMatch.Clear();
            ifUnmodifiedSince.Clear();
            range.Clear();
            ApiVersion.Set("2009-09-19");
            cancelled = false;
            queryParameters.Clear();
            base.SetRequestMethod("");
            // Runs last, so the raw headers are applied to freshly cleared fields and are not
            // wiped out by the clears above.
            ApplyRawHeaders();
        }

        /// <summary>
        /// Computes HMAC-SHA256 over the bytes of stringToSign, keyed with the Base64-decoded
        /// access key, and stores the Base64 digest in signature. An exception inside the try block
        /// is caught and signature keeps its previous contents. When the method returns, the value
        /// is 0.
        /// </summary>
        protected internal int ComputeSignature(TextBuilder stringToSign, TextBuilder signature)
        {
            int result = 0;
            // The trace shows the exact canonical text, which is what must be compared when the
            // server rejects a signature.
            if (DebugTrace) {
                TextBuilder message = new TextBuilder();
                message.Set("Data to sign: ");
                message.Append(stringToSign.Text());
                LogTrace("", -1, message.Text());
            }
            byte[] data = stringToSign.ToBytes();
            byte[] key = Base64Helper.DecodeBase64(GetAccessKey());
            try {
                KeyedHashAlgorithm hmac = CryptoFactory.CreateHmac("hmacsha256");
                hmac.Key = key;
                signature.SetBytes(Base64Helper.ToBase64Bytes(hmac.ComputeHash(data)));
            }
            catch (Exception) {
            }
            return result;
        }

        /// <summary>
        /// A parameter with an empty name or an empty value is dropped without error, so a name
        /// with no value cannot be added. Repeated names are stored as separate entries. The method
        /// returns 0 in every case.
        /// </summary>
        protected internal int AddQueryParameter(string name, string value)
        {
            if (((ConfigurationProvider)this).LengthOf(name) == 0) {
                return 0;
            }
            int result = 0;
            if (((ConfigurationProvider)this).LengthOf(value) > 0) {
                QueryParameter parameter = new QueryParameter();
                parameter.SetName(name);
                parameter.SetValue(value);
                queryParameters.Add(parameter);
            }
            return result;
        }

        /// <summary>
        /// Sorts a header by a case-insensitive name match. The eleven standard names go to their
        /// own fields, and a later value replaces an earlier one: "content-type" a, then
        /// "Content-Type" b, leaves b. Any other name is appended to a name/value table, and
        /// duplicates are kept.
        /// </summary>
        protected internal void SetHeader(string name, string value)
        {
            TextBuilder headerName = new TextBuilder();
            headerName.Set(name);
            if (CompareIgnoreCase(name, "Content-Encoding") == 0) {
                contentEncoding.Set(value);
            }
            else {
                if (CompareIgnoreCase(name, "Content-Language") == 0) {
                    contentLanguage.Set(value);
                }
                else {
                    if (CompareIgnoreCase(name, "Content-Length") == 0) {
                        contentLength.Set(value);
                    }
                    else {
                        if (CompareIgnoreCase(name, "Content-MD5") == 0) {
                            contentMd5.Set(value);
                        }
                        else {
                            if (CompareIgnoreCase(name, "Content-Type") == 0) {
                                ContentType.Set(value);
                            }
                            else {
                                if (CompareIgnoreCase(name, "Date") == 0) {
                                    date.Set(value);
                                }
                                else {
                                    if (CompareIgnoreCase(name, "If-Modified-Since") == 0) {
                                        ifModifiedSince.Set(value);
                                    }
                                    else {
                                        if (CompareIgnoreCase(name, "If-Match") == 0) {
                                            IfMatch.Set(value);
                                        }
                                        else {
                                            if (CompareIgnoreCase(name, "If-None-Match") == 0) {
                                                ifNoneMatch.Set(value);
                                            }
                                            else {
                                                if (CompareIgnoreCase(name, "If-Unmodified-Since") == 0) {
                                                    ifUnmodifiedSince.Set(value);
                                                }
                                                else {
                                                    if (CompareIgnoreCase(name, "Range") == 0) {
                                                        range.Set(value);
                                                    }
                                                    else {
                                                        if (headerName.StartsWith("")) {
                                                            msHeaderNames.Add(name);
                                                            msHeaderValues.Add(value);
                                                        }
                                                        else {
                                                            otherHeaderNames.Add(name);
                                                            otherHeaderValues.Add(value);
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Adds x-ms-date with the current RFC 1123 time. The lite and date-only canonical forms
        /// read back only the first x-ms-date value, so calling this twice signs the older date.
        /// </summary>
        protected internal void SetDateHeader()
        {
            TextBuilder now = new TextBuilder();
            SetRfc1123Date(now);
            SetHeader("x-ms-date", now.Text());
        }

        /// <summary>
        /// Adds x-ms-version only when the API version is current; otherwise it returns without
        /// adding a header. When the version is current, the parsed date equals the fixed date, the
        /// comparison is at least 0, and the header carries the fixed string. A parse failure also
        /// falls back to the fixed string.
        /// </summary>
        protected internal void SetVersionHeader()
        {
            TextBuilder version;
            DateTime requested, current;
            if (IsCurrentVersion() == false) {
                return;
            }
            version = new TextBuilder();
            if (ApiVersion.Length() == 0) {
                ApiVersion.Set("2009-09-19");
            }
            version.Set(ApiVersion.Text());
            current = new DateTime(2009, 9, 19);
            try {
                requested = DateTime.Parse(ApiVersion.Text());
                if (requested.CompareTo(current) >= 0) {
                    version.Set("2009-09-19");
                }
                else {
                    version.Set(ApiVersion.Text());
                }
            }
            catch (Exception) {
                version.Set("2009-09-19");
            }
            SetHeader("x-ms-version", version.Text());
        }

        /// <summary>
        /// Both headers get the same fixed value and are routed like any other header that is not
        /// one of the standard ones.
        /// </summary>
        protected internal void SetDataServiceHeaders()
        {
            SetHeader("DataServiceVersion", "1.0;NetFx");
            SetHeader("MaxDataServiceVersion", "1.0;NetFx");
        }

        /// <summary>
        /// Parses the response body as XML and sets error to "code:message" from /Error/Code and
        /// /Error/Message. For example, Code "X" and Message "Y" give "X:Y". If the body is empty
        /// or any step throws, error is left unchanged, because it is assigned only after both
        /// values are read.
        /// </summary>
        protected internal void ParseErrorResponse(TextBuilder error)
        {
            TextBuilder response = new TextBuilder();
            TextBuilder message = new TextBuilder();
            response.SetBytes(base.GetResponseBody());
            if (response.Length() != 0) {
                try {
                    XmlDocumentReader reader = new XmlDocumentReader(null, this);
                    reader.eK(true);
                    reader.Parse(response.Text());
                    reader.SelectPath("/Error/Code");
                    message.Set(reader.GetText());
                    message.Append(':');
                    reader.SelectPath("/Error/Message");
                    message.Append(reader.GetText());
                    error.Set(message.Text());
                }
                catch (Exception) {
                }
            }
        }

        /// <summary>
        /// index is zero-based into the base response header list. Use it with
        /// GetResponseHeaderCount and GetResponseHeaderName to walk the headers in order.
        /// </summary>
        protected internal string GetResponseHeaderValue(int index)
        {
            NameValuePair header = (NameValuePair)base.GetResponseHeaderList().ItemAt(index);
            return header.GetValue();
        }

        protected internal string GetResponseHeaderName(int index)
        {
            NameValuePair header = (NameValuePair)base.GetResponseHeaderList().ItemAt(index);
            return header.GetName();
        }

        protected internal int GetResponseHeaderCount()
        {
            return base.GetResponseHeaderList().Size();
        }

        /// <summary>
        /// Throws 301 if Cancel was called. Otherwise it takes the second space-separated token of
        /// the status line, such as "201" from "HTTP/1.1 201 Created", and throws 601 with that
        /// code unless ValidStatusCodes contains it. If splitting throws, the code stays empty and
        /// the check still runs.
        /// </summary>
        protected internal virtual int ValidateResponseStatus()
        {
            int result = 0;
            if (cancelled) {
                throw new StorageException(301, "Interrupted.");
            }
            string statusCode = "";
            try {
                StringSplitter splitter = new StringSplitter();
                splitter.Split(base.GetResponseStatusLine(), " ");
                splitter.NextToken();
                statusCode = splitter.NextToken();
            }
            catch (Exception) {
            }
            if (ValidStatusCodes.IndexOf(statusCode) < 0) {
                TextBuilder message = new TextBuilder();
                message.Set("The operation failed with error code[");
                message.Append(statusCode);
                message.Append("].");
                throw new StorageException(601, message.Text());
            }
            return result;
        }

        /// <summary>
        /// Checks the trimmed values stored by the setters, so input that trims to nothing is
        /// rejected. The account is checked before the key.
        /// </summary>
        protected internal int ValidateCredentials()
        {
            int result = 0;
            if (accountName.Length() == 0) {
                throw new StorageException(601, "The account you provided is invalid.");
            }
            if (accessKey.Length() == 0) {
                throw new StorageException(601, "The AccessKey you provided is invalid.");
            }
            return result;
        }

        /// <summary>
        /// Must run before the URL is built and the request signed, so the parameter appears in
        /// both. For example, 30 adds timeout=30; 0 or less adds nothing.
        /// </summary>
        protected internal int AddTimeoutQuery()
        {
            if (TimeoutSeconds > 0) {
                TextBuilder timeout = new TextBuilder();
                timeout.Append(TimeoutSeconds);
                AddQueryParameter("timeout", timeout.Text());
            }
            return 0;
        }

        /// <summary>
        /// Same as FormatDate with the option argument true, which is passed to the formatter's
        /// Parse.
        /// </summary>
        protected internal int FormatHttpDate(TextBuilder target, string value)
        {
            return FormatDate(target, value, true);
        }

        /// <summary>
        /// Parses value with the shared dateFormatter field, then writes it to target in the
        /// DateFormat pattern. Parse and format both use that one field, so the two steps must run
        /// together.
        /// </summary>
        protected internal int FormatDate(TextBuilder target, string value, bool option)
        {
            target.Clear();
            dateFormatter.Parse(value, option);
            dateFormatter.FormatPattern(target, dateFormat.Text());
            return 0;
        }

        /// <summary>
        /// Sets the URL first so PerformAction runs with it.
        /// </summary>
        public override void Get(string value)
        {
            SetUrl(value);
            PerformAction(1);
        }

        /// <summary>
        /// Only records the item. AddMetadataHeaders later turns it into a header and adds the
        /// x-ms-meta- prefix if it is missing.
        /// </summary>
        public void AddMetadata(string name, string value)
        {
            KeyValueItem item = new KeyValueItem();
            item.SetName(name);
            item.SetValue(value);
            MetadataItems.Add(item);
        }

        /// <summary>
        /// Splits RawHeaders on CRLF and skips empty lines. A line with a colon starts a header:
        /// the name is the text before the first colon and the value is the trimmed rest. A line
        /// without a colon is a continuation, added to the previous value after a space. Example:
        /// "A: 1\r\nmore\r\nB:3" gives A = "1 more" and B = "3". Each pair then goes through
        /// SetHeader.
        /// </summary>
        int ApplyRawHeaders()
        {
            int result = 0;
            if (RawHeaders.Length() == 0) {
                return 0;
            }
            StringSplitter lines;
            TextBuilder line;
            NameTable names, values;
            int colon;
            result = 0;
            lines = new StringSplitter();
            line = new TextBuilder();
            names = new NameTable();
            values = new NameTable();
            lines.Split(GetRawHeaders(), "\r\n");
            lines.SetSkipEmpty(true);
            while (lines.HasNext()) {
                line.Set(lines.Next());
                colon = line.IndexOf(':');
                if (colon == -1) {
                    values.AppendToLast(" ");
                    values.AppendToLast(line.Text());
                }
                else {
                    names.AddTruncated(line.Text(), colon);
                    line.KeepFrom(colon + 1);
                    line.Trim();
                    values.Add(line.Text());
                }
            }
            for (int i = 0; i < names.Count(); i++) {
                SetHeader(names.Get(i), values.Get(i));
            }
            return result;
        }

        /// <summary>
        /// Collects distinct names from the signed header table in first-seen order. Duplicates are
        /// found with NameTable.IndexOf, while GetHeaderValues matches names case-insensitively.
        /// </summary>
        int CollectHeaderNames(NameTable names)
        {
            int i;
            names.Clear();
            for (i = 0; i < msHeaderNames.Count(); i++) {
                if (names.IndexOf(msHeaderNames.Get(i)) < 0) {
                    names.Add(msHeaderNames.Get(i));
                }
            }
            return 0;
        }

        /// <summary>
        /// Collects distinct query names in first-seen order, found with NameTable.IndexOf.
        /// GetQueryValues then matches each name case-insensitively.
        /// </summary>
        int CollectQueryNames(NameTable names)
        {
            names.Clear();
            for (int i = 0; i < queryParameters.Size(); i++) {
                QueryParameter parameter = (QueryParameter)queryParameters.ItemAt(i);
                if (names.IndexOf(parameter.GetName()) < 0) {
                    names.Add(parameter.GetName());
                }
            }
            return 0;
        }

        /// <summary>
        /// Matches names case-insensitively and keeps insertion order. It clears values first, so
        /// callers can reuse one table across names.
        /// </summary>
        int GetHeaderValues(string name, NameTable values)
        {
            int i;
            int result = 0;
            values.Clear();
            for (i = 0; i < msHeaderNames.Count(); i++) {
                if (CompareIgnoreCase(name, msHeaderNames.Get(i)) == 0) {
                    values.Add(msHeaderValues.Get(i));
                }
            }
            return result;
        }

        /// <summary>
        /// Matches query names case-insensitively and keeps insertion order. It clears values
        /// first, so callers can reuse one table inside their loops.
        /// </summary>
        int GetQueryValues(string name, NameTable values)
        {
            int result = 0;
            values.Clear();
            for (int i = 0; i < queryParameters.Size(); i++) {
                QueryParameter parameter = (QueryParameter)queryParameters.ItemAt(i);
                if (CompareIgnoreCase(name, parameter.GetName()) == 0) {
                    values.Add(parameter.GetValue());
                }
            }
            return result;
        }

        /// <summary>
        /// Writes the method, then the eleven standard header values in a fixed order, each after a
        /// newline, then the canonical headers and the resource. Example: a GET with only
        /// Content-Type "text/plain" starts "GET\n\n\n\n\ntext/plain\n\n\n\n\n\n".
        /// </summary>
        void BuildFullCanonicalString(TextBuilder target)
        {
            target.Append(base.GetRequestMethod());
            AppendLine(target, contentEncoding.Text());
            AppendLine(target, contentLanguage.Text());
            AppendLine(target, contentLength.Text());
            AppendLine(target, contentMd5.Text());
            AppendLine(target, ContentType.Text());
            AppendLine(target, date.Text());
            AppendLine(target, ifModifiedSince.Text());
            AppendLine(target, IfMatch.Text());
            AppendLine(target, ifNoneMatch.Text());
            AppendLine(target, ifUnmodifiedSince.Text());
            AppendLine(target, range.Text());
            AppendCanonicalHeaders(target);
            AppendCanonicalResource(target);
        }

        /// <summary>
        /// Writes only the method, Content-MD5, Content-Type and Date lines, then the canonical
        /// headers, then a resource that keeps only the comp parameter.
        /// </summary>
        void BuildLegacyCanonicalString(TextBuilder target)
        {
            target.Append(base.GetRequestMethod());
            AppendLine(target, contentMd5.Text());
            AppendLine(target, ContentType.Text());
            AppendLine(target, date.Text());
            AppendCanonicalHeaders(target);
            AppendLegacyCanonicalResource(target);
        }

        /// <summary>
        /// Writes the method, Content-MD5, Content-Type, the first x-ms-date value and the legacy
        /// resource, with no canonical headers. SetDateHeader must have run first so that a date
        /// value exists.
        /// </summary>
        void BuildLiteCanonicalString(TextBuilder target)
        {
            target.Append(base.GetRequestMethod());
            AppendLine(target, contentMd5.Text());
            AppendLine(target, ContentType.Text());
            NameTable dates = new NameTable();
            GetHeaderValues("x-ms-date", dates);
            AppendLine(target, dates.Get(0));
            AppendLegacyCanonicalResource(target);
        }

        /// <summary>
        /// Has no method line: only the first x-ms-date value followed by the legacy resource.
        /// </summary>
        void BuildDateOnlyCanonicalString(TextBuilder target)
        {
            NameTable dates = new NameTable();
            GetHeaderValues("x-ms-date", dates);
            target.Append(dates.Get(0));
            AppendLegacyCanonicalResource(target);
        }

        /// <summary>
        /// For each distinct signed header name, sorted case-insensitively, writes a newline, the
        /// lowercased name, a colon and its values joined by commas. Leading spaces are removed
        /// from each value and line breaks become spaces. Example: x-ms-date "d" and x-ms-meta-a "
        /// 1" and "2" give "\nx-ms-date:d\nx-ms-meta-a:1,2".
        /// </summary>
        void AppendCanonicalHeaders(TextBuilder target)
        {
            NameTable names = new NameTable();
            NameTable values = new NameTable();
            TextBuilder item = new TextBuilder();
            TextBuilder separator = new TextBuilder();
            CollectHeaderNames(names);
            SortNames(names);
            for (int i = 0; i < names.Count(); i++) {
                target.Append("\n");
                item.Set(names.Get(i));
                item.ToLower();
                target.Append(item.Text());
                GetHeaderValues(names.Get(i), values);
                separator.Set(":");
                for (int j = 0; j < values.Count(); j++) {
                    item.Set(values.Get(j));
                    TrimLeadingSpaces(item);
                    // CRLF is replaced before lone CR and LF, so each CRLF becomes one space, not
                    // two.
                    ReplaceAll(item, "\r\n", " ");
                    ReplaceAll(item, "\r", " ");
                    ReplaceAll(item, "\n", " ");
                    target.Append(separator.Text());
                    target.Append(item.Text());
                    separator.Set(",");
                }
            }
        }

        /// <summary>
        /// Writes a newline, "/", the account name and the encoded path. Then, for each distinct
        /// query name, sorted and lowercased, it writes "\nname:v1,v2" with the values unescaped.
        /// Example: timeout=30 and comp=list end the string with "\ncomp:list\ntimeout:30".
        /// </summary>
        void AppendCanonicalResource(TextBuilder target)
        {
            int i, j;
            TextBuilder path;
            NameTable names = new NameTable();
            NameTable values = new NameTable();
            TextBuilder separator = new TextBuilder();
            TextBuilder item = new TextBuilder();
            target.Append("\n");
            target.Append("/");
            target.Append(accountName.Text());
            path = new TextBuilder();
            EncodeResourcePath(path);
            target.Append(path.Text());
            CollectQueryNames(names);
            SortNames(names);
            for (i = 0; i < names.Count(); i++) {
                target.Append("\n");
                item.Set(names.Get(i));
                item.ToLower();
                target.Append(item.Text());
                separator.Set(":");
                GetQueryValues(names.Get(i), values);
                for (j = 0; j < values.Count(); j++) {
                    target.Append(separator.Text());
                    item.Set(values.Get(j));
                    target.Append(item.Text());
                    separator.Set(",");
                }
            }
        }

        /// <summary>
        /// Keeps only the first comp value, written as "?comp=value". Every other query parameter
        /// is left out of the signed text.
        /// </summary>
        void AppendLegacyCanonicalResource(TextBuilder target)
        {
            target.Append("\n");
            target.Append("/");
            target.Append(accountName.Text());
            TextBuilder path = new TextBuilder();
            EncodeResourcePath(path);
            target.Append(path.Text());
            NameTable values = new NameTable();
            GetQueryValues("comp", values);
            if (values.Count() > 0) {
                target.Append("?comp=");
                target.Append(values.Get(0));
            }
        }

        /// <summary>
        /// Puts the newline before the value, so the string never ends with a newline and an empty
        /// value still adds its line.
        /// </summary>
        void AppendLine(TextBuilder target, string value)
        {
            target.Append("\n");
            target.Append(value);
        }

        /// <summary>
        /// Scans left to right and copies characters, writing newValue for each non-overlapping
        /// match and skipping past it. For example, "a\r\nb" with "\r\n" replaced by " " becomes "a
        /// b".
        /// </summary>
        void ReplaceAll(TextBuilder text, string oldValue, string newValue)
        {
            TextBuilder result = new TextBuilder();
            TextBuilder pattern = new TextBuilder();
            int i, j;
            pattern.Set(oldValue);
            for (i = 0; i < text.Length(); i++) {
                for (j = 0; j < pattern.Length(); j++) {
                    if (text.CharAt(i + j) != pattern.CharAt(j)) {
                        break;
                    }
                }
                if (j == pattern.Length()) {
                    result.Append(newValue);
                    i += pattern.Length() - 1;
                }
                else {
                    result.Append(text.CharAt(i));
                }
            }
            text.Set(result.Text());
        }

        /// <summary>
        /// Sorts in place by insertion, case-insensitively. A name moves left only past strictly
        /// greater names, so names that differ only in case keep their order.
        /// </summary>
        int SortNames(NameTable names)
        {
            TextBuilder current = new TextBuilder();
            int i, j;
            for (i = 1; i < names.Count(); i++) {
                current.Set(names.Get(i));
                for (j = i - 1; j >= 0 && CompareIgnoreCase(names.Get(j), current.Text()) > 0; j--) {
                    names.Set(j + 1, names.Get(j));
                }
                names.Set(j + 1, current.Text());
            }
            return 0;
        }

        /// <summary>
        /// Removes only leading ' ' characters; tabs and trailing spaces are kept.
        /// </summary>
        int TrimLeadingSpaces(TextBuilder text)
        {
            TextBuilder result = new TextBuilder();
            int i;
            for (i = 0; text.CharAt(i) == ' '; i++) {
            }
            while (i < text.Length()) {
                result.Append(text.CharAt(i));
                i++;
            }
            text.Set(result.Text());
            return 0;
        }

        /// <summary>
        /// Requires an exact, case-insensitive match with the fixed version string. Any other
        /// version, older or newer, counts as not current.
        /// </summary>
        bool IsCurrentVersion()
        {
            return (CompareIgnoreCase("2009-09-19", ApiVersion.Text()) == 0);
        }

        /// <summary>
        /// Used for both the request URL and the canonical resources, so the path in the URL and
        /// the signed path are always encoded the same way.
        /// </summary>
        protected internal int EncodeResourcePath(TextBuilder target)
        {
            return UrlEncode(target, ResourcePath.Text());
        }

        /// <summary>
        /// Percent-encodes value into target using the flag table below, which AppendPercentEncoded
        /// reads. The method always returns 0.
        /// </summary>
        protected internal int UrlEncode(TextBuilder target, string value)
        {
            bool[] unreserved = new bool[] {
                false, false, false, false, false, false, false, true, 
                true, true, false, false, true, true, true, true, 
                true, true, true, true, true, true, true, true, 
                true, true, false, false, false, true, false, false, 
                false, true, true, true, true, true, true, true, 
                true, true, true, true, true, true, true, true, 
                true, true, true, true, true, true, true, true, 
                true, true, true, false, false, false, false, true, 
                false, true, true, true, true, true, true, true, 
                true, true, true, true, true, true, true, true, 
                true, true, true, true, true, true, true, true, 
                true, true, true, false, false, false, true, false
            };
            target.AppendPercentEncoded(value, unreserved);
            return 0;
        }

        /// <summary>
        /// True for 'a' to 'z', '0' to '9' and '-', false for anything else. For example, 'q' and
        /// '7' give true and 'Q' gives false.
        /// </summary>
        protected internal bool IsLowercaseAlphanumericOrDash(char value)
        {
            return !((value < 'a' || value > 'z') && (value < '0' || value > '9')) || (value == '-');
        }

        /// <summary>
        /// Dispatches on the property name. A query returns the current value; otherwise writable
        /// properties take the new value. TransferredData, TransferredHeaders, FullResponse and
        /// LastModified only answer queries. SentHeaders and FullRequest first require
        /// TransferredRequest, and unknown names go to the base class.
        /// </summary>
        protected internal override string GetProperty(ParameterArgs args)
        {
            if (args.IsNamed("TransferredData")) {
                if (args.IsQuery()) {
                    return Base64Helper.GetString(base.GetResponseBody());
                }
                return ConfigurationProvider.EmptyResult;
            }
            if (args.IsNamed("TransferredHeaders")) {
                if (args.IsQuery()) {
                    return base.GetResponseHeaders();
                }
                return ConfigurationProvider.EmptyResult;
            }
            if (args.IsNamed("SentHeaders")) {
                // This throws before IsQuery is checked, so a query also fails while
                // TransferredRequest is off.
                if (IsTransferredRequest() == false) {
                    throw new StorageException(601, "You must set TransferredRequest to On first.");
                }
                if (args.IsQuery()) {
                    return Base64Helper.GetString(sentHeaders);
                }
                return ConfigurationProvider.EmptyResult;
            }
            if (args.IsNamed("FullRequest")) {
                if (IsTransferredRequest() == false) {
                    throw new StorageException(601, "You must set TransferredRequest to On first.");
                }
                if (args.IsQuery()) {
                    return Base64Helper.GetString(sentHeaders) + Base64Helper.GetString(sentBody.Get());
                }
                return ConfigurationProvider.EmptyResult;
            }
            if (args.IsNamed("FullResponse")) {
                if (args.IsQuery()) {
                    // Joins the status line, the headers and the body text with CRLF.
                    return base.GetResponseStatusLine() + "\r\n" + base.GetResponseHeaders() + "\r\n" + Base64Helper.GetString(base.GetResponseBody());
                }
                return ConfigurationProvider.EmptyResult;
            }
            if (args.IsNamed("URL")) {
                if (args.IsQuery()) {
                    return "" + RequestUrl.Text();
                }
                // BuildRequestUrl uses this value in place of the account name and host.
                RequestUrl.Set(args.GetValue());
                return ConfigurationProvider.EmptyResult;
            }
            if (args.IsNamed("DebugTrace")) {
                if (args.IsQuery()) {
                    return DebugTrace ? "True" : "False";
                }
                DebugTrace = args.GetBoolValue();
                return ConfigurationProvider.EmptyResult;
            }
            if (args.IsNamed("ETag")) {
                if (args.IsQuery()) {
                    return ETag.Text();
                }
                ETag.Set(args.GetValue());
                return ConfigurationProvider.EmptyResult;
            }
            if (args.IsNamed("LastModified")) {
                if (args.IsQuery()) {
                    return LastModified.Text();
                }
                return ConfigurationProvider.EmptyResult;
            }
            if (args.IsNamed("AzureTimeout")) {
                if (args.IsQuery()) {
                    return "" + TimeoutSeconds;
                }
                // A value of 0 or less turns off the timeout query parameter.
                TimeoutSeconds = args.GetIntValue();
                return ConfigurationProvider.EmptyResult;
            }
            if (args.IsNamed("DateFormat")) {
                if (args.IsQuery()) {
                    return dateFormat.Text();
                }
                dateFormat.Set(args.GetValue());
                return ConfigurationProvider.EmptyResult;
            }
            return base.GetProperty(args);
        }
    }

    /// <summary>
    /// Holder for one blob's properties, with getters and setters and a Duplicate method that
    /// copies every field.
    /// </summary>
    internal sealed class StorageObjectInfo
    {
        TextBuilder name = new TextBuilder();
        TextBuilder blobEtag = new TextBuilder();
        TextBuilder url = new TextBuilder();
        TextBuilder snapshot = new TextBuilder();
        TextBuilder blobContentType = new TextBuilder();
        TextBuilder contentEncoding = new TextBuilder();
        TextBuilder contentLanguage = new TextBuilder();
        long size = 0;
        TextBuilder cacheControl = new TextBuilder();
        TextBuilder lastModified = new TextBuilder();
        TextBuilder blobType = new TextBuilder();
        TextBuilder leaseStatus = new TextBuilder();
        TextBuilder blobContentMd5 = new TextBuilder();

        public StorageObjectInfo()
        {
        }

        /// <summary>
        /// Sets every field except the content MD5, which Duplicate copies separately.
        /// </summary>
        public StorageObjectInfo(string name, string blobType, string blobEtag, string url, string leaseStatus, string snapshot, long size, string blobContentType, string contentEncoding, string contentLanguage, string cacheControl, string lastModified)
        {
            this.name.Set(name);
            this.blobType.Set(blobType);
            this.blobEtag.Set(blobEtag);
            this.url.Set(url);
            this.leaseStatus.Set(leaseStatus);
            this.snapshot.Set(snapshot);
            this.size = size;
            this.blobContentType.Set(blobContentType);
            this.contentEncoding.Set(contentEncoding);
            this.contentLanguage.Set(contentLanguage);
            this.cacheControl.Set(cacheControl);
            this.lastModified.Set(lastModified);
        }

        public string GetName()
        {
            return name.Text();
        }

        public string GetBlobEtag()
        {
            return blobEtag.Text();
        }

        public string GetUrl()
        {
            return url.Text();
        }

        public string GetSnapshot()
        {
            return snapshot.Text();
        }

        public string GetBlobContentType()
        {
            return blobContentType.Text();
        }

        public string GetContentEncoding()
        {
            return contentEncoding.Text();
        }

        public string GetContentLanguage()
        {
            return contentLanguage.Text();
        }

        public string GetCacheControl()
        {
            return cacheControl.Text();
        }

        public string GetLastModified()
        {
            return lastModified.Text();
        }

        public string GetBlobType()
        {
            return blobType.Text();
        }

        public string GetLeaseStatus()
        {
            return leaseStatus.Text();
        }

        public string GetBlobContentMd5()
        {
            return blobContentMd5.Text();
        }

        public long GetSize()
        {
            return size;
        }

        public void SetName(string value)
        {
            name.Set(value);
        }

        public void SetBlobEtag(string value)
        {
            blobEtag.Set(value);
        }

        public void SetUrl(string value)
        {
            url.Set(value);
        }

        public void SetSnapshot(string value)
        {
            snapshot.Set(value);
        }

        public void SetBlobContentType(string value)
        {
            blobContentType.Set(value);
        }

        public void SetContentEncoding(string value)
        {
            contentEncoding.Set(value);
        }

        public void SetContentLanguage(string value)
        {
            contentLanguage.Set(value);
        }

        public void SetCacheControl(string value)
        {
            cacheControl.Set(value);
        }

        public void SetLastModified(string value)
        {
            lastModified.Set(value);
        }

        public void SetBlobType(string value)
        {
            blobType.Set(value);
        }

        public void SetLeaseStatus(string value)
        {
            leaseStatus.Set(value);
        }

        public void SetBlobContentMd5(string value)
        {
            blobContentMd5.Set(value);
        }

        public void SetSize(long value)
        {
            size = value;
        }

        /// <summary>
        /// Copies through the full constructor, then sets the content MD5 because the constructor
        /// has no parameter for it.
        /// </summary>
        public object Duplicate()
        {
            StorageObjectInfo copy = new StorageObjectInfo(name.Text(), blobType.Text(), blobEtag.Text(), url.Text(), leaseStatus.Text(), snapshot.Text(), size, blobContentType.Text(), contentEncoding.Text(), contentLanguage.Text(), cacheControl.Text(), lastModified.Text());
            copy.blobContentMd5.Set(blobContentMd5.Text());
            return copy;
        }
    }

    /// <summary>
    /// Holds one block's name, integer type and size. The encoded name is derived from the name.
    /// </summary>
    internal sealed class BlockInfo : DescriptiveObjectBase, ICloneable
    {
        TextBuilder name = new TextBuilder();
        int blockType;
        /// <summary>
        /// Scratch buffer that GetEncodedName rebuilds on every call.
        /// </summary>
        TextBuilder encodedName = new TextBuilder();
        int size;

        public BlockInfo()
        {
        }

        public BlockInfo(string name, int blockType, int size)
        {
            this.name.Set(name);
            this.blockType = blockType;
            this.size = size;
        }

        public string GetName()
        {
            return name.Text();
        }

        /// <summary>
        /// Rebuilds the encoded form from the whole name on each call, so it always reflects the
        /// current name.
        /// </summary>
        public string GetEncodedName()
        {
            encodedName.Clear();
            encodedName.AppendBase64(name.Text(), name.Length());
            return encodedName.Text();
        }

        public int GetBlockType()
        {
            return blockType;
        }

        public int GetSize()
        {
            return size;
        }

        public void SetName(string value)
        {
            name.Set(value);
        }

        public void SetBlockType(int value)
        {
            blockType = value;
        }

        public void SetSize(int value)
        {
            size = value;
        }

        /// <summary>
        /// The copy gets the name, type and size. encodedName is rebuilt on demand, so it needs no
        /// copying.
        /// </summary>
        public object Clone()
        {
            return new BlockInfo(GetName(), blockType, size);
        }
    }

    /// <summary>
    /// Holder for a container's ETag, last-modified text, name and URL, copied through the
    /// four-argument constructor.
    /// </summary>
    internal sealed class ContainerInfo : DescriptiveObjectBase, ICloneable
    {
        TextBuilder etag = new TextBuilder();
        TextBuilder lastModified = new TextBuilder();
        TextBuilder containerName = new TextBuilder();
        TextBuilder url = new TextBuilder();

        public ContainerInfo()
        {
        }

        public ContainerInfo(string etag, string lastModified, string containerName, string url)
        {
            this.etag.Set(etag);
            this.lastModified.Set(lastModified);
            this.containerName.Set(containerName);
            this.url.Set(url);
        }

        public string GetEtag()
        {
            return etag.Text();
        }

        public string GetLastModified()
        {
            return lastModified.Text();
        }

        public string GetContainerName()
        {
            return containerName.Text();
        }

        public string GetUrl()
        {
            return url.Text();
        }

        public void SetEtag(string value)
        {
            etag.Set(value);
        }

        public void SetContainerName(string value)
        {
            containerName.Set(value);
        }

        public void SetUrl(string value)
        {
            url.Set(value);
        }

        public void SetLastModified(string value)
        {
            this.lastModified.Set(value);
        }

        public object Clone()
        {
            return new ContainerInfo(GetEtag(), GetLastModified(), GetContainerName(), GetUrl());
        }

    }

    /// <summary>
    /// Holds a table entity's row key, partition key, URL, last-modified text and ETag. Clone
    /// copies all five through the setters.
    /// </summary>
    internal sealed class EntityRecord : ICloneable
    {
        TextBuilder rowKey = new TextBuilder();
        TextBuilder partitionKey = new TextBuilder();
        TextBuilder url = new TextBuilder();
        TextBuilder lastModified = new TextBuilder();
        TextBuilder etag = new TextBuilder();

        public EntityRecord()
        {
        }

        public string GetLastModified()
        {
            return lastModified.Text();
        }

        public string GetUrl()
        {
            return url.Text();
        }

        public string GetPartitionKey()
        {
            return partitionKey.Text();
        }

        public string GetRowKey()
        {
            return rowKey.Text();
        }

        public string GetEtag()
        {
            return etag.Text();
        }

        public void SetLastModified(string value)
        {
            lastModified.Set(value);
        }

        public void SetUrl(string value)
        {
            this.url.Set(value);
        }

        public void SetPartitionKey(string value)
        {
            partitionKey.Set(value);
        }

        public void SetRowKey(string value)
        {
            rowKey.Set(value);
        }

        public void SetEtag(string value)
        {
            etag.Set(value);
        }

        public object Clone()
        {
            EntityRecord copy = new EntityRecord();
            copy.SetRowKey(GetRowKey());
            copy.SetPartitionKey(GetPartitionKey());
            copy.SetUrl(GetUrl());
            copy.SetLastModified(GetLastModified());
            copy.SetEtag(GetEtag());
            return copy;
        }

    }

    /// <summary>
    /// A named property with an integer type code. Its data, given as text or bytes, is kept in one
    /// TextBuilder, and GetData returns it as bytes in both cases.
    /// </summary>
    internal sealed class EntityProperty : DescriptiveObjectBase, ICloneable
    {
        TextBuilder name = new TextBuilder();
        int valueType;
        TextBuilder data = new TextBuilder();

        public EntityProperty()
        {
        }

        /// <summary>
        /// Copies the name, the type code and the data bytes. Clone uses this constructor.
        /// </summary>
        public EntityProperty(EntityProperty other)
        {
            this.name.Set(other.GetName());
            valueType = other.GetValueType();
            this.data.SetBytes(other.GetData());
        }

        public EntityProperty(string name, int valueType, byte[] data)
        {
            this.name.Set(name);
            this.valueType = valueType;
            this.data.SetBytes(data);
        }

        public EntityProperty(string name, int valueType, string data)
        {
            this.name.Set(name);
            this.valueType = valueType;
            this.data.Set(data);
        }

        public string GetName()
        {
            return name.Text();
        }

        public int GetValueType()
        {
            return valueType;
        }

        public byte[] GetData()
        {
            return data.ToBytes();
        }

        public void SetName(string value)
        {
            name.Set(value);
        }

        public void SetValueType(int value)
        {
            valueType = value;
        }

        /// <summary>
        /// Appends to the existing data, unlike SetData and SetDataRange, which replace it.
        /// </summary>
        public void AppendString(string value, int length)
        {
            data.AppendTruncated(value, length);
        }

        public void SetData(byte[] value)
        {
            data.SetBytes(value);
        }

        /// <summary>
        /// Replaces the data with count bytes of buffer starting at offset.
        /// </summary>
        public void SetDataRange(byte[] buffer, int offset, int count)
        {
            data.SetBytes(Base64Helper.SubArray(buffer, offset, count));
        }

        public string GetCharset()
        {
            return null;
        }

        public object Clone()
        {
            return new EntityProperty(this);
        }
    }

    /// <summary>
    /// A key paired with an item list. GetItems returns the list object itself, so callers add to
    /// and remove from it directly.
    /// </summary>
    internal sealed class EntityPropertySet
    {
        ItemList items = new ItemList();
        TextBuilder key = new TextBuilder();

        public EntityPropertySet()
        {
        }

        public string GetKey()
        {
            return key.Text();
        }

        public void SetKey(string value)
        {
            key.Set(value);
        }

        public ItemList GetItems()
        {
            return items;
        }
    }
}
