/*
 * Event data for a disconnection: an integer status code and its description, read-only to
 * handlers and set through internal fields.
 */
using System;

using App.Caching.Responses;

namespace nsoftware.InAzure {
	public class BlobDisconnectedEventArgs : EventArgs {
		internal string Charset = null;

		internal int _StatusCode = 0;
		public int StatusCode {
			get { return _StatusCode; } 
		} /* get StatusCode */

		internal string _Description = null;
		public string Description {
			get { return _Description; } 
		} /* get Description */

		public BlobDisconnectedEventArgs() {}
	}
}
