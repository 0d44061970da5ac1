/*
 * Event data for one container in a listing: name, ETag, URL and last-modified text, each
 * read-only publicly and null until set within the assembly.
 */
using System;

using App.Caching.Responses;

namespace nsoftware.InAzure {
	public class BlobContainerListEventArgs : EventArgs {
		internal string Charset = null;

		internal string _Name = null;
		public string Name {
			get { return _Name; } 
		} /* get Name */

		internal string _ETag = null;
		public string ETag {
			get { return _ETag; } 
		} /* get ETag */

		internal string _URL = null;
		public string URL {
			get { return _URL; } 
		} /* get URL */

		/// <summary>
		/// Stored as a string, not a DateTime, so parsing is up to the handler.
		/// </summary>
		internal string _LastModified = null;
		public string LastModified {
			get { return _LastModified; } 
		} /* get LastModified */

		public BlobContainerListEventArgs() {}
	}
}
