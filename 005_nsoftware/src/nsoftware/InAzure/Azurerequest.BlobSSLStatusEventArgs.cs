/*
 * Event data carrying one status message string, null until it is set within the assembly.
 */
using System;

using App.Caching.Responses;

namespace nsoftware.InAzure {
	public class BlobSSLStatusEventArgs : EventArgs {
		internal string Charset = null;

		internal string _Message = null;
		public string Message {
			get { return _Message; } 
		} /* get Message */

		public BlobSSLStatusEventArgs() {}
	}
}
