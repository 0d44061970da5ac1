/*
 * Event data for one blob entry in a listing, exposed as read-only properties over internal fields
 * that code in the same assembly fills in after construction. Every string starts as null and
 * ContentLength starts at 0, so a field that was never set reads that way.
 */
using System;

using App.Caching.Responses;

namespace nsoftware.InAzure {
	public class BlobBlobListEventArgs : EventArgs {
		internal string Charset = null;

		internal string _Name = null;
		public string Name {
			get { return _Name; } 
		} /* get Name */

		internal string _BlobType = null;
		public string BlobType {
			get { return _BlobType; } 
		} /* get BlobType */

		internal string _ETag = null;
		public string ETag {
			get { return _ETag; } 
		} /* get ETag */

		internal string _URL = null;
		public string URL {
			get { return _URL; } 
		} /* get URL */

		internal string _LeaseStatus = null;
		public string LeaseStatus {
			get { return _LeaseStatus; } 
		} /* get LeaseStatus */

		internal string _Snapshot = null;
		public string Snapshot {
			get { return _Snapshot; } 
		} /* get Snapshot */

		/// <summary>
		/// Held as a long so sizes beyond the int range of about 2.1 billion bytes still fit; 0 is
		/// also what an unset length reads as.
		/// </summary>
		internal long _ContentLength = 0L;
		public long ContentLength {
			get { return _ContentLength; } 
		} /* get ContentLength */

		internal string _ContentType = null;
		public string ContentType {
			get { return _ContentType; } 
		} /* get ContentType */

		internal string _ContentEncoding = null;
		public string ContentEncoding {
			get { return _ContentEncoding; } 
		} /* get ContentEncoding */

		internal string _ContentLanguage = null;
		public string ContentLanguage {
			get { return _ContentLanguage; } 
		} /* get ContentLanguage */

		internal string _CacheControl = null;
		public string CacheControl {
			get { return _CacheControl; } 
		} /* get CacheControl */

		/// <summary>
		/// Kept as text rather than a DateTime, so any date parsing is left to the handler.
		/// </summary>
		internal string _LastModified = null;
		public string LastModified {
			get { return _LastModified; } 
		} /* get LastModified */

		/// <summary>
		/// The parameterless constructor leaves every field at its default; values can then be
		/// assigned through the internal fields.
		/// </summary>
		public BlobBlobListEventArgs() {}
	}
}
