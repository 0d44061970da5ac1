/*
 * Event data for checking a server certificate: the encoded bytes, subject, issuer and status are
 * read-only, and Accept can be set by a handler. CertEncoded decodes the bytes with TextCodec
 * using Charset, which starts null.
 */
using System;

namespace nsoftware.InAzure {
	public class AzurerequestSSLServerAuthenticationEventArgs : EventArgs {
		public byte[] CertEncodedB {
			get {
				return _CertEncodedB;
			}
		}

		public string CertEncoded {
			get {
				return App.Caching.Responses.TextCodec.GetString(CertEncodedB, Charset);
			}
		}

		public string CertSubject {
			get {
				return _CertSubject;
			}
		}

		public string CertIssuer {
			get {
				return _CertIssuer;
			}
		}

		public string Status {
			get {
				return _Status;
			}
		}

		public bool Accept {
			get {
				return _Accept;
			}
			set {
				_Accept = value;
			}
		}
		internal String Charset = null;

		internal byte[] _CertEncodedB;
		internal string _CertSubject;
		internal string _CertIssuer;
		internal string _Status;
		internal bool _Accept;
	}
}
