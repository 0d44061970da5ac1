/*
 * Event data carrying the prefix whose namespace mapping ends; read-only outside the assembly.
 */
using System;

namespace nsoftware.InAzure {
	public class AzurerequestEndPrefixMappingEventArgs : EventArgs {
		public string Prefix {
			get {
				return _Prefix;
			}
		}
		internal String Charset = null;

		internal string _Prefix;
	}
}
