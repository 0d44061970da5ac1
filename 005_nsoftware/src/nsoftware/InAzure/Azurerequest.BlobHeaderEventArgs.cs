/*
 * Event data for one header field and its value, both strings that stay null unless they are set
 * inside the assembly.
 */
using System;

using App.Caching.Responses;

namespace nsoftware.InAzure {
	public class BlobHeaderEventArgs : EventArgs {
		internal string Charset = null;

		internal string _Field = null;
		public string Field {
			get { return _Field; } 
		} /* get Field */

		internal string _Value = null;
		public string Value {
			get { return _Value; } 
		} /* get Value */

		public BlobHeaderEventArgs() {}
	}
}
