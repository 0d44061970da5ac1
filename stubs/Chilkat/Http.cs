// Stand-in for Chilkat.Http (the Chilkat library is not served here): GET and PUT over System.Net,
// with only the members this project calls.
using System;
using System.IO;
using System.Net;
using System.Text;

namespace Chilkat
{
    public class Http
    {
        public string UserAgent { get; set; } = "";
        /// <summary>
        /// The SOCKS settings are stored but never read by Send, so requests go direct or through
        /// the HTTP proxy, whereas Chilkat uses a SOCKS proxy when SocksVersion is 4 or 5.
        /// </summary>
        public int SocksVersion { get; set; }
        public int SocksPort { get; set; }
        public string SocksHostname { get; set; } = "";
        public string SocksUsername { get; set; } = "";
        public string SocksPassword { get; set; } = "";
        public string ProxyDomain { get; set; } = "";
        public int ProxyPort { get; set; }
        public string ProxyLogin { get; set; } = "";
        public string ProxyPassword { get; set; } = "";
        public bool FollowRedirects { get; set; } = true;
        public bool UseIEProxy { get; set; }
        /// <summary>
        /// CookieDir is ignored: cookies live only in this object's memory, while Chilkat saves
        /// them to that directory when SaveCookies is set.
        /// </summary>
        public string CookieDir { get; set; } = "";
        public bool SaveCookies { get; set; }
        public bool SendCookies { get; set; }
        /// <summary>Seconds.</summary>
        public int ConnectTimeout { get; set; } = 30;
        public int LastStatus { get; private set; }
        public string LastErrorText { get; private set; } = "";

        private readonly CookieContainer cookies = new CookieContainer();

        /// <summary>The stand-in holds no unlock codes; callers here ignore the answer.</summary>
        public bool UnlockComponent(string code)
        {
            LastErrorText = "Stand-in: no unlock code is checked.";
            return false;
        }

        /// <summary>GET; the body on a 2xx reply, else null with LastErrorText set.</summary>
        public string QuickGetStr(string url)
        {
            return Send("GET", url, null, null, null);
        }

        /// <summary>PUT text; the reply body on a 2xx reply, else null with LastErrorText set.</summary>
        public string PutText(string url, string text, string charset, string contentType, bool md5, bool gzip)
        {
            Encoding enc = string.Equals(charset, "ansi", StringComparison.OrdinalIgnoreCase) || string.IsNullOrEmpty(charset)
                ? Encoding.Default : Encoding.GetEncoding(charset);
            // The gzip argument is ignored, so the body always goes uncompressed, unlike Chilkat,
            // which gzips it when gzip is true.
            return Send("PUT", url, enc.GetBytes(text ?? ""), contentType, md5);
        }

        private string Send(string method, string url, byte[] body, string contentType, bool? md5)
        {
            LastStatus = 0;
            LastErrorText = "";
            try
            {
                var req = (HttpWebRequest)WebRequest.Create(url);
                req.Method = method;
                req.UserAgent = UserAgent;
                req.AllowAutoRedirect = FollowRedirects;
                req.Timeout = Math.Max(1, ConnectTimeout) * 1000;
                // Like the library by default, the server certificate is not required to chain to a trusted root.
                req.ServerCertificateValidationCallback = (s, c, ch, e) => true;
                if (ProxyDomain.Length > 0)
                    req.Proxy = new WebProxy(ProxyDomain, ProxyPort) { Credentials = ProxyLogin.Length > 0 ? new NetworkCredential(ProxyLogin, ProxyPassword) : null };
                else if (!UseIEProxy) req.Proxy = null;
                if (SendCookies || SaveCookies) req.CookieContainer = cookies;
                if (body != null)
                {
                    req.ContentType = contentType;
                    if (md5 == true)
                        using (var h = System.Security.Cryptography.MD5.Create())
                            req.Headers["Content-MD5"] = Convert.ToBase64String(h.ComputeHash(body));
                    req.ContentLength = body.Length;
                    using (var s = req.GetRequestStream()) s.Write(body, 0, body.Length);
                }
                using (var resp = (HttpWebResponse)req.GetResponse())
                {
                    LastStatus = (int)resp.StatusCode;
                    return ReadBody(resp);
                }
            }
            catch (WebException ex)
            {
                var resp = ex.Response as HttpWebResponse;
                if (resp != null)
                {
                    LastStatus = (int)resp.StatusCode;
                    using (resp) LastErrorText = "HTTP status " + LastStatus + ": " + ReadBody(resp);
                }
                else
                {
                    LastErrorText = ex.Message;
                }
                return null;
            }
            catch (Exception ex)
            {
                LastErrorText = ex.Message;
                return null;
            }
        }

        private static string ReadBody(HttpWebResponse resp)
        {
            Encoding enc = Encoding.UTF8;
            try { if (!string.IsNullOrEmpty(resp.CharacterSet)) enc = Encoding.GetEncoding(resp.CharacterSet); } catch (ArgumentException) { }
            using (var r = new StreamReader(resp.GetResponseStream(), enc)) return r.ReadToEnd();
        }
    }
}
