/*
 * Event data for one prefix entry in a listing, holding a Prefix string and an OtherData string,
 * both null until set internally.
 */
using System;

using App.Caching.Responses;

namespace nsoftware.InAzure {
	public class BlobPrefixListEventArgs : EventArgs {
		internal string Charset = null;

		internal string _Prefix = null;
		public string Prefix {
			get { return _Prefix; } 
		} /* get Prefix */

		internal string _OtherData = null;
		public string OtherData {
			get { return _OtherData; } 
		} /* get OtherData */

		public BlobPrefixListEventArgs() {}
	}
}
