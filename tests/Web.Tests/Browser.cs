using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Text.RegularExpressions;
using System.Web;

namespace WebTests
{
    // A session with the site that posts WebForms pages back with their hidden state fields.
    public class Browser
    {
        private readonly HttpClient client = Site.Client();
        public string Page { get; private set; } = "";
        public string Address { get; private set; } = "";

        public string Get(string url)
        {
            var r = client.GetAsync(url).Result;
            Address = r.RequestMessage.RequestUri.PathAndQuery;
            return Page = r.Content.ReadAsStringAsync().Result;
        }

        // Posts the current page back with its hidden fields and the given name/value pairs.
        public string Post(params string[] nameValues)
        {
            var form = Regex.Matches(Page, "<input type=\"hidden\" name=\"([^\"]+)\"[^>]*value=\"([^\"]*)\"").Cast<Match>()
                .ToDictionary(m => m.Groups[1].Value, m => HttpUtility.HtmlDecode(m.Groups[2].Value));
            for (int i = 0; i < nameValues.Length; i += 2) form[nameValues[i]] = nameValues[i + 1];
            var body = string.Join("&", form.Select(f => HttpUtility.UrlEncode(f.Key) + "=" + HttpUtility.UrlEncode(f.Value)));
            var r = client.PostAsync(Address, new StringContent(body, System.Text.Encoding.UTF8, "application/x-www-form-urlencoded")).Result;
            Address = r.RequestMessage.RequestUri.PathAndQuery;
            return Page = r.Content.ReadAsStringAsync().Result;
        }

        // A postback raised by a control's link (menu item, tree node, panel item).
        public string Click(string target, string argument, params string[] nameValues) =>
            Post(new[] { "__EVENTTARGET", target, "__EVENTARGUMENT", argument }.Concat(nameValues).ToArray());

        public string Login(string user, string password)
        {
            Get("/messagestorelogin.aspx");
            return Post("txtUser", user, "txtPassword", password, "btnLogin", "Login");
        }
    }
}
