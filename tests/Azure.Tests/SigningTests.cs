/*
 * Checks how SharedKeyRequest signs requests, without contacting any service. The constructor sets
 * up one request: an account name, a base64 access key, a verb and a resource path that contains a
 * space. Each test then adds headers or query parameters and compares one of several outputs with
 * an exact expected string: the full canonical string, the lite canonical string, the HMAC
 * signature or the request URL. Two further tests load a certificate from PKCS#12 bytes held in a
 * constant.
 */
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
        /// <summary>
        /// xUnit builds a new instance for each test, so the headers and query parameters added in
        /// one test never reach another.
        /// </summary>
        readonly SharedKeyRequest request = new SharedKeyRequest(null, null);

        public SigningTests()
        {
            request.SetAccountName("acct");
            // The stored key is base64. The signature test shows that it is decoded back to its
            // raw bytes before it is used as the HMAC key.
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
            // The string is the verb followed by eleven fixed header lines, and only the third of
            // these (Content-Length, 5) is set here. X-MS-Date is lower-cased and sorted ahead of
            // x-ms-version. Next comes /acct plus the path with the space encoded as %20. Last
            // come the query names, lower-cased and sorted, so blockid comes before comp.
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
            // The lite form holds the verb, an empty line, the content type, the x-ms-date value,
            // and the resource with only ?comp=list. The prefix parameter is left out.
            Assert.Equal("PUT\n\napplication/atom+xml\nTue, 15 Dec 2026 10:00:00 GMT\n/acct/box/a%20b.txt?comp=list", text.Text());
        }

        [Fact]
        public void Signature_is_HMAC_SHA256_of_the_string_with_the_decoded_key()
        {
            TextBuilder text = new TextBuilder(), signature = new TextBuilder();
            text.Set("PUT\n/acct/box");
            // The expected value is computed independently with HMACSHA256, keyed with the decoded
            // key bytes and run over the UTF-8 bytes of the text.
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
            // The two include values are joined into a single parameter with a comma, encoded as
            // lower-case %2c. The & in the prefix value becomes %26, so it cannot split the query.
            Assert.Equal("http://127.0.0.1:1/box/a%20b.txt?include=metadata%2csnapshots&prefix=a%26b", url.Text());
            request.RequestUrl.Set("http://127.0.0.1:1/"); // a configured URL's closing slash is dropped
            // The same TextBuilder is reused, so the builder's output replaces what was there
            // before and is not appended to it.
            request.BuildRequestUrl(url);
            // The configured URL ends with a slash, yet no double slash appears before box.
            Assert.StartsWith("http://127.0.0.1:1/box/", url.Text());
        }

        // A PKCS#12 holding a self-signed certificate and its 512-bit RSA key, given as the store of key-file type 10.
        const string RsaPfx = "MIIDtwIBAzCCA30GCSqGSIb3DQEHAaCCA24EggNqMIIDZjCCAYUGCSqGSIb3DQEHAaCCAXYEggFyMIIBbjCCAWoGCyqGSIb3DQEMCgEDoIIBMjCCAS4GCiqGSIb3DQEJFgGgggEeBIIBGjCCARYwgcECFBMP8Am1WRjSFa+LBBuQKvGTHrF7MA0GCSqGSIb3DQEBCwUAMAwxCjAIBgNVBAMMAWswIBcNMjYxMjE3MDk1OTA5WhgPMjEyNjExMjMwOTU5MDlaMAwxCjAIBgNVBAMMAWswXDANBgkqhkiG9w0BAQEFAANLADBIAkEAsA13tbr5BlF5O+J8TS3EggCLWLp1IC8zYojo7+fKGQyP62FOL0J43Y1qB9tWfChfKUnPc513yxlI0aew3k8ARQIDAQABMA0GCSqGSIb3DQEBCwUAA0EAK6TMbYIR7OdR+wLNvP23btE0qrjLRgmPi5+tARPCI1xBilczmiNvfzINsVMUbUyms/1mpfZFCUrtmptkRRpnJDElMCMGCSqGSIb3DQEJFTEWBBRKu3kZ5MXuXenwDDmXsrnajanUBTCCAdkGCSqGSIb3DQEHAaCCAcoEggHGMIIBwjCCAb4GCyqGSIb3DQEMCgECoIIBhjCCAYIwHAYKKoZIhvcNAQwBAzAOBAiXk3M7tnNaOgICCAAEggFgMoM0J8p+0lYIt5ImKXi1Xx+mpyQtjL8yztbhspASUcrSC3btPHgEwPZuLAwYvnQnHNO0UjPTGh0Dy6xk/eqvJR/v3M9ZTztusjYpsA1JUNghAKKNITYDOKWg3TFp3p928g/kh535f0M5Xu+75ACQ/OB9+TRTWAEIn4CM6PH58uNi191urY8Aw88nAFO9kUwKQmk4M6e+lyApnfVFPjenPqyNik6PHE28jg+SzYgE0ZKfHgHHFpWgMZqXrtEBqXs1xZQ/hw1FCggmxfE9FIoolHofdSJ5isukSSkY78SEZ4j+8UfZyTPOQnOK9wCrZ+dVrzHx3Qhf+Vx7ifomjatDvZNmf+a0gDsjzhB7vvhOXm9OFIVDyCEszeE4JZOncveIM9WVmDXbAfO6ITbzJ/8SZZM/wN46uodaQ7eRLXGDXYpWYv2DFftkQddnzh5aNeY1b81myhG3wV5VUcNuDgN1SjElMCMGCSqGSIb3DQEJFTEWBBRKu3kZ5MXuXenwDDmXsrnajanUBTAxMCEwCQYFKw4DAhoFAAQUAs2AWOK5B8xwbhsnczsEP6qu2sAECE0MHuSxoFW6AgIIAA==";

        // The fingerprint is the MD5 of the key's SSH wire form: string "ssh-rsa", then e and n as big-endian mpints.
        [Fact]
        public void Certificate_from_store_bytes_gives_the_SSH_fingerprint_of_its_key()
        {
            // The arguments are the store type, the store bytes, a password and the subject "*".
            Certificate2 certificate = new Certificate2(10, Convert.FromBase64String(RsaPfx), "", "*");
            Assert.Equal("4c:3d:47:53:70:f1:95:88:97:91:fa:04:d3:10:6d:c9", certificate.GetSshPublicKey());
        }

        // Store type 12, a bundle given as bytes, is searched for the subject set after the password.
        [Fact]
        public void A_bundle_store_is_searched_for_the_subject()
        {
            Certificate2 certificate = new Certificate2();
            certificate.SetStoreType(12);
            certificate.SetStoreData(Convert.FromBase64String(RsaPfx));
            certificate.SetStorePassword("");
            // The lookup runs when the subject is set, so a subject that is not in the bundle
            // makes SetSubject throw a StorageException with code 270.
            Assert.Equal(270, Assert.Throws<StorageException>(() => certificate.SetSubject("CN=missing")).GetCode());
        }
    }
}
