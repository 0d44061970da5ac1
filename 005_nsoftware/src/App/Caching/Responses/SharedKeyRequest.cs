using System;
using System.Text;
using System.Security.Cryptography;

namespace App.Caching.Responses
{
    internal class SharedKeyRequest : StorageRequestBase
    {
        protected internal int AuthScheme;
        protected internal int TimeoutSeconds;
        bool cancelled;
        bool anonymous;
        protected internal bool DebugTrace;
        NameTable msHeaderNames = new NameTable();
        NameTable msHeaderValues = new NameTable();
        NameTable otherHeaderNames = new NameTable();
        NameTable otherHeaderValues = new NameTable();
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
        TextBuilder dateFormat = new TextBuilder();
        DateTimeFormatter dateFormatter = new DateTimeFormatter();
        protected internal TextBuilder RequestUrl = new TextBuilder();
        protected internal TextBuilder ETag = new TextBuilder();
        protected internal TextBuilder ContentType = new TextBuilder();
        protected internal TextBuilder IfMatch = new TextBuilder();
        protected internal TextBuilder ResourcePath = new TextBuilder();
        protected internal TextBuilder CanonicalResource = new TextBuilder();
        protected internal TextBuilder ApiVersion = new TextBuilder();
        protected internal TextBuilder RawHeaders = new TextBuilder();
        protected internal TextBuilder LastModified = new TextBuilder();
        protected internal TextBuilder StorageHost = new TextBuilder();
        protected internal TextBuilder ValidStatusCodes = new TextBuilder();
        protected internal ItemList MetadataItems = new ItemList();
        ItemList queryParameters = new ItemList();
        OwnerContext ownerContext;

        public SharedKeyRequest(object owner, object context)
            : base(owner, context)
        {
            SetAuthScheme(0);
            dateFormatter.InitializeNames();
            if ((owner is OwnerContext)) {
                ownerContext = (OwnerContext)owner;
            }
            try {
                Reset();
            }
            catch (StorageException) {
            }
        }

        public string GetAccountName()
        {
            return accountName.LT();
        }

        public string GetAccessKey()
        {
            return accessKey.LT();
        }

        public bool IsAnonymous()
        {
            return anonymous;
        }

        public string GetApiVersion()
        {
            return ApiVersion.LT();
        }

        public int GetAuthScheme()
        {
            return AuthScheme;
        }

        public string GetRawHeaders()
        {
            return RawHeaders.LT();
        }

        public int SetAccessKey(string value)
        {
            accessKey.eX(value);
            accessKey.LA();
            return 0;
        }

        public int SetAnonymous(bool value)
        {
            anonymous = value;
            return 0;
        }

        public int SetAccountName(string value)
        {
            accountName.eX(value);
            accountName.LA();
            return 0;
        }

        public int SetApiVersion(string value)
        {
            ApiVersion.eX(value);
            return 0;
        }

        public int SetAuthScheme(int value)
        {
            AuthScheme = value;
            return 0;
        }

        public void SetRawHeaders(string value)
        {
            RawHeaders.eX(value);
        }

        protected internal override void WriteHeaders(HeaderWriter writer)
        {
            int i;
            WriteAuthorizationHeader(writer);
            if (contentEncoding.ew("")==false) {
                writer.K("Content-Encoding: ");
                writer.K(contentEncoding.LT());
                writer.K("\r\n");
            }
            if (contentLanguage.ew("") == false) {
                writer.K("Content-Language: ");
                writer.K(contentLanguage.LT());
                writer.K("\r\n");
            }
            if (contentMd5.ew("") == false) {
                writer.K("Content-MD5: ");
                writer.K(contentMd5.LT());
                writer.K("\r\n");
            }
            if (contentLength.ew("") == false) {
                writer.K("Content-Length: ");
                writer.K(contentLength.LT());
                writer.K("\r\n");
            }
            if (ContentType.ew("") == false) {
                writer.K("Content-Type: ");
                writer.K(ContentType.LT());
                writer.K("\r\n");
            }
            if (date.ew("") == false) {
                writer.K("Date: ");
                writer.K(date.LT());
                writer.K("\r\n");
            }
            if (ifModifiedSince.ew("") == false) {
                writer.K("If-Modified-Since: ");
                writer.K(ifModifiedSince.LT());
                writer.K("\r\n");
            }
            if (IfMatch.ew("") == false) {
                writer.K("If-Match: ");
                writer.K(IfMatch.LT());
                writer.K("\r\n");
            }
            if (ifNoneMatch.ew("") == false) {
                writer.K("If-None-Match: ");
                writer.K(ifNoneMatch.LT());
                writer.K("\r\n");
            }
            if (ifUnmodifiedSince.ew("") == false) {
                writer.K("If-Unmodified-Since: ");
                writer.K(ifUnmodifiedSince.LT());
                writer.K("\r\n");
            }
            if (range.ew("") == false) {
                writer.K("Range: ");
                writer.K(range.LT());
                writer.K("\r\n");
            }
            for (i = 0; i < otherHeaderNames.LT(); i++) {
                writer.K(otherHeaderNames.eR(i));
                writer.K(": ");
                writer.K(otherHeaderValues.eR(i));
                writer.K("\r\n");
            }
            for (i = 0; i < msHeaderNames.LT(); i++) {
                writer.K(msHeaderNames.eR(i));
                writer.K(": ");
                writer.K(msHeaderValues.eR(i));
                writer.K("\r\n");
            }
        }

        void WriteAuthorizationHeader(HeaderWriter writer)
        {
            TextBuilder stringToSign = new TextBuilder();
            TextBuilder signature = new TextBuilder();
            if (GetAuthScheme() == 0) BuildCanonicalString(stringToSign); else BuildCanonicalStringLite(stringToSign);
            ComputeSignature(stringToSign, signature);
            writer.K("Authorization: SharedKey ");
            writer.K(GetAccountName());
            writer.K(":");
            writer.K(signature.LT());
            writer.K("\r\n");
        }

        protected internal void BuildCanonicalString(TextBuilder target)
        {
            if (IsCurrentVersion()) {
                BuildFullCanonicalString(target);
            }
            else {
                BuildLegacyCanonicalString(target);
            }
        }

        protected internal void BuildCanonicalStringLite(TextBuilder target)
        {
            if (IsCurrentVersion()) {
                BuildLiteCanonicalString(target);
            }
            else {
                BuildDateOnlyCanonicalString(target);
            }
        }

        protected internal int BuildResourcePath(TextBuilder uri)
        {
            int i;
            int j;
            uri.LI();
            if (this.RequestUrl.Lc() > 0) {
                if (uri.eG("/")) {
                    uri.B(0, uri.Lc() - 1);
                }
                uri.eR(this.RequestUrl.LT());
            }
            else {
                if (anonymous) {
                    uri.eR("");
                }
                else {
                    uri.eR("");
                }
                uri.eR(GetAccountName());
                uri.eR(".");
                uri.eR(this.StorageHost.LT());
            }
            TextBuilder path = new TextBuilder();
            EncodeResourcePath(path);
            uri.eR(path.LT());
            TextBuilder separator = new TextBuilder();
            separator.eX("?");
            NameTable names = new NameTable();
            NameTable values = new NameTable();
            CollectQueryNames(names);
            for (i = 0; i < names.LT(); i++) {
                String name = names.eR(i);
                TextBuilder joined = new TextBuilder();
                TextBuilder delimiter = new TextBuilder();
                GetQueryValues(name, values);
                for (j = 0; j < values.LT(); j++) {
                    joined.eR(delimiter.LT());
                    joined.eT(values.eR(j));
                    delimiter.eX("%2c");
                }
                uri.eR(separator.LT());
                uri.eT(name);
                uri.eR("=");
                uri.eR(joined.LT());
                separator.eX("&");
            }
            return 0;
        }

        protected internal int SetRfc1123Date(TextBuilder target)
        {
            target.LI();
            TextBuilder result = target;
            DateTime now = DateTime.Now;
            now = now.ToUniversalTime();
            return result.eX(now.ToString("R"));
        }

        protected internal void SetIsoTimestamp(TextBuilder target)
        {
            DateTime now = DateTime.UtcNow;
            target.eX(now.ToString("yyyy-MM-ddTHH:mm:ss.fffffZ"));
        }

        protected internal void SetTimestampWithOffset(TextBuilder target, long seconds)
        {
            DateTime now = DateTime.UtcNow;
            now = now.AddSeconds(seconds);
            target.eX(now.ToString("yyyy-MM-ddTHH:mm:ssZ"));
        }

        public override void Reset()
        {
            DebugTrace = false;
            anonymous = false;
            TimeoutSeconds = 0;
            queryParameters.Clear();
            MetadataItems.Clear();
            accountName.eX("");
            ResourcePath.eX("");
            RequestUrl.eX("");
            accessKey.eX("");
            ETag.eX("");
            RawHeaders.eX("");
            LastModified.eX("");
            ResetState();
            base.Reset();
        }

        protected internal void AddMetadataHeaders()
        {
            for (int i = 0; i < MetadataItems.N(); i++) {
                KeyValueItem item = (KeyValueItem)MetadataItems.H(i);
                TextBuilder name = new TextBuilder();
                name.eX(item.GetName());
                if (name.eN("x-ms-meta-") == false) {
                    name.eX("x-ms-meta-");
                    name.eR(item.GetName());
                }
                SetHeader(name.LT(), item.GetValue());
            }
        }

        public override void Cancel()
        {
            cancelled = true;
            base.Cancel();
        }

        protected internal virtual void ResetState()
        {
            CanonicalResource.LI();
            msHeaderNames.Lf();
            msHeaderValues.Lf();
            otherHeaderNames.Lf();
            otherHeaderValues.Lf();
            contentEncoding.LI();
            contentLanguage.LI();
            contentLength.LI();
            contentMd5.LI();
            ContentType.LI();
            date.LI();
            ifModifiedSince.LI();
            IfMatch.LI();
            ifNoneMatch.LI();
            ifUnmodifiedSince.LI();
            range.LI();
            ApiVersion.eX("2009-09-19");
            cancelled = false;
            queryParameters.Clear();
            base.Xy("");
            ApplyRawHeaders();
        }

        protected internal int ComputeSignature(TextBuilder stringToSign, TextBuilder signature)
        {
            int result = 0;
            if (DebugTrace) {
                TextBuilder message = new TextBuilder();
                message.eX("Data to sign: ");
                message.eR(stringToSign.LT());
                w("", -1, message.LT());
            }
            byte[] data = stringToSign.Lf();
            byte[] key = Base64Helper.H(GetAccessKey());
            try {
                KeyedHashAlgorithm hmac = CryptoFactory.j("hmacsha256");
                hmac.Key = key;
                signature.es(Base64Helper.T(hmac.ComputeHash(data)));
            }
            catch (Exception) {
            }
            return result;
        }

        protected internal int AddQueryParameter(string name, string value)
        {
            if (((ConfigurationProvider)this).eO(name) == 0) {
                return 0;
            }
            int result = 0;
            if (((ConfigurationProvider)this).eO(value) > 0) {
                HttpHeader parameter = new HttpHeader();
                parameter.SetName(name);
                parameter.SetValue(value);
                queryParameters.Add(parameter);
            }
            return result;
        }

        protected internal void SetHeader(string name, string value)
        {
            TextBuilder headerName = new TextBuilder();
            headerName.eX(name);
            if (M(name, "Content-Encoding") == 0) {
                contentEncoding.eX(value);
            }
            else {
                if (M(name, "Content-Language") == 0) {
                    contentLanguage.eX(value);
                }
                else {
                    if (M(name, "Content-Length") == 0) {
                        contentLength.eX(value);
                    }
                    else {
                        if (M(name, "Content-MD5") == 0) {
                            contentMd5.eX(value);
                        }
                        else {
                            if (M(name, "Content-Type") == 0) {
                                ContentType.eX(value);
                            }
                            else {
                                if (M(name, "Date") == 0) {
                                    date.eX(value);
                                }
                                else {
                                    if (M(name, "If-Modified-Since") == 0) {
                                        ifModifiedSince.eX(value);
                                    }
                                    else {
                                        if (M(name, "If-Match") == 0) {
                                            IfMatch.eX(value);
                                        }
                                        else {
                                            if (M(name, "If-None-Match") == 0) {
                                                ifNoneMatch.eX(value);
                                            }
                                            else {
                                                if (M(name, "If-Unmodified-Since") == 0) {
                                                    ifUnmodifiedSince.eX(value);
                                                }
                                                else {
                                                    if (M(name, "Range") == 0) {
                                                        range.eX(value);
                                                    }
                                                    else {
                                                        if (headerName.eN("")) {
                                                            msHeaderNames.ey(name);
                                                            msHeaderValues.ey(value);
                                                        }
                                                        else {
                                                            otherHeaderNames.ey(name);
                                                            otherHeaderValues.ey(value);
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

        protected internal void SetDateHeader()
        {
            TextBuilder now = new TextBuilder();
            SetRfc1123Date(now);
            SetHeader("x-ms-date", now.LT());
        }

        protected internal void SetVersionHeader()
        {
            TextBuilder version;
            DateTime requested, current;
            if (IsCurrentVersion() == false) {
                return;
            }
            version = new TextBuilder();
            if (ApiVersion.Lc() == 0) {
                ApiVersion.eX("2009-09-19");
            }
            version.eX(ApiVersion.LT());
            current = new DateTime(2009, 9, 19);
            try {
                requested = DateTime.Parse(ApiVersion.LT());
                if (requested.CompareTo(current) >= 0) {
                    version.eX("2009-09-19");
                }
                else {
                    version.eX(ApiVersion.LT());
                }
            }
            catch (Exception) {
                version.eX("2009-09-19");
            }
            SetHeader("x-ms-version", version.LT());
        }

        protected internal void SetDataServiceHeaders()
        {
            SetHeader("DataServiceVersion", "1.0;NetFx");
            SetHeader("MaxDataServiceVersion", "1.0;NetFx");
        }

        protected internal void ParseErrorResponse(TextBuilder error)
        {
            TextBuilder response = new TextBuilder();
            TextBuilder message = new TextBuilder();
            response.es(base.XL());
            if (response.Lc() != 0) {
                try {
                    HttpRequest reader = new HttpRequest(null, this);
                    reader.eK(true);
                    reader.eG(response.LT());
                    reader.eT("/Error/Code");
                    message.eX(reader.eB());
                    message.eD(':');
                    reader.eT("/Error/Message");
                    message.eR(reader.eB());
                }
                catch (Exception) {
                }
            }
        }

        protected internal string GetHeaderName(int index)
        {
            NameValuePair header = (NameValuePair)base.XR().H(index);
            return header.GetValue();
        }

        protected internal string GetHeaderValue(int index)
        {
            NameValuePair header = (NameValuePair)base.XR().H(index);
            return header.GetName();
        }

        protected internal int GetResultCount()
        {
            return base.XR().N();
        }

        protected internal virtual int ValidateResponseStatus()
        {
            int result = 0;
            if (cancelled) {
                throw new StorageException(301, "Interrupted.");
            }
            string statusCode = "";
            try {
                StringSplitter splitter = new StringSplitter();
                splitter.U(base.ef(), " ");
                splitter.LA();
                statusCode = splitter.LA();
            }
            catch (Exception) {
            }
            if (ValidStatusCodes.eU(statusCode) < 0) {
                TextBuilder message = new TextBuilder();
                message.eX("The operation failed with error code[");
                message.eR(statusCode);
                message.eR("].");
                throw new StorageException(601, message.LT());
            }
            return result;
        }

        protected internal int ValidateCredentials()
        {
            int result = 0;
            if (accountName.Lc() == 0) {
                throw new StorageException(601, "The account you provided is invalid.");
            }
            if (accessKey.Lc() == 0) {
                throw new StorageException(601, "The AccessKey you provided is invalid.");
            }
            return result;
        }

        protected internal int AddTimeoutQuery()
        {
            if (TimeoutSeconds > 0) {
                TextBuilder timeout = new TextBuilder();
                timeout.ee(TimeoutSeconds);
                AddQueryParameter("timeout", timeout.LT());
            }
            return 0;
        }

        protected internal int BuildUri(TextBuilder target, string value)
        {
            return BuildUriWithOptions(target, value, true);
        }

        protected internal int BuildUriWithOptions(TextBuilder target, string value, bool option)
        {
            target.LI();
            dateFormatter.Parse(value, option);
            dateFormatter.FormatPattern(target, dateFormat.LT());
            return 0;
        }

        public override void ConfigureRequest(string value)
        {
            eA(value);
            eI(1);
        }

        public void AddMetadata(string name, string value)
        {
            KeyValueItem item = new KeyValueItem();
            item.SetName(name);
            item.SetValue(value);
            MetadataItems.Add(item);
        }

        int ApplyRawHeaders()
        {
            int result = 0;
            if (RawHeaders.Lc() == 0) {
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
            lines.U(GetRawHeaders(), "\r\n");
            lines.eR(true);
            while (lines.Lc()) {
                line.eX(lines.Lf());
                colon = line.eB(':');
                if (colon == -1) {
                    values.eL(" ");
                    values.eL(line.LT());
                }
                else {
                    names.U(line.LT(), colon);
                    line.eH(colon + 1);
                    line.LA();
                    values.ey(line.LT());
                }
            }
            for (int i = 0; i < names.LT(); i++) {
                SetHeader(names.eR(i), values.eR(i));
            }
            return result;
        }

        int CollectHeaderNames(NameTable names)
        {
            int i;
            names.Lf();
            for (i = 0; i < msHeaderNames.LT(); i++) {
                if (names.ee(msHeaderNames.eR(i)) < 0) {
                    names.ey(msHeaderNames.eR(i));
                }
            }
            return 0;
        }

        int CollectQueryNames(NameTable names)
        {
            names.Lf();
            for (int i = 0; i < queryParameters.N(); i++) {
                HttpHeader parameter = (HttpHeader)queryParameters.H(i);
                if (names.ee(parameter.GetName()) < 0) {
                    names.ey(parameter.GetName());
                }
            }
            return 0;
        }

        int GetHeaderValues(string name, NameTable values)
        {
            int i;
            int result = 0;
            values.Lf();
            for (i = 0; i < msHeaderNames.LT(); i++) {
                if (M(name, msHeaderNames.eR(i)) == 0) {
                    values.ey(msHeaderValues.eR(i));
                }
            }
            return result;
        }

        int GetQueryValues(string name, NameTable values)
        {
            int result = 0;
            values.Lf();
            for (int i = 0; i < queryParameters.N(); i++) {
                HttpHeader parameter = (HttpHeader)queryParameters.H(i);
                if (M(name, parameter.GetName()) == 0) {
                    values.ey(parameter.GetValue());
                }
            }
            return result;
        }

        void BuildFullCanonicalString(TextBuilder target)
        {
            target.eR(base.Xy());
            AppendLine(target, contentEncoding.LT());
            AppendLine(target, contentLanguage.LT());
            AppendLine(target, contentLength.LT());
            AppendLine(target, contentMd5.LT());
            AppendLine(target, ContentType.LT());
            AppendLine(target, date.LT());
            AppendLine(target, ifModifiedSince.LT());
            AppendLine(target, IfMatch.LT());
            AppendLine(target, ifNoneMatch.LT());
            AppendLine(target, ifUnmodifiedSince.LT());
            AppendLine(target, range.LT());
            AppendCanonicalHeaders(target);
            AppendCanonicalResource(target);
        }

        void BuildLegacyCanonicalString(TextBuilder target)
        {
            target.eR(base.Xy());
            AppendLine(target, contentMd5.LT());
            AppendLine(target, ContentType.LT());
            AppendLine(target, date.LT());
            AppendCanonicalHeaders(target);
            AppendLegacyCanonicalResource(target);
        }

        void BuildLiteCanonicalString(TextBuilder target)
        {
            target.eR(base.Xy());
            AppendLine(target, contentMd5.LT());
            AppendLine(target, ContentType.LT());
            NameTable dates = new NameTable();
            GetHeaderValues("x-ms-date", dates);
            AppendLine(target, dates.eR(0));
            AppendLegacyCanonicalResource(target);
        }

        void BuildDateOnlyCanonicalString(TextBuilder target)
        {
            NameTable dates = new NameTable();
            GetHeaderValues("x-ms-date", dates);
            target.eR(dates.eR(0));
            AppendLegacyCanonicalResource(target);
        }

        void AppendCanonicalHeaders(TextBuilder target)
        {
            NameTable names = new NameTable();
            NameTable values = new NameTable();
            TextBuilder item = new TextBuilder();
            TextBuilder separator = new TextBuilder();
            CollectHeaderNames(names);
            SortNames(names);
            for (int i = 0; i < names.LT(); i++) {
                target.eR("\n");
                item.eX(names.eR(i));
                item.eR();
                target.eR(item.LT());
                GetHeaderValues(names.eR(i), values);
                separator.eX(":");
                for (int j = 0; j < values.LT(); j++) {
                    item.eX(values.eR(j));
                    TrimLeadingSpaces(item);
                    ReplaceAll(item, "\r\n", " ");
                    ReplaceAll(item, "\r", " ");
                    ReplaceAll(item, "\n", " ");
                    target.eR(separator.LT());
                    target.eR(item.LT());
                    separator.eX(",");
                }
            }
        }

        void AppendCanonicalResource(TextBuilder target)
        {
            int i, j;
            TextBuilder path;
            NameTable names = new NameTable();
            NameTable values = new NameTable();
            TextBuilder separator = new TextBuilder();
            TextBuilder item = new TextBuilder();
            target.eR("\n");
            target.eR("/");
            target.eR(accountName.LT());
            path = new TextBuilder();
            EncodeResourcePath(path);
            target.eR(path.LT());
            CollectQueryNames(names);
            SortNames(names);
            for (i = 0; i < names.LT(); i++) {
                target.eR("\n");
                item.eX(names.eR(i));
                item.eR();
                target.eR(item.LT());
                separator.eX(":");
                GetQueryValues(names.eR(i), values);
                for (j = 0; j < values.LT(); j++) {
                    target.eR(separator.LT());
                    item.eX(values.eR(j));
                    target.eR(item.LT());
                    separator.eX(",");
                }
            }
        }

        void AppendLegacyCanonicalResource(TextBuilder target)
        {
            target.eR("\n");
            target.eR("/");
            target.eR(accountName.LT());
            TextBuilder path = new TextBuilder();
            EncodeResourcePath(path);
            target.eR(path.LT());
            NameTable values = new NameTable();
            GetQueryValues("comp", values);
            if (values.LT() > 0) {
                target.eR("?comp=");
                target.eR(values.eR(0));
            }
        }

        void AppendLine(TextBuilder target, string value)
        {
            target.eR("\n");
            target.eR(value);
        }

        void ReplaceAll(TextBuilder text, string oldValue, string newValue)
        {
            TextBuilder result = new TextBuilder();
            TextBuilder pattern = new TextBuilder();
            int i, j;
            pattern.eX(oldValue);
            for (i = 0; i < text.Lc(); i++) {
                for (j = 0; j < pattern.Lc(); j++) {
                    if (text.eq(i + j) != pattern.eq(j)) {
                        break;
                    }
                }
                if (j == pattern.Lc()) {
                    result.eR(newValue);
                    i += pattern.Lc() - 1;
                }
                else {
                    result.eD(text.eq(i));
                }
            }
            text.eX(result.LT());
        }

        int SortNames(NameTable names)
        {
            TextBuilder current = new TextBuilder();
            int i, j;
            for (i = 1; i < names.LT(); i++) {
                current.eX(names.eR(i));
                for (j = i - 1; j >= 0 && M(names.eR(j), current.LT()) > 0; j--) {
                    names.B(j + 1, names.eR(j));
                }
                names.B(j + 1, current.LT());
            }
            return 0;
        }

        int TrimLeadingSpaces(TextBuilder text)
        {
            TextBuilder result = new TextBuilder();
            int i;
            for (i = 0; text.eq(i) == ' '; i++) {
            }
            while (i < text.Lc()) {
                result.eD(text.eq(i));
                i++;
            }
            text.eX(result.LT());
            return 0;
        }

        bool IsCurrentVersion()
        {
            return (M("2009-09-19", ApiVersion.LT()) == 0);
        }

        protected internal int EncodeResourcePath(TextBuilder target)
        {
            return UrlEncode(target, ResourcePath.LT());
        }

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
            target.P(value, unreserved);
            return 0;
        }

        protected internal bool IsUnreservedChar(char value)
        {
            return !((value < 'a' || value > 'z') && (value < '0' || value > '9')) || (value == '-');
        }

        protected internal override string GetProperty(ParameterArgs args)
        {
            if (args.K("TransferredData")) {
                if (args.G()) {
                    return Base64Helper.ys(base.XL());
                }
                return ConfigurationProvider.kj;
            }
            if (args.K("TransferredHeaders")) {
                if (args.G()) {
                    return base.Xe();
                }
                return ConfigurationProvider.kj;
            }
            if (args.K("SentHeaders")) {
                if (eG() == false) {
                    throw new StorageException(601, "You must set TransferredRequest to On first.");
                }
                if (args.G()) {
                    return Base64Helper.ys(zc);
                }
                return ConfigurationProvider.kj;
            }
            if (args.K("FullRequest")) {
                if (eG() == false) {
                    throw new StorageException(601, "You must set TransferredRequest to On first.");
                }
                if (args.G()) {
                    return Base64Helper.ys(zc) + Base64Helper.ys(zd.G());
                }
                return ConfigurationProvider.kj;
            }
            if (args.K("FullResponse")) {
                if (args.G()) {
                    return base.ef() + "\r\n" + base.Xe() + "\r\n" + Base64Helper.ys(base.XL());
                }
                return ConfigurationProvider.kj;
            }
            if (args.K("URL")) {
                if (args.G()) {
                    return "" + RequestUrl.LT();
                }
                RequestUrl.eX(args.B());
                return ConfigurationProvider.kj;
            }
            if (args.K("DebugTrace")) {
                if (args.G()) {
                    return DebugTrace ? "True" : "False";
                }
                DebugTrace = args.K();
                return ConfigurationProvider.kj;
            }
            if (args.K("ETag")) {
                if (args.G()) {
                    return ETag.LT();
                }
                ETag.eX(args.B());
                return ConfigurationProvider.kj;
            }
            if (args.K("LastModified")) {
                if (args.G()) {
                    return LastModified.LT();
                }
                return ConfigurationProvider.kj;
            }
            if (args.K("AzureTimeout")) {
                if (args.G()) {
                    return "" + TimeoutSeconds;
                }
                TimeoutSeconds = args.M();
                return ConfigurationProvider.kj;
            }
            if (args.K("DateFormat")) {
                if (args.G()) {
                    return dateFormat.LT();
                }
                dateFormat.eX(args.B());
                return ConfigurationProvider.kj;
            }
            return base.GetProperty(args);
        }
    }

    internal sealed class StorageObjectInfo
    {
        TextBuilder name = new TextBuilder();
        TextBuilder location = new TextBuilder();
        TextBuilder owner = new TextBuilder();
        TextBuilder modified = new TextBuilder();
        TextBuilder etag = new TextBuilder();
        TextBuilder contentMd5 = new TextBuilder();
        TextBuilder contentType = new TextBuilder();
        long size = 0;
        TextBuilder language = new TextBuilder();
        TextBuilder note = new TextBuilder();
        TextBuilder category = new TextBuilder();
        TextBuilder created = new TextBuilder();
        TextBuilder tag = new TextBuilder();

        public StorageObjectInfo()
        {
        }

        public StorageObjectInfo(string name, string category, string location, string owner, string created, string modified, long size, string etag, string contentMd5, string contentType, string language, string note)
        {
            this.name.eX(name);
            this.category.eX(category);
            this.location.eX(location);
            this.owner.eX(owner);
            this.created.eX(created);
            this.modified.eX(modified);
            this.size = size;
            this.etag.eX(etag);
            this.contentMd5.eX(contentMd5);
            this.contentType.eX(contentType);
            this.language.eX(language);
            this.note.eX(note);
        }

        public string GetName()
        {
            return name.LT();
        }

        public string GetLocation()
        {
            return location.LT();
        }

        public string GetOwner()
        {
            return owner.LT();
        }

        public string GetModified()
        {
            return modified.LT();
        }

        public string GetEtag()
        {
            return etag.LT();
        }

        public string GetContentMd5()
        {
            return contentMd5.LT();
        }

        public string GetContentType()
        {
            return contentType.LT();
        }

        public string GetLanguage()
        {
            return language.LT();
        }

        public string GetNote()
        {
            return note.LT();
        }

        public string GetCategory()
        {
            return category.LT();
        }

        public string GetCreated()
        {
            return created.LT();
        }

        public string GetTag()
        {
            return tag.LT();
        }

        public long GetSize()
        {
            return size;
        }

        public void SetName(string value)
        {
            name.eX(value);
        }

        public void SetLocation(string value)
        {
            location.eX(value);
        }

        public void SetOwner(string value)
        {
            owner.eX(value);
        }

        public void SetModified(string value)
        {
            modified.eX(value);
        }

        public void SetEtag(string value)
        {
            etag.eX(value);
        }

        public void SetContentMd5(string value)
        {
            contentMd5.eX(value);
        }

        public void SetContentType(string value)
        {
            contentType.eX(value);
        }

        public void SetLanguage(string value)
        {
            language.eX(value);
        }

        public void SetNote(string value)
        {
            note.eX(value);
        }

        public void SetCategory(string value)
        {
            category.eX(value);
        }

        public void SetCreated(string value)
        {
            created.eX(value);
        }

        public void SetTag(string value)
        {
            tag.eX(value);
        }

        public void SetSize(long value)
        {
            size = value;
        }

        public object Duplicate()
        {
            return MemberwiseClone();
        }
    }

    internal sealed class NamedRange : CertificateBase, ICloneable
    {
        TextBuilder name = new TextBuilder();
        int start;
        TextBuilder encodedName = new TextBuilder();
        int end;

        public NamedRange()
        {
        }

        public NamedRange(string name, int start, int end)
        {
            this.name.eX(name);
            this.start = start;
            this.end = end;
        }

        public string GetName()
        {
            return name.LT();
        }

        public string GetEncodedName()
        {
            encodedName.LI();
            encodedName.M(name.LT(), name.Lc());
            return encodedName.LT();
        }

        public int GetStart()
        {
            return start;
        }

        public int GetEnd()
        {
            return end;
        }

        public void SetName(string value)
        {
            name.eX(value);
        }

        public void SetStart(int value)
        {
            start = value;
        }

        public void SetEnd(int value)
        {
            end = value;
        }

        public object Clone()
        {
            return MemberwiseClone();
        }
    }

    internal sealed class PropertyEntry : CertificateBase, ICloneable
    {
        TextBuilder name = new TextBuilder();
        TextBuilder value = new TextBuilder();
        TextBuilder kind = new TextBuilder();
        TextBuilder scope = new TextBuilder();

        public PropertyEntry()
        {
        }

        public PropertyEntry(string name, string value, string kind, string scope)
        {
            this.name.eX(name);
            this.value.eX(value);
            this.kind.eX(kind);
            this.scope.eX(scope);
        }

        public string GetName()
        {
            return name.LT();
        }

        public string GetValue()
        {
            return value.LT();
        }

        public string GetKind()
        {
            return kind.LT();
        }

        public string GetScope()
        {
            return scope.LT();
        }

        public void SetName(string value)
        {
            name.eX(value);
        }

        public void SetKind(string value)
        {
            kind.eX(value);
        }

        public void SetScope(string value)
        {
            scope.eX(value);
        }

        public void SetValue(string value)
        {
            this.value.eX(value);
        }

        public object Clone()
        {
            return MemberwiseClone();
        }

    }

    internal sealed class AccessRecord : ICloneable
    {
        TextBuilder scope = new TextBuilder();
        TextBuilder kind = new TextBuilder();
        TextBuilder value = new TextBuilder();
        TextBuilder name = new TextBuilder();
        TextBuilder extra = new TextBuilder();

        public AccessRecord()
        {
        }

        public string GetName()
        {
            return name.LT();
        }

        public string GetValue()
        {
            return value.LT();
        }

        public string GetKind()
        {
            return kind.LT();
        }

        public string GetScope()
        {
            return scope.LT();
        }

        public string GetExtra()
        {
            return extra.LT();
        }

        public void SetName(string value)
        {
            name.eX(value);
        }

        public void SetValue(string value)
        {
            this.value.eX(value);
        }

        public void SetKind(string value)
        {
            kind.eX(value);
        }

        public void SetScope(string value)
        {
            scope.eX(value);
        }

        public void SetExtra(string value)
        {
            extra.eX(value);
        }

        public object Clone()
        {
            return MemberwiseClone();
        }

    }

    internal sealed class BinaryProperty : CertificateBase, ICloneable
    {
        TextBuilder name = new TextBuilder();
        int revision;
        TextBuilder data = new TextBuilder();

        public BinaryProperty()
        {
        }

        public BinaryProperty(BinaryProperty other)
        {
            this.name.eX(other.GetName());
            revision = other.GetRevision();
            this.data.es(other.GetData());
        }

        public BinaryProperty(string name, int revision, byte[] data)
        {
            this.name.eX(name);
            this.revision = revision;
            this.data.es(data);
        }

        public BinaryProperty(string name, int revision, string data)
        {
            this.name.eX(name);
            this.revision = revision;
            this.data.eX(data);
        }

        public string GetName()
        {
            return name.LT();
        }

        public int GetRevision()
        {
            return revision;
        }

        public byte[] GetData()
        {
            return data.Lf();
        }

        public void SetName(string value)
        {
            name.eX(value);
        }

        public void SetRevision(int value)
        {
            revision = value;
        }

        public void AppendString(string value, int length)
        {
            data.U(value, length);
        }

        public void SetData(byte[] value)
        {
            data.es(value);
        }

        public void AppendBytes(byte[] buffer, int offset, int count)
        {
            data.es(Base64Helper.y(buffer, offset, count));
        }

        public string GetLabel()
        {
            return null;
        }

        public object Clone()
        {
            return MemberwiseClone();
        }
    }

    internal sealed class ItemContainer
    {
        ItemList items = new ItemList();
        TextBuilder name = new TextBuilder();

        public ItemContainer()
        {
        }

        public string GetName()
        {
            return name.LT();
        }

        public void SetName(string value)
        {
            name.eX(value);
        }

        public ItemList GetItems()
        {
            return items;
        }
    }
}
