using System;
using System.Security.Cryptography;
using System.Text;
using App.Caching.Responses;
using Xunit;

namespace Azure.Tests
{
    // The Shared Key rules of SharedKeyRequest, checked without a service.
    public class SigningTests
    {
        readonly SharedKeyRequest request = new SharedKeyRequest(null, null);

        public SigningTests()
        {
            request.SetAccountName("acct");
            request.SetAccessKey(Convert.ToBase64String(Encoding.ASCII.GetBytes("secret")));
            request.SetVerb("PUT");
            request.ResourcePath.Set("/box/a b.txt");
        }

        [Fact]
        public void Canonical_string_orders_headers_and_query_names_in_lower_case()
        {
            request.SetHeader("Content-Length", "5");
            request.SetHeader("x-ms-version", "2009-09-19");
            request.SetHeader("X-MS-Date", "Tue, 15 Dec 2026 10:00:00 GMT");
            request.AddQueryParameter("Comp", "block");
            request.AddQueryParameter("blockid", "QQ==");
            TextBuilder text = new TextBuilder();
            request.BuildCanonicalString(text);
            Assert.Equal("PUT\n\n\n5\n\n\n\n\n\n\n\n\nx-ms-date:Tue, 15 Dec 2026 10:00:00 GMT\nx-ms-version:2009-09-19\n/acct/box/a%20b.txt\nblockid:QQ==\ncomp:block",
                text.Text());
        }

        [Fact]
        public void Lite_string_carries_type_date_and_comp_only()
        {
            request.SetHeader("Content-Type", "application/atom+xml");
            request.SetHeader("x-ms-date", "Tue, 15 Dec 2026 10:00:00 GMT");
            request.AddQueryParameter("comp", "list");
            request.AddQueryParameter("prefix", "x");
            TextBuilder text = new TextBuilder();
            request.BuildCanonicalStringLite(text);
            Assert.Equal("PUT\n\napplication/atom+xml\nTue, 15 Dec 2026 10:00:00 GMT\n/acct/box/a%20b.txt?comp=list", text.Text());
        }

        [Fact]
        public void Signature_is_HMAC_SHA256_of_the_string_with_the_decoded_key()
        {
            TextBuilder text = new TextBuilder(), signature = new TextBuilder();
            text.Set("PUT\n/acct/box");
            request.ComputeSignature(text, signature);
            using (HMACSHA256 hmac = new HMACSHA256(Encoding.ASCII.GetBytes("secret")))
                Assert.Equal(Convert.ToBase64String(hmac.ComputeHash(Encoding.UTF8.GetBytes("PUT\n/acct/box"))), signature.Text());
        }

        [Fact]
        public void Request_URL_encodes_the_path_and_joins_repeated_query_values()
        {
            request.RequestUrl.Set("http://127.0.0.1:1");
            request.AddQueryParameter("include", "metadata");
            request.AddQueryParameter("include", "snapshots");
            request.AddQueryParameter("prefix", "a&b");
            TextBuilder url = new TextBuilder();
            request.BuildRequestUrl(url);
            Assert.Equal("http://127.0.0.1:1/box/a%20b.txt?include=metadata%2csnapshots&prefix=a%26b", url.Text());
        }
    }
}
