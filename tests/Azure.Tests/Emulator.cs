/*
 * Gives the tests their endpoints, the emulator's development account and unique names. Setup
 * points any SharedKeyRequest client at one endpoint: it resets the client, sets account, key and
 * URL, and routes account host names through 127.0.0.1. Create makes a container or queue with a
 * raw HttpWebRequest signed by hand in the Shared Key format of API version 2009-09-19. Sink
 * implements the clients' event interfaces and adds what they report to public lists, which keep
 * growing until a test clears them.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Security.Cryptography;
using System.Text;
using App.Caching.Responses;

namespace Azure.Tests
{
    // Endpoints started by .ci/services/azure.sh, and the emulator's published development account.
    static class Emulator
    {
        public const string Account = "devstoreaccount1";
        public const string Key = "Eby8vdM02xNOcqFlqUwJPLlmEtlCDXJ1OUzFT50uSRZ6IFsuFq2UVErCz4I6tq/K1SZFPTOtr/KBHBeksoGMGw==";
        public const string BlobUrl = "http://devstoreaccount1.blob.localhost:10000";
        public const string QueueUrl = "http://devstoreaccount1.queue.localhost:10001";
        public const string TableUrl = "http://127.0.0.1:10042";
        // The stand-in's checked Blob and Queue ports: requests with an empty body (signed "Content-Length: 0" by the
        // library's API 2009-09-19 rule, which azurite refuses with 403) are checked there and handed on to azurite.
        public const string CheckedBlobUrl = "http://127.0.0.1:10043";
        public const string CheckedQueueUrl = "http://127.0.0.1:10044";

        static int counter;
        /// <summary>
        /// Lowercase hex ticks plus a counter that grows on each call give names of lowercase
        /// letters and digits, as container names need; two calls in the same tick still differ by
        /// the counter, e.g. "c…1" and "c…2".
        /// </summary>
        public static string Name(string prefix) { return prefix + DateTime.UtcNow.Ticks.ToString("x") + (++counter); }

        // Account, key and base URL; azurite's account is in the host name, reached through 127.0.0.1 as an HTTP proxy.
        public static T Setup<T>(T client, string url) where T : SharedKeyRequest
        {
            // Reset runs first so that it cannot clear the settings made below it.
            client.Reset();
            ((SharedKeyRequest)client).SetAccountName(Account);
            client.SetAccessKey(Key);
            client.RequestUrl.Set(url);
            Uri uri = new Uri(url);
            if (uri.Host != "127.0.0.1") {
                FirewallSettings firewall = new FirewallSettings();
                firewall.SetFirewallType(1);
                firewall.SetHost("127.0.0.1");
                firewall.SetPort(uri.Port);
                client.SetFirewall(firewall);
            }
            return client;
        }

        // Creates a container or queue in azurite with a request signed by azurite's own rule (empty Content-Length),
        // for the tests whose subject is not the creation itself.
        public static void Create(string url, string resource, string query, string owner = null)
        {
            Uri uri = new Uri(url);
            HttpWebRequest request = (HttpWebRequest)WebRequest.Create(url + resource + query);
            request.Method = "PUT";
            request.Proxy = new WebProxy("127.0.0.1", uri.Port);
            request.ContentLength = 0;
            string date = DateTime.UtcNow.ToString("R");
            request.Headers.Add("x-ms-date", date);
            request.Headers.Add("x-ms-version", "2009-09-19");
            if (owner != null) request.Headers.Add("x-ms-meta-owner", owner);
            // Query parameters are sorted by name and each becomes "\nname:value", so
            // "?restype=container" gives "\nrestype:container"; every parameter needs an '=' or
            // p[1] throws.
            string canonicalQuery = string.Concat(query.TrimStart('?').Split(new[] { '&' }, StringSplitOptions.RemoveEmptyEntries)
                .Select(p => p.Split('=')).OrderBy(p => p[0]).Select(p => "\n" + p[0] + ":" + p[1]));
            // After PUT come eleven empty standard header fields, Content-Length among them, each
            // ending in a newline. Then the x-ms headers follow in alphabetical order, x-ms-date,
            // x-ms-meta-owner, x-ms-version, and the resource is "/" plus the account plus the
            // path plus the canonical query.
            string toSign = "PUT\n\n\n\n\n\n\n\n\n\n\n\nx-ms-date:" + date + (owner != null ? "\nx-ms-meta-owner:" + owner : "") + "\nx-ms-version:2009-09-19\n/" + Account + resource + canonicalQuery;
            // The signature is HMAC-SHA256 over the UTF-8 string, keyed by the base64-decoded
            // account key, and sent as "SharedKey account:signature".
            using (HMACSHA256 hmac = new HMACSHA256(Convert.FromBase64String(Key)))
                request.Headers.Add("Authorization", "SharedKey " + Account + ":" + Convert.ToBase64String(hmac.ComputeHash(Encoding.UTF8.GetBytes(toSign))));
            // GetResponse sends the request and throws a WebException on an error status; the
            // response is disposed at once, since only success matters.
            using (request.GetResponse()) { }
        }
    }

    // Records every event a client raises.
    class Sink : IAzureBlobEvents, IQueueEvents, ITableEvents, IXmlEvents
    {
        /// <summary>
        /// Names of connection, transfer and error events, in the order they were raised.
        /// </summary>
        public readonly List<string> Events = new List<string>();
        public readonly List<string[]> Containers = new List<string[]>();
        public readonly List<string[]> Blobs = new List<string[]>();
        public readonly List<string[]> Blocks = new List<string[]>();
        public readonly List<string[]> Metadata = new List<string[]>();
        public readonly List<string[]> Queues = new List<string[]>();
        public readonly List<string[]> Messages = new List<string[]>();
        public readonly List<string[]> Tables = new List<string[]>();
        public readonly List<string[]> Entities = new List<string[]>();
        public readonly List<string> Elements = new List<string>();
        public readonly List<int> Statuses = new List<int>();
        /// <summary>
        /// Header names match case-insensitively, and a repeated header keeps its last value.
        /// </summary>
        public readonly Dictionary<string, string> Headers = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

        public void FireConnected(int statusCode, string description) { Events.Add("Connected"); }
        public void FireDisconnected(int statusCode, string description) { Events.Add("Disconnected"); }
        public void FireHeader(string field, string value) { Headers[field] = value; }
        public void FireTransfer(int direction, long bytesTransferred, int percentDone, byte[] text) { Events.Add("Transfer" + direction); }
        public void FireError(int errorCode, string description) { Events.Add("Error " + errorCode); }
        public void FireStartTransfer(int direction) { Events.Add("StartTransfer" + direction); }
        public void FireEndTransfer(int direction) { Events.Add("EndTransfer" + direction); }
        public void FireStatus(string httpVersion, int statusCode, string description) { Statuses.Add(statusCode); }
        public void FireSSLStatus(string message) { }
        public void FireSSLServerAuthentication(byte[] certEncoded, string certSubject, string certIssuer, string status, bool[] accept) { }
        public void FireBlockList(string blockId, int size, int blockType) { Blocks.Add(new[] { blockId, size.ToString(), blockType.ToString() }); }
        /// <summary>
        /// Each container row is the four values in the order the client passes them.
        /// </summary>
        public void FireContainerList(string name, string url, string lastModified, string etag) { Containers.Add(new[] { name, url, lastModified, etag }); }
        public void FireMetadata(string objectName, string name, string value) { Metadata.Add(new[] { objectName, name, value }); }
        public void FirePrefixList(string prefix, string containerName) { }
        // The client passes name, type, etag, url, lease status, snapshot, size, ... in this order.
        public void FireBlobList(string name, string type, string etag, string url, string leaseStatus, string snapshot, long length, string contentType, string contentEncoding, string contentLanguage, string cacheControl, string modified)
        { Blobs.Add(new[] { name, type, length.ToString(), snapshot }); }
        /// <summary>
        /// Queue message rows: id, pop receipt, text and dequeue count.
        /// </summary>
        public void FireMessage(string id, string insertionTime, string expirationTime, string popReceipt, string timeNextVisible, int dequeueCount, string text)
        { Messages.Add(new[] { id, popReceipt, text, dequeueCount.ToString() }); }
        public void FireQueueList(string name, string url) { Queues.Add(new[] { name, url }); }
        /// <summary>
        /// The two-argument overload adds two-field rows to the same Metadata list that holds the
        /// three-field rows.
        /// </summary>
        public void FireMetadata(string name, string value) { Metadata.Add(new[] { name, value }); }
        public void FireEntityList(string partitionKey, string rowKey, string timestamp, string etag) { Entities.Add(new[] { partitionKey, rowKey, timestamp, etag }); }
        public void FireTableList(string name, string id, string lastUpdated) { Tables.Add(new[] { name, id, lastUpdated }); }
        public void FireConnectionStatus(string connectionEvent, int statusCode, string description) { }
        public void FireRedirect(string location, bool[] accept) { }
        public void FireCharacters(byte[] text) { Events.Add("Characters"); }
        public void FireComment(string text) { }
        public void FireEndElement(string ns, string element, string qName, bool isEmpty) { }
        public void FireEndPrefixMapping(string prefix) { }
        public void FireEvalEntity(string entity, string[] value) { }
        public void FireIgnorableWhitespace(string text) { }
        public void FireMeta(string text) { }
        public void FirePI(string text) { }
        public void FireSpecialSection(string sectionId, string text) { }
        /// <summary>
        /// Only start elements are recorded, by qualified name in document order, so Elements[0] is
        /// the root.
        /// </summary>
        public void FireStartElement(string ns, string element, string qName, bool isEmpty) { Elements.Add(qName); }
        public void FireStartPrefixMapping(string prefix, string uri) { }
    }
}
