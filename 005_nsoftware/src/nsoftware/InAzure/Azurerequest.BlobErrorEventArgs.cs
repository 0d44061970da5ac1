/*
 * Event data for a reported error: an integer code and a description, both read-only publicly and
 * filled in through internal fields.
 */
using System;

using App.Caching.Responses;

namespace nsoftware.InAzure {
	public class BlobErrorEventArgs : EventArgs {
		internal string Charset = null;

		internal int _ErrorCode = 0;
		public int ErrorCode {
			get { return _ErrorCode; } 
		} /* get ErrorCode */

		internal string _Description = null;
		public string Description {
			get { return _Description; } 
		} /* get Description */

		public BlobErrorEventArgs() {}
	}
}
