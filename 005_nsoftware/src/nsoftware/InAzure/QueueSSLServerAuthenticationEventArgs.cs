using System;

namespace nsoftware.InAzure {//QueueSSLServerAuthenticationEventArgs
	/// <summary>
	/// The event's arguments.
	/// </summary>
	public class QueueSSLServerAuthenticationEventArgs : EventArgs
	{
        #region Fields

        /// <summary>
        /// Used only to decode CertEncodedB into text; if it is null, the encoding chosen is
        /// whatever TextCodec picks.
        /// </summary>
        internal string Charset = null;

        internal byte[] _CertEncodedB = null;

        internal string _CertSubject = null;

        internal string _CertIssuer = null;

        internal string _Status = null;

        internal bool _Accept = false;

        #endregion //Fields 

        #region Public Properties
        /// <summary>
        /// The certificate received from the server.
        /// </summary>
        public byte[] CertEncodedB {
            // Returns the same array instance each time, so a handler that changes its bytes
            // changes what every later reader sees.
            get{ return _CertEncodedB; }
        }
        /// <summary>
        /// The certificate received from the server.
        /// </summary>
        public string CertEncoded {   
		get{
					// Decodes again on each read rather than caching the result, and a null byte
					// array goes straight through to the codec.
					return App.Caching.Responses.TextCodec.Decode(CertEncodedB, Charset);
				}
        }

        /// <summary>
        /// The subject of the certificate, when one is present.
        /// </summary>
        public string CertSubject{
            get{ return _CertSubject; }
        }

        /// <summary>
        /// The issuer of the certificate.
        /// </summary>
        public string CertIssuer{
            get{ return _CertIssuer; }
        }

        /// <summary>
        /// A string describing the status of the certificate.
        /// </summary>
        public string Status{
            get{ return _Status; }
        }

        /// <summary>
        /// Whether the server certificate is accepted.
        /// </summary>
        public bool Accept{
            get{ return _Accept; }
            // This is the only writable member, so a handler sets it to pass its decision back; it
            // starts false, meaning rejected unless set.
            set { _Accept = value; }
        }
        #endregion //Public Properties
	}
}
