/*
 * Event data for one metadata entry: a Name and Value pair plus an ObjectName string, all
 * read-only to handlers and null until set internally.
 */
using System;

using App.Caching.Responses;

namespace nsoftware.InAzure {
	public class BlobMetadataEventArgs : EventArgs {
		internal string Charset = null;

		internal string _ObjectName = null;
		public string ObjectName {
			get { return _ObjectName; } 
		} /* get ObjectName */

		internal string _Name = null;
		public string Name {
			get { return _Name; } 
		} /* get Name */

		internal string _Value = null;
		public string Value {
			get { return _Value; } 
		} /* get Value */

		public BlobMetadataEventArgs() {}
	}
}
