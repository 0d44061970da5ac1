/*
 * Event data for a status line: the HTTP version text, the integer status code and its
 * description, each read-only publicly and filled in through internal fields.
 */
using System;

using App.Caching.Responses;

namespace nsoftware.InAzure {
	public class BlobStatusEventArgs : EventArgs {
		internal string Charset = null;

		internal string _HTTPVersion = null;
		public string HTTPVersion {
			get { return _HTTPVersion; } 
		} /* get HTTPVersion */

		internal int _StatusCode = 0;
		public int StatusCode {
			get { return _StatusCode; } 
		} /* get StatusCode */

		internal string _Description = null;
		public string Description {
			get { return _Description; } 
		} /* get Description */

		public BlobStatusEventArgs() {}
	}
}
