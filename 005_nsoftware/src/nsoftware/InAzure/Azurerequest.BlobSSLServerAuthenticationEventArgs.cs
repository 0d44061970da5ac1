/*
 * Event data for checking a server certificate: the raw encoded bytes, subject, issuer and status
 * are read-only, while Accept is the only property a handler can write.
 */
using System;

using App.Caching.Responses;

namespace nsoftware.InAzure {
	public class BlobSSLServerAuthenticationEventArgs : EventArgs {
		internal string Charset = null;

		internal byte[] _CertEncodedB = null;
		public byte[] CertEncodedB {
			get { return _CertEncodedB; } 
		} /* get CertEncodedB */

		/// <summary>
		/// Decodes CertEncodedB with Charset on every read and keeps no copy, so the byte array
		/// remains the only stored form.
		/// </summary>
		public string CertEncoded {
			get { return TextCodec.Decode(CertEncodedB, Charset); }
		} /* get CertEncoded */

		internal string _CertSubject = null;
		public string CertSubject {
			get { return _CertSubject; } 
		} /* get CertSubject */

		internal string _CertIssuer = null;
		public string CertIssuer {
			get { return _CertIssuer; } 
		} /* get CertIssuer */

		internal string _Status = null;
		public string Status {
			get { return _Status; } 
		} /* get Status */

		internal bool _Accept = false;
		/// <summary>
		/// Starts false and keeps that value unless a handler sets it.
		/// </summary>
		public bool Accept {
			get { return _Accept; } 
			set { _Accept = value; }
		} /* set/get Accept */

		public BlobSSLServerAuthenticationEventArgs() {}
	}
}
