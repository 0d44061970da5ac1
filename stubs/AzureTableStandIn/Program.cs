// AzureTableStandIn: a small working stand-in for the Azure Table service endpoint, in the AtomPub
// format of API version 2009-09-19 that the 005 Table component speaks (Azurite answers that format
// with 415). It keeps tables and entities in memory, checks Shared Key signatures of the emulator's
// development account (devstoreaccount1), and serves only the requests the component sends:
// GET/POST /Tables, DELETE /Tables('t'), POST /t, GET /t() and /t(PartitionKey='p',RowKey='r'),
// PUT/MERGE/DELETE /t(PartitionKey='p',RowKey='r'). Any other path is answered 404.
// It also takes Blob requests on 127.0.0.1:10043 and Queue requests on 127.0.0.1:10044: it checks their Shared Key
// signature by the same rule, answers 403 to a wrong one, and hands each checked request on to azurite
// (10000, 10001) signed again by azurite's rule with the same key, returning azurite's answer unchanged. Where azurite
// reads by a later API version, a copy source goes on as its URL at azurite (azurite's 202 for the copy answered 201,
// the 2009-09-19 answer to a finished copy) and a lease acquire without duration with x-ms-lease-duration 60.
// Usage: mono AzureTableStandIn.exe http://127.0.0.1:10042/
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.IO;
using System.Linq;
using System.Net;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml;

namespace AzureTableStandIn
{
    /// <summary>
    /// Serves Azure Table requests from memory and relays checked Blob and Queue requests, one
    /// request at a time on the listener loop in Main. Handle reads the body, checks the Shared Key
    /// signature, forwards the request by its local port, and otherwise routes the path by regular
    /// expressions to the static tables map. In that map, entities are keyed by partition key, a
    /// newline and row key. Answers are Atom XML built by string concatenation and written by Send,
    /// which closes each response. Nothing is kept once the process ends, unlike the real service,
    /// which stores tables durably.
    /// </summary>
    class Entity
    {
        public string PartitionKey, RowKey;
        public DateTime Timestamp;
        public List<string[]> Properties = new List<string[]>(); // name, type, value
        public string ETag { get { return "W/\"datetime'" + Uri.EscapeDataString(Timestamp.ToString("o")) + "'\""; } }
    }

    static class Program
    {
        const string Account = "devstoreaccount1";
        const string Key = "Eby8vdM02xNOcqFlqUwJPLlmEtlCDXJ1OUzFT50uSRZ6IFsuFq2UVErCz4I6tq/K1SZFPTOtr/KBHBeksoGMGw==";
        const string AtomNs = "http://www.w3.org/2005/Atom";
        const string DataNs = "http://schemas.microsoft.com/ado/2007/08/dataservices";
        const string MetaNs = "http://schemas.microsoft.com/ado/2007/08/dataservices/metadata";
        static readonly Dictionary<string, Dictionary<string, Entity>> tables = new Dictionary<string, Dictionary<string, Entity>>(StringComparer.OrdinalIgnoreCase);
        static string baseUrl;
        // Checked port -> azurite's service name and port.
        static readonly Dictionary<int, string[]> forwards = new Dictionary<int, string[]> { { 10043, new[] { "blob", "10000" } }, { 10044, new[] { "queue", "10001" } } };

        static void Main(string[] args)
        {
            baseUrl = args.Length > 0 ? args[0] : "http://127.0.0.1:10042/";
            HttpListener listener = new HttpListener();
            listener.Prefixes.Add(baseUrl);
            foreach (int port in forwards.Keys) listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
            listener.Start();
            Console.WriteLine("Table stand-in listening on " + baseUrl);
            while (true) {
                HttpListenerContext context = listener.GetContext();
                try { Handle(context); }
                catch (Exception e) { Reply(context, 500, "InternalError", e.Message); }
            }
        }

        static void Handle(HttpListenerContext context)
        {
            HttpListenerRequest request = context.Request;
            string path = Uri.UnescapeDataString(request.Url.AbsolutePath);
            if (path.StartsWith("/" + Account + "/")) path = path.Substring(Account.Length + 1);
            byte[] body;
            using (MemoryStream memory = new MemoryStream()) { request.InputStream.CopyTo(memory); body = memory.ToArray(); }
            if (!Authorized(request, request.Url.AbsolutePath)) { Reply(context, 403, "AuthenticationFailed", "Server failed to authenticate the request."); return; }
            string[] target;
            if (forwards.TryGetValue(request.LocalEndPoint.Port, out target)) { Forward(context, target[0], int.Parse(target[1]), body); return; }

            string method = request.HttpMethod.ToUpperInvariant();
            Match m;
            if (path == "/Tables" || path == "/Tables()") {
                // Lists every table in one feed. The real service pages this list and honours
                // $filter and $top, which are ignored here.
                if (method == "GET") { Feed(context, "Tables", tables.Keys.Select(TableEntry)); return; }
                if (method == "POST") {
                    string name = Properties(body).Where(p => p[0] == "TableName").Select(p => p[2]).FirstOrDefault() ?? "";
                    if (tables.ContainsKey(name)) { Reply(context, 409, "TableAlreadyExists", "The table specified already exists."); return; }
                    // Any name is accepted here, including an empty one when TableName is absent.
                    // The real service refuses names that are not 3 to 63 letters and digits
                    // starting with a letter.
                    tables[name] = new Dictionary<string, Entity>();
                    Send(context, 201, Document(TableEntry(name)));
                    return;
                }
            }
            else if ((m = Regex.Match(path, @"^/Tables\('([^']*)'\)$")).Success && method == "DELETE") {
                if (!tables.Remove(m.Groups[1].Value)) { Reply(context, 404, "ResourceNotFound", "The specified resource does not exist."); return; }
                Send(context, 204, null);
                return;
            }
            else if ((m = Regex.Match(path, @"^/(\w+)(\(\))?$")).Success) {
                Dictionary<string, Entity> table;
                if (!tables.TryGetValue(m.Groups[1].Value, out table)) { Reply(context, 404, "TableNotFound", "The table specified does not exist."); return; }
                // Returns every entity of the table in one feed, with $filter and $top ignored.
                // The real service applies them and returns at most 1000 entities per page, with
                // continuation headers for the rest.
                if (method == "GET") { Feed(context, m.Groups[1].Value, table.Values.Select(e => EntityEntry(m.Groups[1].Value, e))); return; }
                if (method == "POST") {
                    // An entry without PartitionKey or RowKey is stored here under null keys,
                    // while the real service answers such an insert with 400.
                    Entity entity = ReadEntity(body);
                    string key = entity.PartitionKey + "\n" + entity.RowKey;
                    if (table.ContainsKey(key)) { Reply(context, 409, "EntityAlreadyExists", "The specified entity already exists."); return; }
                    table[key] = entity;
                    context.Response.Headers["ETag"] = entity.ETag;
                    Send(context, 201, Document(EntityEntry(m.Groups[1].Value, entity)));
                    return;
                }
            }
            else if ((m = Regex.Match(path, @"^/(\w+)\(PartitionKey='([^']*)',RowKey='([^']*)'\)$")).Success) {
                Dictionary<string, Entity> table;
                if (!tables.TryGetValue(m.Groups[1].Value, out table)) { Reply(context, 404, "TableNotFound", "The table specified does not exist."); return; }
                string key = m.Groups[2].Value + "\n" + m.Groups[3].Value;
                Entity current;
                table.TryGetValue(key, out current);
                if (current == null) { Reply(context, 404, "ResourceNotFound", "The specified resource does not exist."); return; }
                string ifMatch = request.Headers["If-Match"];
                if (method != "GET" && ifMatch != null && ifMatch != "*" && ifMatch != current.ETag) { Reply(context, 412, "UpdateConditionNotSatisfied", "The update condition specified in the request was not satisfied."); return; }
                switch (method) {
                    case "GET":
                        context.Response.Headers["ETag"] = current.ETag;
                        Send(context, 200, Document(EntityEntry(m.Groups[1].Value, current)));
                        return;
                    case "DELETE":
                        table.Remove(key);
                        Send(context, 204, null);
                        return;
                    case "PUT":
                    case "MERGE":
                        Entity update = ReadEntity(body);
                        if (method == "MERGE") {
                            foreach (string[] p in current.Properties.Where(p => !update.Properties.Any(u => u[0] == p[0]))) update.Properties.Add(p);
                        }
                        update.PartitionKey = m.Groups[2].Value;
                        update.RowKey = m.Groups[3].Value;
                        table[key] = update;
                        context.Response.Headers["ETag"] = update.ETag;
                        Send(context, 204, null);
                        return;
                }
            }
            Reply(context, 404, "ResourceNotFound", "The specified resource does not exist.");
        }

        // Shared Key (2009-09-19 layout) and the Table service's Shared Key layout are both accepted.
        static bool Authorized(HttpListenerRequest request, string urlPath)
        {
            string auth = request.Headers["Authorization"] ?? "";
            string prefix = "SharedKey " + Account + ":";
            // Only the SharedKey scheme passes. A SharedKeyLite header, which the real services
            // also accept, is answered 403 here.
            if (!auth.StartsWith(prefix)) return false;
            string signature = auth.Substring(prefix.Length);
            string resource = "/" + Account + urlPath;
            string comp = request.QueryString["comp"];
            string lite = request.HttpMethod + "\n" + H(request, "Content-MD5") + "\n" + H(request, "Content-Type") + "\n"
                + (H(request, "x-ms-date").Length > 0 ? H(request, "x-ms-date") : H(request, "Date")) + "\n" + resource + (comp != null ? "?comp=" + comp : "");
            return signature == Sign(lite) || signature == Sign(Full(request, resource, false, request.Headers));
        }

        // The full Shared Key string; with emptyZero a Content-Length of 0 is signed as empty (azurite's rule).
        static string Full(HttpListenerRequest request, string resource, bool emptyZero, NameValueCollection msHeaders)
        {
            var query = request.QueryString.AllKeys.Where(k => k != null).OrderBy(k => k.ToLowerInvariant(), StringComparer.Ordinal).ToList();
            StringBuilder full = new StringBuilder(request.HttpMethod);
            foreach (string h in new[] { "Content-Encoding", "Content-Language", "Content-Length", "Content-MD5", "Content-Type", "Date",
                "If-Modified-Since", "If-Match", "If-None-Match", "If-Unmodified-Since", "Range" })
                full.Append('\n').Append(emptyZero && h == "Content-Length" && H(request, h) == "0" ? "" : H(request, h));
            foreach (string name in msHeaders.AllKeys.Where(k => k.StartsWith("x-ms-", StringComparison.OrdinalIgnoreCase))
                .Select(k => k.ToLowerInvariant()).OrderBy(k => k, StringComparer.Ordinal))
                full.Append('\n').Append(name).Append(':').Append(msHeaders[name].Trim());
            full.Append('\n').Append(resource);
            foreach (string name in query) full.Append('\n').Append(name.ToLowerInvariant()).Append(':').Append(request.QueryString[name]);
            return full.ToString();
        }

        // Sends the checked request to azurite's host-style address through 127.0.0.1 and copies azurite's answer back.
        static void Forward(HttpListenerContext context, string service, int port, byte[] body)
        {
            HttpListenerRequest request = context.Request;
            HttpWebRequest forward = (HttpWebRequest)WebRequest.Create("http://" + Account + "." + service + ".localhost:" + port + request.RawUrl);
            forward.Proxy = new WebProxy("127.0.0.1", port);
            forward.Method = request.HttpMethod;
            foreach (string name in request.Headers.AllKeys) {
                if (name.Equals("Content-Type", StringComparison.OrdinalIgnoreCase)) forward.ContentType = request.Headers[name];
                else if (!new[] { "Host", "Connection", "Content-Length", "Authorization", "Expect", "Proxy-Connection" }.Contains(name, StringComparer.OrdinalIgnoreCase))
                    forward.Headers[name] = request.Headers[name];
            }
            bool copy = request.Headers["x-ms-copy-source"] != null;
            if (copy) forward.Headers["x-ms-copy-source"] = "http://127.0.0.1:" + port + Uri.UnescapeDataString(request.Headers["x-ms-copy-source"]);
            if (request.Headers["x-ms-lease-action"] == "acquire" && request.Headers["x-ms-lease-duration"] == null) forward.Headers["x-ms-lease-duration"] = "60";
            forward.Headers["Authorization"] = "SharedKey " + Account + ":" + Sign(Full(request, "/" + Account + request.Url.AbsolutePath, true, forward.Headers));
            if (request.Headers["Content-Length"] != null) {
                forward.ContentLength = body.Length;
                if (body.Length > 0) using (Stream stream = forward.GetRequestStream()) stream.Write(body, 0, body.Length);
            }
            HttpWebResponse answer;
            try { answer = (HttpWebResponse)forward.GetResponse(); }
            catch (WebException e) when (e.Response != null) { answer = (HttpWebResponse)e.Response; }
            using (answer)
            using (MemoryStream memory = new MemoryStream()) {
                answer.GetResponseStream().CopyTo(memory);
                HttpListenerResponse response = context.Response;
                bool copied = copy && answer.StatusCode == HttpStatusCode.Accepted;
                response.StatusCode = copied ? 201 : (int)answer.StatusCode;
                response.StatusDescription = copied ? "Created" : answer.StatusDescription;
                foreach (string name in answer.Headers.AllKeys.Where(k => !new[] { "Content-Length", "Transfer-Encoding", "Connection", "Keep-Alive" }.Contains(k, StringComparer.OrdinalIgnoreCase)))
                    response.Headers[name] = answer.Headers[name];
                response.ContentLength64 = memory.Length;
                memory.WriteTo(response.OutputStream);
                response.Close();
            }
        }

        static string H(HttpListenerRequest request, string name)
        {
            if (name == "Content-Length") return request.ContentLength64 > 0 || request.Headers[name] != null ? request.Headers[name] ?? "" : "";
            return request.Headers[name] ?? "";
        }

        static string Sign(string text)
        {
            using (HMACSHA256 hmac = new HMACSHA256(Convert.FromBase64String(Key)))
                return Convert.ToBase64String(hmac.ComputeHash(Encoding.UTF8.GetBytes(text)));
        }

        static List<string[]> Properties(byte[] body)
        {
            XmlDocument document = new XmlDocument();
            document.LoadXml(Encoding.UTF8.GetString(body));
            XmlNode properties = document.GetElementsByTagName("properties", MetaNs).Cast<XmlNode>().FirstOrDefault();
            List<string[]> result = new List<string[]>();
            if (properties == null) return result;
            foreach (XmlElement p in properties.ChildNodes.OfType<XmlElement>()) {
                string type = p.GetAttribute("type", MetaNs);
                result.Add(new[] { p.LocalName, type.Length > 0 ? type : "Edm.String", p.InnerText });
            }
            return result;
        }

        static Entity ReadEntity(byte[] body)
        {
            Entity entity = new Entity { Timestamp = DateTime.UtcNow };
            foreach (string[] p in Properties(body)) {
                if (p[0] == "PartitionKey") entity.PartitionKey = p[2];
                else if (p[0] == "RowKey") entity.RowKey = p[2];
                else if (p[0] != "Timestamp") entity.Properties.Add(p);
            }
            return entity;
        }

        static string Esc(string s) { return SecurityElementEscape(s); }
        static string SecurityElementEscape(string s) { return System.Security.SecurityElement.Escape(s ?? ""); }

        static string TableEntry(string name)
        {
            return "<entry><id>" + baseUrl + "Tables('" + Esc(name) + "')</id><title type=\"text\"></title><updated>" + DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ")
                + "</updated><author><name /></author><link rel=\"edit\" title=\"Tables\" href=\"Tables('" + Esc(name) + "')\" />"
                + "<content type=\"application/xml\"><m:properties><d:TableName>" + Esc(name) + "</d:TableName></m:properties></content></entry>";
        }

        static string EntityEntry(string table, Entity e)
        {
            StringBuilder s = new StringBuilder();
            string address = table + "(PartitionKey='" + Esc(e.PartitionKey) + "',RowKey='" + Esc(e.RowKey) + "')";
            s.Append("<entry m:etag=\"").Append(Esc(e.ETag)).Append("\"><id>").Append(baseUrl).Append(address).Append("</id><title type=\"text\"></title><updated>")
             .Append(e.Timestamp.ToString("yyyy-MM-ddTHH:mm:ssZ")).Append("</updated><author><name /></author><link rel=\"edit\" title=\"").Append(table)
             .Append("\" href=\"").Append(address).Append("\" /><content type=\"application/xml\"><m:properties>")
             .Append("<d:PartitionKey>").Append(Esc(e.PartitionKey)).Append("</d:PartitionKey><d:RowKey>").Append(Esc(e.RowKey)).Append("</d:RowKey>")
             .Append("<d:Timestamp m:type=\"Edm.DateTime\">").Append(e.Timestamp.ToString("yyyy-MM-ddTHH:mm:ss.fffffffZ")).Append("</d:Timestamp>");
            foreach (string[] p in e.Properties) {
                s.Append("<d:").Append(p[0]);
                if (p[1] != "Edm.String") s.Append(" m:type=\"").Append(p[1]).Append('"');
                s.Append('>').Append(Esc(p[2])).Append("</d:").Append(p[0]).Append('>');
            }
            return s.Append("</m:properties></content></entry>").ToString();
        }

        static string Namespaces() { return " xml:base=\"" + baseUrl + "\" xmlns:d=\"" + DataNs + "\" xmlns:m=\"" + MetaNs + "\" xmlns=\"" + AtomNs + "\""; }

        static string Document(string entry)
        {
            return "<?xml version=\"1.0\" encoding=\"utf-8\" standalone=\"yes\"?>" + entry.Replace("<entry", "<entry" + Namespaces());
        }

        static void Feed(HttpListenerContext context, string title, IEnumerable<string> entries)
        {
            Send(context, 200, "<?xml version=\"1.0\" encoding=\"utf-8\" standalone=\"yes\"?><feed" + Namespaces() + "><title type=\"text\">" + Esc(title)
                + "</title><id>" + baseUrl + Esc(title) + "</id><updated>" + DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ") + "</updated>"
                + string.Concat(entries) + "</feed>");
        }

        static void Reply(HttpListenerContext context, int status, string code, string message)
        {
            Send(context, status, "<?xml version=\"1.0\" encoding=\"utf-8\" standalone=\"yes\"?><error xmlns=\"" + MetaNs + "\"><code>" + code
                + "</code><message xml:lang=\"en-US\">" + Esc(message) + "</message></error>");
        }

        static void Send(HttpListenerContext context, int status, string xml)
        {
            HttpListenerResponse response = context.Response;
            response.StatusCode = status;
            // Always 2009-09-19, whatever x-ms-version the request carried. The real service
            // answers with the version it used to process the request.
            response.Headers["x-ms-version"] = "2009-09-19";
            if (xml != null) {
                byte[] data = Encoding.UTF8.GetBytes(xml);
                response.ContentType = "application/atom+xml;charset=utf-8";
                response.ContentLength64 = data.Length;
                response.OutputStream.Write(data, 0, data.Length);
            }
            response.Close();
        }
    }
}
