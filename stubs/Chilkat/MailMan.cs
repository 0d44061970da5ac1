// Stand-in for Chilkat.MailMan and Chilkat.Crypt2 (the Chilkat library is not served here):
// only the members this project calls. MX look-ups hand on to DnsClient.
using System;
using System.Linq;
using DnsClient;

namespace Chilkat
{
    public class MailMan
    {
        public string LastErrorText { get; private set; } = "";

        /// <summary>The stand-in holds no unlock codes; callers here ignore the answer.</summary>
        public bool UnlockComponent(string code)
        {
            LastErrorText = "Stand-in: no unlock code is checked.";
            return false;
        }

        /// <summary>The host name of the preferred mail exchanger for an address's domain, or null.</summary>
        public string MxLookup(string emailAddress)
        {
            try
            {
                string domain = emailAddress.Substring(emailAddress.IndexOf('@') + 1).Trim().TrimEnd('>');
                var answer = new LookupClient().Query(domain, QueryType.MX);
                var mx = answer.Answers.MxRecords().OrderBy(r => r.Preference).FirstOrDefault();
                if (mx == null) { LastErrorText = "No MX record for " + domain; return null; }
                return mx.Exchange.Value.TrimEnd('.');
            }
            catch (Exception ex)
            {
                LastErrorText = ex.Message;
                return null;
            }
        }
    }

    public class Crypt2
    {
    }
}
